' Holds a plain record of a CodeProduit, a Nom, a NomEleveur and two dates, with no logic of its
' own: each property only reads or writes its backing field, so nothing is checked and any value,
' Nothing included for the strings, is stored as given.
Namespace Produits.Model
    Public Class CalculSnapshot
#Region "PRIVATE FIELD"

        Private _codeProduit As Integer
        Private _nom As String
        Private _nomEleveur As String
        ''' <summary>
        ''' Both Date fields keep the type's default value until assigned, so an unset date cannot
        ''' be told apart from one explicitly set to that default.
        ''' </summary>
        Private _dateCreation As Date
        Private _dateUtilisation As Date
#End Region

#Region "PUBLIC PROPERTY"
        Public Property CodeProduit As Integer
            Get
                Return _codeProduit
            End Get
            Set(ByVal value As Integer)
                _codeProduit = value
            End Set
        End Property

        Public Property Nom As String
            Get
                Return _nom
            End Get
            Set(ByVal value As String)
                _nom = value
            End Set
        End Property

        Public Property NomEleveur As String
            Get
                Return _nomEleveur
            End Get
            Set(ByVal value As String)
                _nomEleveur = value
            End Set
        End Property

        Public Property DateCreation As Date
            Get
                Return _dateCreation
            End Get
            Set(ByVal value As Date)
                _dateCreation = value
            End Set
        End Property

        Public Property DateUtilisation As Date
            Get
                Return _dateUtilisation
            End Get
            Set(ByVal value As Date)
                _dateUtilisation = value
            End Set
        End Property
#End Region


    End Class
End Namespace
