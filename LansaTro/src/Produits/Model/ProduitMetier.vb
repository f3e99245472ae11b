' Holds one product's business state as a set of property groups (technical, ration, dates,
' origin, general, mineral) plus its nutrient list. It supports editing, comparison with an
' earlier state, copying from another product, validation, price recalculation, printing and
' export. The constructor wires every nutrient's change events into this object, so nutrient edits
' surface as ProduitChanged. The nutrient with Code 1 also pushes its value into the ration
' properties. Changing the category updates the ration's ingestibility and which nutrients are
' visible, then raises CategorieChanged. The interface properties at the end are read-only views
' computed from the same groups; their setters ignore the value.
Imports System.Windows
Imports LansaTro.Produits.DAO
Imports LansaTro.Produits.Repository

Namespace Produits.Model
Public Class ProduitMetier
	Implements ICloneable, ICompatibiliteProduit

#Region "attributs"
	Public Event ProduitChanged()
	Public Event CategorieChanged()

	Private _CodeProduit As Id
	''' <summary>
	''' Declared WithEvents, so Handles clauses on this type's members can react to events of the
	''' property group it holds.
	''' </summary>
	Private WithEvents _produitPropriete As ProduitProprietes
	Private _MineralProprietes As MineralProprietes
	Private _DatesProduit As DateProduit
	Private _Origine As ProduitSnapshot
	Private _TechniciensProprietes As TechniciensProprietes
	Private _ProprietesRation As ProprietesRation
	Private _ListeNutriments As List(Of NutrimentProduit)
	''' <summary>
	''' Set only in the constructor, to the last nutrient with Code 1; it stays Nothing when the
	''' list has no such nutrient.
	''' </summary>
	Private ReadOnly _nutrimentMS As NutrimentProduit
	Private _ProduitRation As Boolean
#End Region

#Region "Propriétés"
	Public ReadOnly Property CodeProduit As Id
		Get
			Return _CodeProduit
		End Get
	End Property

	Public ReadOnly Property Location As EnumsApplication.Location
		Get
			Return _CodeProduit.Location
		End Get
	End Property

	Public ReadOnly Property ProduitPropriete As ProduitProprietes
		Get
			Return _produitPropriete
		End Get
	End Property

	Public Property MineralProprietes As MineralProprietes
		Get
			Return _MineralProprietes
		End Get
		Set(value As MineralProprietes)
			_MineralProprietes = value
		End Set
	End Property

	Public ReadOnly Property DatesProduit As DateProduit
		Get
			Return _DatesProduit
		End Get
	End Property

	Public ReadOnly Property Origine As ProduitSnapshot
		Get
			Return _Origine
		End Get
	End Property

	Public ReadOnly Property TechniciensProprietes As TechniciensProprietes
		Get
			Return _TechniciensProprietes
		End Get
	End Property

	Public ReadOnly Property ProprietesRation As ProprietesRation
		Get
			Return _ProprietesRation
		End Get
	End Property

	Public ReadOnly Property ListeNutriments As List(Of NutrimentProduit)
		Get
			Return _ListeNutriments
		End Get
	End Property

	Public ReadOnly Property ProduitRation As Boolean
		Get
			Return _ProduitRation
		End Get
	End Property

	Friend ReadOnly Property Snapshot As ProduitSnapshot
		Get
			' Builds a fresh snapshot on each read from the current state. Nom goes through
			' GetNom, so general properties and technical properties must be set.
			Return New ProduitSnapshot(CodeProduit, Nom, TechniciensProprietes.Regional, TechniciensProprietes.Obsolete.EstObsolete, MineralProprietes.EstProduitMineral, MineralProprietes?.CodeRecette)
		End Get
	End Property
#End Region

#Region "constructeur"
	''' <summary>
	''' Takes ownership of the passed objects without copying them. The nutrient list and
	''' produitProprietes must not be Nothing, because the loop and the visibility refresh both
	''' dereference them.
	''' </summary>
	Public Sub New(codeProduit As Id, techniciensProprietes As TechniciensProprietes, proprietesRation As ProprietesRation, datesProduit As DateProduit, origine As ProduitSnapshot, produitProprietes As ProduitProprietes, mineralProprietes As MineralProprietes, ListeNutriments As List(Of NutrimentProduit), produitRation As Boolean)
		_CodeProduit = codeProduit
		_TechniciensProprietes = techniciensProprietes
		_ProprietesRation = proprietesRation
		_DatesProduit = datesProduit
		_Origine = origine
		_produitPropriete = produitProprietes
		_MineralProprietes = mineralProprietes
		_ListeNutriments = ListeNutriments
		_ProduitRation = produitRation

		For Each Nutriment In _ListeNutriments
			' Each Code 1 nutrient gets a MsChanged handler. Every nutrient, including Code 1,
			' also gets NutrimentChanged, which is relayed as ProduitChanged.
			If Nutriment.Code = 1 Then
				_nutrimentMS = Nutriment
				AddHandler Nutriment.MsChanged, AddressOf OnMsChanged
			End If
			AddHandler Nutriment.NutrimentChanged, AddressOf OnProduitChanged
		Next

		' Runs after wiring so visibility starts out matching the initial category.
		MettreAJourAffichageNutriments()
	End Sub

	Public Sub OnMsChanged()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		' Copies the Code 1 nutrient's value into the ration properties. A Valeur of 87.5 gives
		' 87.5, and Nothing gives 100. It assumes a Code 1 nutrient was found at construction.
		_ProprietesRation.SetValeurMS(If(_nutrimentMS.Valeur, 100))
	End Sub

	Public Sub OnProduitChanged()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		RaiseEvent ProduitChanged()
	End Sub
#End Region

#Region "Methodes"
	''' <summary>
	''' Ignores the instance it is called on and compares only the two arguments. It returns True
	''' when they differ, and also when the initial state is Nothing.
	''' </summary>
	Public Function ModificationApportee(_produit As ProduitMetier, _produitInitialState As ProduitMetier) As Boolean
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Return Not _produit.EstIdentique(_produitInitialState)
	End Function

	Friend Sub NettoyerCodeProduit()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		_CodeProduit.NettoyerCodeElement()
	End Sub

	''' <summary>
	''' Checks each property group in turn and returns False on the first difference. Two Nothing
	''' groups count as equal; one Nothing against one set counts as different. Nutrients are
	''' compared last.
	''' </summary>
	Friend Function EstIdentique(produitInitialState As ProduitMetier) As Boolean
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

		If IsNothing(produitInitialState) Then
			Return False
		End If

		If IsNothing(_produitPropriete) Then
			If Not IsNothing(produitInitialState.ProduitPropriete) Then Return False
		Else
			If Not _produitPropriete.EstIdentique(produitInitialState.ProduitPropriete) Then Return False
		End If

		If IsNothing(_ProprietesRation) Then
			If Not IsNothing(produitInitialState.ProprietesRation) Then Return False
		Else
			If Not _ProprietesRation.EstIdentique(produitInitialState.ProprietesRation) Then Return False
		End If

		If IsNothing(_Origine) Then
			If Not IsNothing(produitInitialState.Origine) Then Return False
		Else
			If Not _Origine.EstIdentique(produitInitialState.Origine) Then Return False
		End If

		If IsNothing(_TechniciensProprietes) Then
			If Not IsNothing(produitInitialState.TechniciensProprietes) Then Return False
		Else
			If Not _TechniciensProprietes.EstIdentique(produitInitialState.TechniciensProprietes) Then Return False
		End If

		If IsNothing(_DatesProduit) Then
			If Not IsNothing(produitInitialState.DatesProduit) Then Return False
		Else
			If Not _DatesProduit.EstIdentique(produitInitialState.DatesProduit) Then Return False
		End If

		If IsNothing(_MineralProprietes) Then
			If Not IsNothing(produitInitialState.MineralProprietes) Then Return False
		Else
			If Not _MineralProprietes.EstIdentique(produitInitialState.MineralProprietes) Then Return False
		End If

		Return EstNutrimentIdentique(produitInitialState.ListeNutriments)
	End Function

	Friend Function EstNutrimentIdentique(nutrimentsInitialState As List(Of NutrimentProduit)) As Boolean
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

		' If either list is Nothing, the lists are treated as identical without further checks.
		If IsNothing(_ListeNutriments) Or IsNothing(nutrimentsInitialState) Then
			Return True
		End If

		' Both the count check and the per-code search below are needed. Matching by CodeNutriment
		' alone would let a list with a duplicate code pass against a list with an extra code.
		If _ListeNutriments.Count <> nutrimentsInitialState.Count Then
			Return False
		End If

		For Each nutriment In ListeNutriments
			Dim IsFound As Boolean = False
			For Each nutrimentInitialState In nutrimentsInitialState
				If nutriment.CodeNutriment = nutrimentInitialState.CodeNutriment Then
					IsFound = True
					' When either Valeur is Nothing, the comparison yields Nothing, which If
					' treats as not different.
					If nutriment.Valeur <> nutrimentInitialState.Valeur Then
						Return False
					End If
					If nutriment.GerePar <> nutrimentInitialState.GerePar Then
						Return False
					End If
					If nutriment.Ms <> nutrimentInitialState.Ms Then
						Return False
					End If
				End If
			Next
			If Not IsFound Then Return False
		Next
		Return True
	End Function

	Public Function EstProduitUtiliseCalcul() As Boolean
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

		' Only breeder-level products query the repository; every other location answers False
		' without any lookup.
		If _CodeProduit.Location = EnumsApplication.Location.ELEVEUR Then
			Return ProduitService.RenvoieRepository(_CodeProduit.Location).EstProduitUtiliseCalcul(_CodeProduit)
		End If
		Return False
	End Function

	''' <summary>
	''' Builds a deep copy by cloning each group that is present and the nutrient list through
	''' CloneListe. The new instance runs the constructor, so it wires handlers to its own
	''' nutrients. Subscribers of this instance's events are not carried over.
	''' </summary>
	Public Function Clone() As Object Implements ICloneable.Clone
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Dim newCodeProduit As Id = Nothing
		Dim newTechniciensProprietes As TechniciensProprietes = Nothing
		Dim newProprietesRation As ProprietesRation = Nothing
		Dim newDatesProduit As DateProduit = Nothing
		Dim newProduitSnapShot As ProduitSnapshot = Nothing
		Dim newProduitProprietes As ProduitProprietes = Nothing
		Dim newMineralProprietes As MineralProprietes = Nothing
		Dim newNutriments As List(Of NutrimentProduit) = Nothing

		If Not IsNothing(CodeProduit) Then newCodeProduit = CType(CodeProduit.Clone(), Id)
		If Not IsNothing(TechniciensProprietes) Then newTechniciensProprietes = CType(TechniciensProprietes.Clone(), TechniciensProprietes)
		If Not IsNothing(ProprietesRation) Then newProprietesRation = CType(ProprietesRation.Clone(), ProprietesRation)
		If Not IsNothing(DatesProduit) Then newDatesProduit = CType(DatesProduit.Clone, DateProduit)
		If Not IsNothing(Origine) Then newProduitSnapShot = CType(Origine.Clone(), ProduitSnapshot)
		If Not IsNothing(ProduitPropriete) Then newProduitProprietes = CType(ProduitPropriete.Clone(), ProduitProprietes)
		If Not IsNothing(MineralProprietes) Then newMineralProprietes = CType(MineralProprietes.Clone(), MineralProprietes)
		If Not IsNothing(ListeNutriments) Then newNutriments = FunctionsApplication.CloneListe(Of NutrimentProduit)(ListeNutriments)

		Return New ProduitMetier(newCodeProduit, newTechniciensProprietes, newProprietesRation, newDatesProduit, newProduitSnapShot, newProduitProprietes, newMineralProprietes, newNutriments, ProduitRation)
	End Function
#End Region

#Region "Getters setters"
	Friend Function GetCategorie() As Categorie
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Return _produitPropriete.Categorie
	End Function

	''' <summary>
	''' The order is: store the category, then copy its ingestibility values into the ration
	''' properties, then refresh nutrient visibility. CategorieChanged is raised even when the new
	''' category is Nothing, but the ration and visibility updates are skipped in that case.
	''' </summary>
	Friend Sub SetCategorie(value As Categorie)
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		_produitPropriete.SetCategorie(value)

		If Not IsNothing(_produitPropriete.Categorie) Then
			_ProprietesRation.SetIngestibilite(_produitPropriete.Categorie.Ingestibilite)
			_ProprietesRation.SetIngestibiliteActive(_produitPropriete.Categorie.IngestibiliteActive)
			MettreAJourAffichageNutriments()
		End If

		RaiseEvent CategorieChanged()
	End Sub

	Friend Function GetMarque() As ElementMondial
		Return _produitPropriete.Marque
	End Function

	Friend Sub SetMarque(value As ElementMondial)
		_produitPropriete.SetMarque(value)
	End Sub

	Friend Function GetCodeProduit() As Integer
		Return _CodeProduit.CodeElement
	End Function

	''' <summary>
	''' Replaces the list reference only. Handlers from the constructor stay on the previous items,
	''' and _nutrimentMS keeps the item found at construction.
	''' </summary>
	Friend Sub SetNutriments(value As List(Of NutrimentProduit))
		_ListeNutriments = value
	End Sub

	Friend Sub ChangerNom(newNom As String)
		_produitPropriete.ChangerNom(newNom)
	End Sub

	Friend Function GetNomPresentation() As NomProduit
		Return _produitPropriete.Nom
	End Function

	Friend Function GetNom() As String
		Return _produitPropriete.Nom.Nom
	End Function

	Friend Function GetCodeFormulation() As String
		Return _produitPropriete.CodeFormulation
	End Function

	Friend Sub SetCodeFormulation(value As String)
		_produitPropriete.SetCodeFormulation(value)
	End Sub

	''' <summary>
	''' Returns "" when there is no origin. Otherwise a translated location label is prefixed to the
	''' origin's name; a location not listed gets no prefix.
	''' </summary>
	Friend Function GetNomProduitOrigine() As String
		If Not IsNothing(_Origine) Then
			Dim NomLocationProduit As String = ""
			Select Case _Origine.CodeProduit.Location
				Case EnumsApplication.Location.ELEVEUR
					NomLocationProduit = Traduire("Produit éleveur : ")
				Case EnumsApplication.Location.REGIONAL
					NomLocationProduit = Traduire("Produit client : ")
				Case EnumsApplication.Location.NATIONAL
					NomLocationProduit = Traduire("Produit national : ")
				Case EnumsApplication.Location.MONDIAL
					NomLocationProduit = Traduire("Produit mondial : ")
			End Select

			Dim NomProduitOrigine As String = NomLocationProduit + _Origine.Nom
			' Caps the text at 50 characters plus "...". For example, a combined length of 58
			' keeps the first 50 characters, giving 53 characters in total.
			If NomProduitOrigine.Length > 50 Then
				Return Left(NomProduitOrigine, 50) + "..."
			End If
			Return NomProduitOrigine
		Else
			Return ""
		End If
	End Function

	Friend Function GetConseilIncorporation() As String
		Return _MineralProprietes.GetConseilIncorporation
	End Function

	Friend Sub SetConseilIncorporation(value As String)
		_MineralProprietes.SetConseilIncorporation(value)
	End Sub

	Public Function EstCategorieChoisi() As Boolean
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Return Not IsNothing(GetCategorie())
	End Function

	''' <summary>
	''' True only when a category is chosen and its code appears in
	''' CategorieViewModel.ListeCategoriesMSFI.
	''' </summary>
	Friend Function ChargementNutrimentsDepuisFichierPossible() As Boolean
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

		If IsNothing(_produitPropriete.Categorie) Then
			Return False
		End If

		Dim CodeCategorieSelectionne As Integer = _produitPropriete.Categorie.Code

		If CategorieViewModel.ListeCategoriesMSFI.Contains(CodeCategorieSelectionne) Then
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' A mineral objective needs a category, requires that Lornenia mode is off, and the category
	''' type must support objectives.
	''' </summary>
	Friend Function EstObjectifMineralDisponible() As Boolean
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		If IsNothing(_produitPropriete.Categorie) Then
			Return False
		End If

		If GestionInterfaces.ApplicationJalveLio.Lornenia Then
			Return False
		End If

		If Categorie.EstUnTypeAvecObjectif(_produitPropriete.Categorie.Code) Then
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' This rule is stricter than EstPrixProduitModifiable: a regional product is also locked here.
	''' Stacked-option and Evremex minerals are always locked, and built-to-order minerals are
	''' locked at breeder level.
	''' </summary>
	Friend Function EstProduitModifiable() As Boolean
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

		' Needs both the technical and the mineral groups to be present; each test dereferences
		' them.
		If _TechniciensProprietes.Regional Then Return False
		If _MineralProprietes.TypeMineral = TypeMineral.EmpilementOptions Or _MineralProprietes.TypeMineral = TypeMineral.Evremex Then Return False
		If _MineralProprietes.TypeMineral = TypeMineral.MineralALaCarte And Location = EnumsApplication.Location.ELEVEUR Then Return False
		Return True
	End Function

	Friend Function EstPrixProduitModifiable() As Boolean
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

		' Same mineral-type locks as EstProduitModifiable, without the regional check, so a
		' regional product can still have its price edited.
		If _MineralProprietes.TypeMineral = TypeMineral.EmpilementOptions Or _MineralProprietes.TypeMineral = TypeMineral.Evremex Then Return False
		If _MineralProprietes.TypeMineral = TypeMineral.MineralALaCarte And Location = EnumsApplication.Location.ELEVEUR Then Return False
		Return True
	End Function

	Friend Function GetCodeGescom() As String
		Return _produitPropriete.GetCodeGescom
	End Function

	Friend Sub SetCodeGescom(value As String)
		_produitPropriete.SetCodeGescom(value)
	End Sub

	Friend Function GetCodeRecette() As Integer?
		Return _MineralProprietes.CodeRecette
	End Function

	Friend Function GetCodeBase() As Integer?
		Return _MineralProprietes.CodeBase
	End Function

	Friend Function GetCodeFormule() As Integer?
		Return _MineralProprietes.CodeFormule
	End Function
#End Region

#Region "Méthodes IHM"
	''' <summary>
	''' Works in two passes. First every nutrient is collapsed, then those whose Code matches a
	''' Code_nutriment of the category's local list are shown. With no category, all stay collapsed.
	''' </summary>
	Public Sub MettreAJourAffichageNutriments()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Dim listeNutrimentsAafficher As New List(Of Nutriment)

		If Not IsNothing(_produitPropriete.Categorie) Then
			listeNutrimentsAafficher = NutrimentRepository.GetListeElementsByCategorieLocal(GetCategorie.Code)
		End If

		For Each nutriment In _ListeNutriments
			nutriment.Etat.Visible = Visibility.Collapsed
		Next

		For Each nutrimentAafficher In listeNutrimentsAafficher
			For Each nutriment In _ListeNutriments
				If nutriment.Code = nutrimentAafficher.Code_nutriment Then
					nutriment.Etat.Visible = Visibility.Visible
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Loads the full source product through a fresh controller on the repository for the
	''' snapshot's location. It copies four property groups into this product's existing objects;
	''' the code and dates are left untouched. Nutrient values are then merged in, and
	''' CategorieChanged is raised last so listeners see the finished copy.
	''' </summary>
	Friend Sub CopierDepuis(paramDB As ParametresApplication.Base.ParamDB, produitCopieSnapshot As ProduitSnapshot, attribuerOrigine As Boolean)
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

		Dim repositoryProduit As IProduitRepository = ProduitService.RenvoieRepository(produitCopieSnapshot.CodeProduit.Location)
		Dim produitController As New ProduitController(repositoryProduit, Nothing, Nothing)
		Dim produit As ProduitMetier = produitController.OuvrirProduit(produitCopieSnapshot)

		_TechniciensProprietes.CopierDepuis(produit.TechniciensProprietes)
		_ProprietesRation.CopierDepuis(produit.ProprietesRation)
		_produitPropriete.CopierDepuis(produit.ProduitPropriete)
		_MineralProprietes.CopierDepuis(produit.MineralProprietes)

		If attribuerOrigine Then
			' When the source is breeder-level and has its own origin, that origin is inherited
			' rather than pointing at the source. Any other source becomes the origin itself.
			If produitCopieSnapshot.Location = EnumsApplication.Location.ELEVEUR Then
				If Not IsNothing(produit.Origine) Then
					_Origine = produit.Origine
				Else
					_Origine = produitCopieSnapshot
				End If
			Else
				_Origine = produitCopieSnapshot
			End If
		End If

		CopierDepuisNutriments(produit.ListeNutriments)
		RaiseEvent CategorieChanged()
	End Sub

	''' <summary>
	''' Matches nutrients by Code and copies Valeur and Ms from the first match. Nutrients absent
	''' from the copied list keep their current values, and extra nutrients in the copy are ignored.
	''' </summary>
	Private Sub CopierDepuisNutriments(_listeNutrimentsCopie As List(Of NutrimentProduit))
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		For Each nutriment In _ListeNutriments
			For Each nutrimentCopie In _listeNutrimentsCopie
				If nutriment.Code = nutrimentCopie.Code Then
					nutriment.Valeur = nutrimentCopie.Valeur
					nutriment.Ms = nutrimentCopie.Ms

					Exit For
				End If
			Next
		Next

		MettreAJourAffichageNutriments()
	End Sub

	Friend Sub Imprimer()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Dim Impression As LansaTro.Evremex.Model.IImpression

		' The printer is chosen by mineral type, and any type not listed falls back to the generic
		' product printer.
		Select Case _MineralProprietes.TypeMineral
			Case TypeMineral.Evremex
				Impression = New LansaTro.Evremex.Model.ImpressionEvremex()
			Case TypeMineral.EmpilementOptions
				Impression = New LansaTro.Evremex.Model.ImpressionMineral()
			Case TypeMineral.MineralALaCarte
				Impression = New ImpressionCDC()
			Case Else
				Impression = New ImpessionProduit
		End Select

		Impression.SetProduit(Me)
		Impression.Imprimer("", True)
	End Sub

	''' <summary>
	''' Stacked-option minerals need a recipe code and take the price of the recalculated recipe,
	''' then save it through the same controller. A la carte minerals recompute from their loaded
	''' record, stopping when none is stored. Evremex and other types leave the price unchanged.
	''' </summary>
	Friend Sub CalculerNouveauPrix()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Select Case _MineralProprietes.TypeMineral
			Case TypeMineral.EmpilementOptions
				If IsNothing(_MineralProprietes.CodeRecette) Then Exit Sub
				Dim RepositoryEvremex As LansaTro.Evremex.Repository.IEvremexRepository = LansaTro.Evremex.Model.EvremexService.RenvoieRepository()
				Dim mineralController As New LansaTro.Evremex.Model.MineralController(LansaTro.Evremex.Model.MineralController.CreerMineralEvremex(RepositoryEvremex), RepositoryEvremex)

				Dim codeRecetteActualise As Integer? = _MineralProprietes.CodeRecette
				Dim evremexRecalcule As LansaTro.Evremex.Model.MineralEvremex = mineralController.GetEvremexByID(codeRecetteActualise)

				MettreAJourPrixMineral(evremexRecalcule.PrixProduit)
				mineralController.SauvegarderPrixCalculer()
			Case TypeMineral.MineralALaCarte
				Dim cdcEleveur As New CDCEleveurModel
				Dim evremexCDCcharge As EvremexCDC = cdcEleveur.ChargerFromBase(_CodeProduit)
				If IsNothing(evremexCDCcharge) Then Exit Sub

				Dim newPrix As Single = evremexCDCcharge.CalculerPrix()
				MettreAJourPrixMineral(newPrix)
			Case TypeMineral.Evremex
		End Select
	End Sub

	''' <summary>
	''' Also stamps the modification date, so any price change made through here is dated.
	''' </summary>
	Private Sub MettreAJourPrixMineral(newPrix As Single)
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		_ProprietesRation.SetPrixAffichage(newPrix)
		_DatesProduit.MettreAJourDateModification()
	End Sub

	Friend Function ExporterMineral() As String
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Dim OutputFile As String = ""

		' When the optimisation module is active, the export does not depend on a recipe code.
		' Otherwise, a missing recipe code returns "" without exporting.
		If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive Then
			OutputFile = ExportCDCController.RenvoieExport().ExtraireCDC(Me)
		Else
			If IsNothing(_MineralProprietes.CodeRecette) Then
				Return ""
			End If

			OutputFile = (New LansaTro.Evremex.Model.ExportProduitOptimisationLibra()).ExtraireCDC(Me, Nothing, False, _MineralProprietes.CodeRecette)
		End If

		Return OutputFile
	End Function

	''' <summary>
	''' Runs the checks in a fixed order: technical, general, unique name, nutrients, mineral. It
	''' returns the first answer that is not Ok, so later checks never run once one fails.
	''' </summary>
	Friend Function Valider() As Reponse
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Dim Reponse As Reponse

		'Validation des propriétés
		Reponse = _TechniciensProprietes.Valider()
		If Reponse <> Reponse.Ok Then Return Reponse

		Reponse = _produitPropriete.Valider()
		If Reponse <> Reponse.Ok Then Return Reponse

		'Validation du mineral
		Reponse = ValiderNomUnique()
		If Reponse <> Reponse.Ok Then Return Reponse

		Reponse = ValiderNutriments()
		If Reponse <> Reponse.Ok Then Return Reponse

		Reponse = _MineralProprietes.Valider(Location)
		If Reponse <> Reponse.Ok Then Return Reponse

		Return Reponse.Ok
	End Function

	Private Function ValiderNomUnique() As Reponse
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		' A match on the same name counts as a conflict only when its code differs from this
		' product's. Finding itself is accepted.
		Dim produitAvecMemesNom As ProduitSnapshot = ProduitService.RenvoieRepository(_CodeProduit.Location).GetProduitByNom(_produitPropriete.Nom.Nom, _CodeProduit)
		If Not IsNothing(produitAvecMemesNom) AndAlso Not produitAvecMemesNom.CodeProduit.EstEgal(_CodeProduit) Then
			Return Reponse.ErreurNomPasUnique
		End If

		Return Reponse.Ok
	End Function

	Private Function ValiderNutriments() As Reponse
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

		' Only the first nutrient with Code 1 is checked, and its result ends the loop. A list
		' without one passes.
		For Each nutrimnet In ListeNutriments
			If nutrimnet.Code = 1 Then
				If IsNothing(nutrimnet.Valeur) Then
					Return Reponse.ErreurMSNull
				End If

				' Valeur is known to be set here. A value of 0 fails unless the category code is
				' 11, a negative value fails, and a value above 100 fails. For example, 0 with
				' category 11 and 100 both pass, while 100.5 fails. The category must be set,
				' since And evaluates both sides.
				Dim MsEgal0Erreur As Boolean? = (nutrimnet.Valeur = 0) And (_produitPropriete.Categorie.Code <> 11)
				Dim MsSuperieurA0Erreur As Boolean? = (nutrimnet.Valeur < 0)
				Dim MsEgal0OuMsSuperieurA0 As Boolean? = MsEgal0Erreur Or MsSuperieurA0Erreur
				Dim MsNombre As Boolean? = (nutrimnet.Valeur > 100)
				Dim MsSuperieurA100OuMssuperieurA0EtMsEgal0 As Boolean? = MsEgal0OuMsSuperieurA0 Or MsNombre

				If MsSuperieurA100OuMssuperieurA0EtMsEgal0 Then
					Return Reponse.ErreurMSNeRespectPasDesBornes
				End If

				Return Reponse.Ok
			End If
		Next

		Return Reponse.Ok
	End Function

	''' <summary>
	''' With the origin cleared, GetNomProduitOrigine returns "" and EstIdentique treats the origin
	''' as Nothing.
	''' </summary>
	Friend Sub Detacher()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		_Origine = Nothing
	End Sub

	Friend Function EstAjout() As Boolean
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		' A CodeElement of 0 marks a product that has not yet received a generated code.
		If CodeProduit.CodeElement = 0 Then Return True
		Return False
	End Function

	''' <summary>
	''' Each Generer variant draws from its own named counter and writes the new value into the
	''' existing Id object. Anything sharing that Id sees the change.
	''' </summary>
	Friend Sub GenererCodeProduit()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Dim NewCode As Integer = GestionDonnees.NewCode("PRODUIT")
		CodeProduit.SetCodeElement(NewCode)
	End Sub

	Friend Sub GenererCodeProduitRegional()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Dim NewCode As Integer = GestionDonnees.NewCode("PRODUIT_REGIONAL")
		CodeProduit.SetCodeElement(NewCode)
	End Sub

	Friend Sub GenererCodeProduitNational()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Dim NewCode As Integer = GestionDonnees.NewCode("PRODUIT_NATAIONAL")
		CodeProduit.SetCodeElement(NewCode)
	End Sub

	Friend Sub GenererCodeProduitMondial()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Dim NewCode As Integer = GestionDonnees.NewCode("PRODUIT_MONDIAL")
		CodeProduit.SetCodeElement(NewCode)
	End Sub

	Friend Sub ExporterMineralVersExcel()
		EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
		Try
			If _MineralProprietes.TypeMineral = TypeMineral.MineralALaCarte Then
				Dim ExportProduitOptimisationExcel As ExportProduitOptimisationExcelTousClients
				' A base region code of 48 selects the Brinenix exporter, which is assigned to the
				' variable of the general exporter type.
				If CODE_REGION_BASE = 48 Then
					ExportProduitOptimisationExcel = New ExportProduitOptimisationExcelBrinenix
				Else
					ExportProduitOptimisationExcel = New ExportProduitOptimisationExcelTousClients
				End If
				ExportProduitOptimisationExcel.ExtraireCDC(Me, Nothing, True)

			ElseIf _MineralProprietes.TypeMineral = TypeMineral.EmpilementOptions Then
				Dim ExportProduitOptimisationExcelEvremex As New LansaTro.Evremex.Model.ExportProduitOptimisationExcelTousClients
				' A missing recipe code is passed as 0.
				ExportProduitOptimisationExcelEvremex.ExtraireCDC(Me, Nothing, True, Me.MineralProprietes.CodeRecette.GetValueOrDefault())
			End If
		Catch ex As Exception
			' Errors are logged and not rethrown, so callers get no signal of failure. Mineral
			' types other than the two above export nothing.
			Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
		End Try
	End Sub
#End Region

#Region "Implémentation d'interface ICompatibiliteProduit"
	''' <summary>
	''' Every interface property below derives its value from the property groups. Writes are
	''' discarded.
	''' </summary>
	Private Property ICompatibiliteProduit_CodeProduit As Integer Implements ICompatibiliteProduit.CodeProduit
		Get
			Return _CodeProduit.CodeElement
		End Get
		Set(value As Integer)
			'Do nothing
		End Set
	End Property

	Public Property Nom As String Implements ICompatibiliteProduit.Nom
		Get
			Return GetNom()
		End Get
		Set(value As String)
			'Do nothing
		End Set
	End Property

	Public Property Prix As Single?
		Get
			Return _ProprietesRation.Prix.PrixAffichage
		End Get
		Set(value As Single?)
			'Do nothing
		End Set
	End Property

	Public Property PrixMs As Boolean
		Get
			Return _ProprietesRation.GetPrixMsChoisi()
		End Get
		Set(value As Boolean)
			'Do nothing
		End Set
	End Property

	Public Property CodeUser As Integer Implements ICompatibiliteProduit.CodeUser
		Get
			Return _CodeProduit.CodeUser
		End Get
		Set(value As Integer)
			'Do Nothing
		End Set
	End Property

	Public Property CodeRegion As Integer Implements ICompatibiliteProduit.CodeRegion
		Get
			Return _CodeProduit.CodeRegion
		End Get
		Set(value As Integer)
			'Do nothing
		End Set
	End Property
#End Region

#Region "Implémentation d'interface ICompatibiliteProduit temporaire pour refactoring"
	Public Property Id As Id Implements ICompatibiliteProduit.Id
		Get
			Return _CodeProduit
		End Get
		Set(value As Id)
			'Do nothing
		End Set
	End Property

	Public Property Code_formulation As String Implements ICompatibiliteProduit.Code_formulation
		Get
			Return _produitPropriete.CodeFormulation
		End Get
		Set(value As String)
			'Do nothing
		End Set
	End Property

	Public Property Conseil_incorporation As String Implements ICompatibiliteProduit.Conseil_incorporation
		Get
			Return _MineralProprietes.GetConseilIncorporation
		End Get
		Set(value As String)
			'Do nothing
		End Set
	End Property

	Public Property ListeNutrimentsCompatible As List(Of ICompatibiliteNutriment) Implements ICompatibiliteProduit.ListeNutrimentsCompatible
		Get
			' Builds a new list on each read holding every nutrient, so adding or removing items
			' in it does not change ListeNutriments.
			If Not IsNothing(ListeNutriments) Then
				Dim listeNutrimentsSansMs As New List(Of ICompatibiliteNutriment)
				For Each NutrimentProduit As NutrimentProduit In ListeNutriments
					listeNutrimentsSansMs.Add(NutrimentProduit)
				Next
				Return listeNutrimentsSansMs
			Else
				Return Nothing
			End If
		End Get
		Set(value As List(Of ICompatibiliteNutriment))
			'Do nothing
		End Set
	End Property

	Public Property EvremexEnCours As LansaTro.Evremex.DAO.EvremexRecetteParametres Implements ICompatibiliteProduit.EvremexEnCours
		Get
			' Always returns Nothing, whatever the product's state.
			Return Nothing
		End Get
		Set(value As LansaTro.Evremex.DAO.EvremexRecetteParametres)
			'Do nothing
		End Set
	End Property

	Public Property CodeRecette As Integer? Implements ICompatibiliteProduit.CodeRecette
		Get
			Return GetCodeRecette()
		End Get
		Set(value As Integer?)
			'Do nothing
		End Set
	End Property
#End Region
End Class
End Namespace
