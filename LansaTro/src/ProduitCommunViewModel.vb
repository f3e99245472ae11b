''' <summary>
''' Base of the product view models of each level (breeder, client, national, world): the product
''' screen and the transfer between levels work on any of them through these members. Each level
''' loads, edits, deletes and colours its own products; what only some levels have (prices, the
''' LIBRA file, the nutrients imposed on breeder products) does nothing at the others.
''' </summary>
Public MustInherit Class ProduitCommunViewModel

#Region "Propriétés"
    ''' <summary>
    ''' Set once the product on screen was copied from another, until it is saved.
    ''' </summary>
    Public Property EstCopie As Boolean

    Public MustOverride ReadOnly Property ProduitEnCours As Object
    Public MustOverride ReadOnly Property CodeProduit As Integer
    Public MustOverride ReadOnly Property NomProduitOrig As String

    ''' <summary>
    ''' The product as it was before the edits, where the level keeps it.
    ''' </summary>
    Public Overridable ReadOnly Property ProduitSource As Object
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "Produit en cours"
    Public MustOverride Function GetProduitEnCours() As Object
    Public MustOverride Function GetListeNutrimentsEnCours() As IList
    Public MustOverride Function CreateNewProduit() As Object
    Public MustOverride Function OpenProduit(ByVal produitChoisi As Object) As Object
    Public MustOverride Function AjouterProduit() As Boolean
    Public MustOverride Function ModifierProduit(ByVal produitCalcul As Boolean, Optional ByVal produitRation As ProduitCalcul = Nothing, Optional ByVal changerNomProduitsCalcul As Boolean = False) As Boolean
    Public MustOverride Function ModificationApportee() As Boolean
    Public MustOverride Function NutrimentsModifies() As Boolean
    Public MustOverride Function AjouteNutriment(ByVal nutriment As Nutriment) As Object
    Public MustOverride Function ChargerListeNutriments(Optional ByVal visu As Boolean = False, Optional ByVal ajout As Boolean = False) As Object
    Public MustOverride Function ChargerListeNutrimentsProduitCopie(ByVal produit As Object, ByVal typeProduit As Declarations.Location) As Object
    Public MustOverride Sub ChargerListeTypesFourrages()
    Public MustOverride Sub ChargerListeObjectifsMineraux()

    ''' <summary>
    ''' Whether a calculation uses the product; only breeder products can be.
    ''' </summary>
    Public Overridable Function ProduitUtilise() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The nutrients to show; the levels that hide none show them all.
    ''' </summary>
    Public Overridable Function CacherNutriments(ByVal listeNutriments As IList, Optional ByVal nutrimentsEnCours As IList = Nothing, Optional ByVal produitEnCours As Object = Nothing) As Object
        Return listeNutriments
    End Function

    ''' <summary>
    ''' Gives up the edits where the level keeps the product's former state.
    ''' </summary>
    Public Overridable Sub DiscardChanges()
    End Sub

    ''' <summary>
    ''' Makes the product on screen a copy where the level supports it.
    ''' </summary>
    Public Overridable Sub CopierProduit()
    End Sub

    Friend Overridable Sub GenererFichierLibra(ByVal produitCompose As Produit)
    End Sub

    ''' <summary>
    ''' Every nutrient given a value must have one of zero or more; the first that does not is
    ''' named to the user.
    ''' </summary>
    Protected Function ValiderNutriments(ByVal listeNutriments As IList) As Boolean
        If IsNothing(listeNutriments) Then Return True
        For Each nutriment In listeNutriments
            If Not IsNothing(nutriment.Valeur) AndAlso nutriment.Valeur < 0 Then
                MsgBox(TraitementChaines.Traduire("Attention, une valeur de nutriment ne peut pas être négative !", False, False, "") & " (" & RenvoieNom(nutriment.Code_nutriment, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION") & ")", MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        Next
        Return True
    End Function
#End Region

#Region "Listes"
    ''' <summary>
    ''' The products of the level; at the client level, those of the user's own client.
    ''' </summary>
    Public Overridable Function GetListeElements(ByVal obsolete As Boolean, Optional ByVal toutesLesMarques As Boolean = False, Optional ByVal inconnu As Boolean = False, Optional ByVal mineraux As Boolean = False) As Object
        Return GetListeElements(obsolete, Declarations.CODE_REGION_BASE, toutesLesMarques, mineraux)
    End Function

    ''' <summary>
    ''' The products of one client; only the client level has them.
    ''' </summary>
    Public Overridable Function GetListeElements(ByVal obsolete As Boolean, ByVal codeRegion As Integer, Optional ByVal toutesLesMarques As Boolean = False, Optional ByVal mineraux As Boolean = False) As List(Of ProduitRegional)
        Return New List(Of ProduitRegional)
    End Function

    Public Overridable Function ChargerListeElementNutrimentsImpose(ByVal obsolete As Boolean, Optional ByVal toutesLesMarques As Boolean = False) As List(Of Produit)
        Return New List(Of Produit)
    End Function

    Public Function ChargerListeIngestibilite() As List(Of Ingestibilite)
        Return (From ingestibilite In Declarations.db.Ingestibilite Select ingestibilite).ToList
    End Function

    ''' <summary>
    ''' The levels a product can be copied from, as the translated labels the screen matches;
    ''' breeder products only on the breeder screen.
    ''' </summary>
    Public Function ChargerListeTypeProduit(ByVal eleveur As Boolean) As List(Of String)
        Dim liste As New List(Of String) From {"", TraitementChaines.Traduire("Produit mondial"), TraitementChaines.Traduire("Produit national"), TraitementChaines.Traduire("Produit client")}
        If eleveur Then liste.Add(TraitementChaines.Traduire("Produit éleveur"))
        Return liste
    End Function
#End Region

#Region "Suppression"
    Public Overridable Function SupprimerProduit(ByVal listeProduits As IList, Optional ByVal test As Boolean = False) As Boolean
        Dim listeCodes As New List(Of Integer)
        Dim listeVerrous As String = ""
        Return SupprimerProduit(listeProduits, listeCodes, listeVerrous, test)
    End Function

    ''' <summary>
    ''' Also gives the codes deleted and, in listeVerrous, what prevented a deletion; the levels
    ''' without calculations delete through the short form.
    ''' </summary>
    Public Overridable Function SupprimerProduit(ByVal listeProduits As IList, ByRef listeCodes As List(Of Integer), ByRef listeVerrous As String, Optional ByVal test As Boolean = False, Optional ByVal archivage As Boolean = False) As Boolean
        Return SupprimerProduit(listeProduits, test)
    End Function
#End Region

#Region "Prix"
    Public Overridable Sub ChargerPrix()
    End Sub

    ''' <summary>
    ''' Prices of the product as used in a ration; the levels without ration prices load their own.
    ''' </summary>
    Public Overridable Sub ChargerPrix(ByVal produitRationSource As ProduitCalcul)
        ChargerPrix()
    End Sub

    Public Overridable Sub SauvegarderPrix()
    End Sub

    Public Overridable Sub SauvegarderPrix(ByVal produitCalcul As Boolean, Optional ByVal produitRationEnCours As ProduitCalcul = Nothing, Optional ByVal enregistrement As Boolean = False)
        SauvegarderPrix()
    End Sub
#End Region

#Region "Transfert"
    Public MustOverride Function ChargerListeProduits(Optional ByVal listeProduitsTransferes As IList = Nothing, Optional ByVal codeRegion As Integer = 0, Optional ByVal toutesLesMarques As Boolean = False) As Object

    ''' <summary>
    ''' The products offered as the source of a transfer: those of the level.
    ''' </summary>
    Public Overridable Function ChargerListeProduitsTransfert(ByVal listeProduitsTransferes As IList, ByVal codeRegion As Integer, ByVal toutesLesMarques As Boolean) As Object
        Return ChargerListeProduits(listeProduitsTransferes, codeRegion, toutesLesMarques)
    End Function

    Public MustOverride Function ChargerNutrimentsProduit(ByVal produit As Object, Optional ByVal association As String = "", Optional ByVal listeNutrimentsSource As IList = Nothing, Optional ByVal onForce As Boolean = False) As Object
    Public MustOverride Function CopierValeursNutriments(ByVal source As Object, ByVal destination As Object) As IList
    Public MustOverride Function ChargerCouleurSource(ByVal source As IList, ByVal destination As IList) As IList
    Public MustOverride Function ChargerCouleurProduitsDestination(ByVal source As IList, ByRef listeDestinations As IList, ByVal locationSource As Declarations.Location) As IList

    ''' <summary>
    ''' Colour of the destination products before a transfer. A level that nothing feeds from
    ''' below shows them all in the plain colour (1).
    ''' </summary>
    Public Overridable Function ChargerCouleurDestination(ByVal destination As IList, ByVal locationSource As Declarations.Location) As IList
        For Each produit In destination
            produit.Couleur = 1
        Next
        Return destination
    End Function
#End Region

    ''' <summary>The brands of the current application, for the product screen's brand list.</summary>
    Public Shared Function ChargerListeMarque() As List(Of Marque)
        Return MarqueRepository.GetElementByCodeSolution(GestionInterfaces.ApplicationJalveLio.Code_application)
    End Function

End Class
