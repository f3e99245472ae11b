' Holds a product's editable properties: name, category, brand, formulation code and Gescom code.
' Changes to the name are relayed as ProduitChanged, because the name field listens to the name
' object's own event. CopierDepuis, Valider and EstIdentique let an editor copy values between
' instances, check them before saving and detect unsaved edits. Clone gives the copy its own name
' object, while category and brand stay shared with the original.
Namespace Produits.Model
Public Class ProduitProprietes
    Implements ICloneable
    Public Event ProduitChanged()

    ''' <summary>
    ''' Being WithEvents, each assignment, including the Nom setter, moves the NomChanged
    ''' subscription to the new name object.
    ''' </summary>
    Private WithEvents _nom As NomProduit

    Private _categorie As Categorie

    Private _marque As ElementMondial

    Private _codeFormulation As String

    Private _codeGescom As String
    Public Property Nom As NomProduit
        Get
            Return _nom
        End Get
        Set(ByVal value As NomProduit)

            _nom = value

        End Set
    End Property

    Public ReadOnly Property Categorie As Categorie
        Get
            Return _categorie
        End Get
    End Property

    Public ReadOnly Property Marque As ElementMondial
        Get
            Return _marque
        End Get
    End Property

    Public ReadOnly Property CodeFormulation As String
        Get
            Return _codeFormulation
        End Get
    End Property
    Public ReadOnly Property CodeGescom As String
        Get
            Return _codeGescom
        End Get
    End Property
    Public Sub New(nom As NomProduit,
            categorie As Categorie,
            marque As ElementMondial,
            codeFormulation As String,
             codeGescom As String)

        _nom = nom
        _categorie = categorie
        _marque = marque
        _codeFormulation = codeFormulation
        _codeGescom = codeGescom
    End Sub
    Friend Sub SetMarque(value As ElementMondial)


        _marque = value

    End Sub

    Friend Sub SetCategorie(value As Categorie)

        _categorie = value

    End Sub

    ''' <summary>
    ''' Renames the existing name object in place rather than replacing it. Its NomChanged event
    ''' then reaches ProduitChanged.
    ''' </summary>
    Friend Sub ChangerNom(ByVal newNom As String)
        _nom.ChangerNom(newNom)
    End Sub

    Friend Sub SetCodeFormulation(value As String)

        _codeFormulation = value


    End Sub
    Friend Function GetCodeGescom() As String


        Return _codeGescom


    End Function
    Friend Sub SetCodeGescom(value As String)


        _codeGescom = value


    End Sub

    ''' <summary>
    ''' Copies every property except the name. The name is changed separately through ChangerNom.
    ''' </summary>
    Friend Sub CopierDepuis(produitPropriete As ProduitProprietes)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        SetCategorie(produitPropriete.Categorie)
        SetMarque(produitPropriete.Marque)
        SetCodeFormulation(produitPropriete.CodeFormulation)
        SetCodeGescom(produitPropriete.Codegescom)

    End Sub
    ''' <summary>
    ''' The checks run in order and the first failure is returned. A name string that is Nothing
    ''' also counts as empty, because VB's = treats Nothing as "".
    ''' </summary>
    Friend Function Valider() As Reponse
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Nom.Nom = "" Then Return Reponse.ErreurNomVide
        If IsNothing(Categorie) Then Return Reponse.ErreurCategorieVide
        If IsNothing(Marque) Then Return Reponse.ErreurMarqueVide
        Return Reponse.OK
    End Function
    ''' <summary>
    ''' Compares category and brand by their codes and the name by NomBase, not by reference. The ?.
    ''' operators let a missing category or brand on either side be compared instead of throwing.
    ''' </summary>
    Friend Function EstIdentique(produitPropriete As ProduitProprietes) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)


        If Not IsEquals(_categorie?.Code, produitPropriete.Categorie?.Code) Then Return False
        If Not IsEquals(_marque?.CodeElement, produitPropriete.Marque?.CodeElement) Then Return False
        If Not IsEquals(_codeFormulation, produitPropriete.CodeFormulation) Then Return False
        If Not IsEquals(_codeGescom, produitPropriete.CodeGescom) Then Return False
        If Not IsEquals(_nom?.NomBase, produitPropriete.Nom?.NomBase) Then Return False

        Return True
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone alone would leave both copies sharing one name object. Reassigning Nom
        ' gives the clone its own name and hooks the clone's handler to it.
        Dim retour As ProduitProprietes = MemberwiseClone()
        retour.Nom = Nom.Clone
        Return retour
    End Function

    Private Sub _nom_NomChanged() Handles _nom.NomChanged
        RaiseEvent ProduitChanged()
    End Sub
End Class
End Namespace
