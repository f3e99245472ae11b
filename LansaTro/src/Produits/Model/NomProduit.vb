' Keeps a product's base name and an optional ration name. Nom returns the ration name when one is
' set and the base name otherwise. Setting Nom upper-cases the text and raises NomChanged.
' ChangerNom changes the base name without raising the event.
Namespace Produits.Model
    Public Class NomProduit
        Implements ICloneable

        Public Event NomChanged()

#Region "Read/Write fields"
        Private _nomBase As String
        Private _nomRation As String

#End Region

#Region "Properties"
        ''' <summary>
        ''' Stores the base name exactly as given, without the upper-casing that the setters apply.
        ''' </summary>
        Public Sub New(nomBase As String)
            _nomBase = nomBase
        End Sub
        '
        Public ReadOnly Property NomBase As String
            Get
                Return _nomBase
            End Get
        End Property

        Public Property NomRation As String
            Get
                Return _nomRation
            End Get
            Set(value As String)
                ' ToUpperInvariant throws on Nothing, so the value must be a string. No event is
                ' raised when the ration name changes.
                _nomRation = value.ToUpperInvariant()
            End Set
        End Property

        Public Property Nom As String
            Get
                ' VB string comparison treats Nothing like an empty string, so either one falls
                ' back to the base name.
                If _nomRation <> "" Then Return _nomRation
                Return _nomBase
            End Get
            Set
                ' Writes only the base name. While a ration name is set, Nom keeps returning the
                ' ration name after this assignment.
                If FunctionsApplication.IsEquals(_nomBase, value) Then Exit Property
                _nomBase = value.ToUpperInvariant()
                RaiseEvent NomChanged()
            End Set
        End Property

#End Region


#Region "Méthodes internes"
        '
        Friend Sub ChangerNom(newNom As String)
            _nomBase = newNom.ToUpperInvariant()
        End Sub
#End Region

#Region "ICloneable"
        '
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' The copy is built with New, so it has no NomChanged subscribers of its own.
            Dim copie As New NomProduit(_nomBase)
            copie._nomRation = _nomRation
            Return copie
        End Function
#End Region

#Region "Membres"
        '
        Public ReadOnly Property AfficheNomRation As Boolean
            Get
                ' True exactly when Nom returns the ration name rather than the base name.
                If Not _nomRation = "" Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

#End Region
    End Class
End Namespace
