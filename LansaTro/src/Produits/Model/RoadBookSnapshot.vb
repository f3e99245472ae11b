Namespace Produits.Model
    ''' <summary>
    ''' Plain road-book snapshot with the same fields as CalculSnapshot, minus the usage date. It
    ''' has no validation or notification.
    ''' </summary>
    Public Class RoadBookSnapshot
#Region "PRIVATE FIELD"

        ''' <summary>
        ''' Until assigned, the fields hold the language defaults: 0 for the code, Nothing for both
        ''' strings and Date.MinValue for the date.
        ''' </summary>
        Private _codeProduit As Integer
        Private _nom As String
        Private _nomEleveur As String
        Private _dateCreation As Date
#End Region

#Region "PUBLIC PROPERTY"
        ''' <summary>
        ''' The setter keeps any integer as given, zero or negative included, without checking it
        ''' against an existing product.
        ''' </summary>
        Public Property CodeProduit As Integer
            Get
                Return _codeProduit
            End Get
            Set(ByVal value As Integer)
                _codeProduit = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing, empty or whitespace values are stored unchanged, so readers must handle a
        ''' missing name themselves.
        ''' </summary>
        Public Property Nom As String
            Get
                Return _nom
            End Get
            Set(ByVal value As String)
                _nom = value
            End Set
        End Property

        ''' <summary>
        ''' Like Nom, this setter does no trimming or null check.
        ''' </summary>
        Public Property NomEleveur As String
            Get
                Return _nomEleveur
            End Get
            Set(ByVal value As String)
                _nomEleveur = value
            End Set
        End Property

        ''' <summary>
        ''' The whole Date is kept, time part included, and a snapshot never given a date reports
        ''' Date.MinValue.
        ''' </summary>
        Public Property DateCreation As Date
            Get
                Return _dateCreation
            End Get
            Set(ByVal value As Date)
                _dateCreation = value
            End Set
        End Property

#End Region

    End Class
End Namespace
