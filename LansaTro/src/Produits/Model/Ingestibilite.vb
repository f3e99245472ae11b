' Describes one ingestibility level as loaded from the database: a code, a name and a numeric
' value, set once by the constructor and exposed read-only. ProprietesRation.Clone uses Clone to
' give its copy a separate instance.
Namespace Produits.Model
    Public Class Ingestibilite
        Implements ICloneable

#Region "Attributes"
        '
#Region "Récupérés depuis la base"
        Private _code As Integer
        Private _nom As String
        Private _valeur As Single
#End Region

#End Region


#Region "Properties"

        Public ReadOnly Property Code As Integer
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Nom As String
            Get
                Return _nom
            End Get
        End Property

        Public ReadOnly Property Valeur As Single
            Get
                Return _valeur
            End Get
        End Property

#End Region

#Region "Constructeur"
        Public Sub New(code As Integer, nom As String, valeur As Single)
            _code = code
            _nom = nom
            _valeur = valeur
        End Sub
#End Region

#Region "ICloneable Membres"

        '
        ''' <summary>
        ''' Duplique le produit.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' Assigning to the function name sets its return value. With no setters, the copy is
            ' equal to the original and just as unchangeable.
            Clone = MemberwiseClone()
        End Function

#End Region
    End Class
End Namespace
