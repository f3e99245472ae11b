' Ration extends Calcul with the working state of one ration calculation: mode flags, the step
' list and current step, the nutrient, quantity, product and balance lists, and a set of view
' models created with the object. Most list and step setters raise PropertyChanged only when
' IsEquals reports a new value, so bound views refresh only on a real change. Step navigation
' works on ListeEtapesCalcul by matching EtapeCalcul.Numero. InitialiserPremiereEtape sets step 2,
' SetEtapeSuivant loads the list on its first move from step 2, and the other methods move or look
' back by index. Clone and CopyFrom duplicate a ration, the first by copying selected members, the
' second by reflection over writable properties.
Imports LansaTro.Declarations


Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised through OnPropertyChanged by most setters below; CodeAtelier, TableauRationnement,
    ''' CdcEnCours, ListeCommentaires and RationProduction change without raising it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed must match the public property name exactly, because listeners use it to
    ''' know which value to read again.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' These are public fields, not properties, so changing them raises no PropertyChanged, and
    ''' CopyFrom, which walks only properties, does not carry them over.
    ''' </summary>
    Public PermutationEffectuee As Boolean = False
    Public ChargementCalcul As Boolean = False
    Public CreationCalcul As Boolean = False
    Public RationBiPhase As Boolean = False
    Public PremierePhase As Boolean = True 'On considère que par défaut c'est la 1ère phase d'une bi-phase d'abord
    Public CritereTypeRationChoisi As Boolean = False

    Public EffacerNutrimentsCalcul As Boolean = False
    Public SauvegardeEnCours As Boolean = False
    Public ListeEquations As List(Of String) = Nothing
    Public EcranPlanRationnement As Boolean = False
    Public EcranRationAlternative As Boolean = False

    ''' <summary>
    ''' References to other Ration objects; Clone leaves them shared with the original, since
    ''' MemberwiseClone copies the reference and nothing replaces it.
    ''' </summary>
    Public RationParent As Ration
    Public RationFinEngraissement As Ration

    Public RationAlternative As Ration
    Public EquationsMineraux As List(Of EquationBesoinMineral)
    Public EquationsOligo As List(Of EquationBesoinOligo)
    Public CoefficientHeterogenite As Single?

    Public SynchroniserEtape2 As Boolean = False
    Public Etape2Change As Boolean = False

    Public Event ProduitChanged As ProduitChangedEventHandler
    ''' <summary>
    ''' Created by this initializer and created again in the constructor, which replaces it and
    ''' clears its ListeActionCalcul.
    ''' </summary>
    Public WithEvents ActionCalculViewModel As New RationActionCalculViewModel

    ''' <summary>
    ''' Of these WithEvents view models, Clone copies CorrectionViewModel, IndicateurViewModel,
    ''' IndicateurEconomiqueViewModel and CriteresViewModel, while PeriodeEngraissementViewModel and
    ''' CIViewModel stay shared between a ration and its clone.
    ''' </summary>
    Public WithEvents PeriodeEngraissementViewModel As New PeriodeEngraissementViewModel
    Public WithEvents CriteresViewModel As New CriteresViewModel
    Public WithEvents CorrectionViewModel As New CorrectionViewModel
    Public WithEvents IndicateurViewModel As New IndicateursViewModel
    Public WithEvents IndicateurEconomiqueViewModel As New IndicateursEconomiquesViewModel
    Public WithEvents CIViewModel As New CIViewModel

    ''' <summary>
    ''' Public so code outside the class can raise ProduitChanged; the handler receives no
    ''' arguments.
    ''' </summary>
    Public Sub OnProduitChanged()
        RaiseEvent ProduitChanged()
    End Sub

    Public Event ListeEtapesChanged As EventHandler

    Public nutrimentCategorieModel As New NutrimentCategorieModel

    Public Property ListeCommentaires() As List(Of CommentaireCalcul)
        Get
            Return _listeCommantaires
        End Get
        Set(ByVal value As List(Of CommentaireCalcul))
            _listeCommantaires = value
        End Set
    End Property
    Public Property RationProduction() As RationProduction
        Get
            Return _rationProduction
        End Get
        Set(ByVal value As RationProduction)
            _rationProduction = value
        End Set
    End Property
    ''' <summary>
    ''' Shadows hides same-named members of Calcul, so the two properties above read and write these
    ''' fields and not the base ones.
    ''' </summary>
    Private Shadows _rationProduction As RationProduction
    ''' <summary>
    ''' Starts as an empty list, so ListeCommentaires is not Nothing unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Private Shadows _listeCommantaires As New List(Of CommentaireCalcul)

    ''' <summary>
    ''' Compared with IsEquals like the others but, unlike PrixLitre, a change raises no
    ''' PropertyChanged.
    ''' </summary>
    Public Property CodeAtelier() As Integer?
        Get
            Return _codeAtelier
        End Get
        Set(ByVal value As Integer?)
            If Not IsEquals(_codeAtelier, value) Then
                _codeAtelier = value
            End If
        End Set
    End Property
    Private _codeAtelier As Integer?

    Public Property PrixLitre() As Single?
        Get
            Return _prixLitre
        End Get
        Set(ByVal value As Single?)
            If Not IsEquals(_prixLitre, value) Then
                _prixLitre = value
                OnPropertyChanged("PrixLitre")
            End If
        End Set
    End Property
    Private _prixLitre As Single?

    ''' <summary>
    ''' Only assigning a new list raises PropertyChanged; adding or removing items in the current
    ''' list does not, since the setter runs only on assignment.
    ''' </summary>
    Public Property ListeEtapesCalcul() As List(Of EtapeCalcul)
        Get
            Return _listeEtapesCalcul
        End Get
        Set(ByVal value As List(Of EtapeCalcul))
            If Not IsEquals(_listeEtapesCalcul, value) Then
                _listeEtapesCalcul = value
                OnPropertyChanged("ListeEtapesCalcul")
            End If
        End Set
    End Property
    Private _listeEtapesCalcul As List(Of EtapeCalcul)

    Public Property ListeNutrimentsEnCours() As List(Of NutrimentsRationEnCours)
        Get
            Return _listeNutrimentsEnCours
        End Get
        Set(ByVal value As List(Of NutrimentsRationEnCours))
            If Not IsEquals(_listeNutrimentsEnCours, value) Then
                _listeNutrimentsEnCours = value
                OnPropertyChanged("ListeNutrimentsEnCours")
            End If
        End Set
    End Property
    Private _listeNutrimentsEnCours As List(Of NutrimentsRationEnCours)

    Public Property ListeNutrimentsSansMinerauxCalcul() As List(Of NutrimentsRationEnCours)
        Get
            Return _listeNutrimentsSansMinerauxCalcul
        End Get
        Set(ByVal value As List(Of NutrimentsRationEnCours))
            If Not IsEquals(_listeNutrimentsSansMinerauxCalcul, value) Then
                _listeNutrimentsSansMinerauxCalcul = value
                OnPropertyChanged("ListeNutrimentsSansMinerauxCalcul")
            End If
        End Set
    End Property
    Private _listeNutrimentsSansMinerauxCalcul As List(Of NutrimentsRationEnCours)


    Public Property ListeNutrimentsCalcul() As List(Of NutrimentCalcul)
        Get
            Return _listeNutrimentsCalcul
        End Get
        Set(ByVal value As List(Of NutrimentCalcul))
            If Not IsEquals(_listeNutrimentsCalcul, value) Then
                _listeNutrimentsCalcul = value
                OnPropertyChanged("ListeNutrimentsCalcul")
            End If
        End Set
    End Property
    Private _listeNutrimentsCalcul As List(Of NutrimentCalcul)


    Public Property EtapeEnCours() As EtapeCalcul
        Get
            Return _etapeEnCours
        End Get
        Set(ByVal value As EtapeCalcul)
            If Not IsEquals(_etapeEnCours, value) Then
                _etapeEnCours = value
                OnPropertyChanged("EtapeEnCours")
            End If
        End Set
    End Property
    Private _etapeEnCours As EtapeCalcul

    Public Property ListeNutrimentsCristalSystem() As List(Of NutrimentCristalSystem)
        Get
            Return _listeNutrimentsCristalSystem
        End Get
        Set(ByVal value As List(Of NutrimentCristalSystem))
            If Not IsEquals(_listeNutrimentsCristalSystem, value) Then
                _listeNutrimentsCristalSystem = value
                OnPropertyChanged("ListeNutrimentsCristalSystem")
            End If
        End Set
    End Property
    Private _listeNutrimentsCristalSystem As List(Of NutrimentCristalSystem)

    Public Property ListeQuantiteCalcul() As List(Of QuantiteCalcul)
        Get
            Return _listeQuantiteCalcul
        End Get
        Set(ByVal value As List(Of QuantiteCalcul))
            If Not IsEquals(_listeQuantiteCalcul, value) Then
                _listeQuantiteCalcul = value
                OnPropertyChanged("ListeQuantiteCalcul")
            End If
        End Set
    End Property
    Private _listeQuantiteCalcul As List(Of QuantiteCalcul)

    Public Property ListeAllProduits() As List(Of Produit)
        Get
            Return _listeAllProduits
        End Get
        Set(ByVal value As List(Of Produit))
            If Not IsEquals(_listeAllProduits, value) Then
                _listeAllProduits = value
                OnPropertyChanged("ListeAllProduits")
            End If
        End Set
    End Property
    Private _listeAllProduits As List(Of Produit)

    Public Property ListeProduitCalculInfo() As List(Of ProduitCalculInfo)
        Get
            Return _listeProduitCalculInfo
        End Get
        Set(ByVal value As List(Of ProduitCalculInfo))
            If Not IsEquals(_listeProduitCalculInfo, value) Then
                _listeProduitCalculInfo = value
                OnPropertyChanged("ListeProduitCalculInfo")
            End If
        End Set
    End Property
    Private _listeProduitCalculInfo As List(Of ProduitCalculInfo)


    Public Property ListeApportBesoinASauvegarder() As List(Of CalculApportBesoin)
        Get
            Return _listeApportBesoinASauvegarder
        End Get
        Set(ByVal value As List(Of CalculApportBesoin))
            If Not IsEquals(_listeApportBesoinASauvegarder, value) Then
                _listeApportBesoinASauvegarder = value
                OnPropertyChanged("ListeApportBesoinASauvegarder")
            End If
        End Set
    End Property
    Private _listeApportBesoinASauvegarder As List(Of CalculApportBesoin)


    Public Property BilanRation() As List(Of BilanContenuRation)
        Get
            Return _bilanRation
        End Get
        Set(ByVal value As List(Of BilanContenuRation))
            If Not IsEquals(_bilanRation, value) Then
                _bilanRation = value
                OnPropertyChanged("BilanRation")
            End If
        End Set
    End Property
    Private _bilanRation As List(Of BilanContenuRation)



    ''' <summary>
    ''' Assigned without notification; the constructor resets it to Nothing.
    ''' </summary>
    Public Property TableauRationnement() As TableauRationnement
        Get
            Return _tableauRationnement
        End Get
        Set(ByVal value As TableauRationnement)
            If Not IsEquals(_tableauRationnement, value) Then
                _tableauRationnement = value
            End If
        End Set
    End Property
    Private _tableauRationnement As TableauRationnement

    ''' <summary>
    ''' Shadows, not Overrides: code holding the object as a Calcul reaches the base member, and
    ''' only code typed as Ration sees this value and its PropertyChanged.
    ''' </summary>
    Public Shadows Property MethodeCalculEquilibre As Declarations.OptionCouverture
        Get
            Return _methodeCalculEquilibre
        End Get
        Set(ByVal value As Declarations.OptionCouverture)
            If Not IsEquals(_methodeCalculEquilibre, value) Then
                _methodeCalculEquilibre = value
                OnPropertyChanged("MethodeCalculEquilibre")
            End If
        End Set
    End Property
    Private _methodeCalculEquilibre As Declarations.OptionCouverture

    ''' <summary>
    ''' Stored on every assignment, with no comparison and no notification.
    ''' </summary>
    Public Property CdcEnCours() As EvremexCDC
        Get
            Return _cdcEnCours
        End Get
        Set(ByVal value As EvremexCDC)
            _cdcEnCours = value

        End Set
    End Property
    Private _cdcEnCours As EvremexCDC

    ''' <summary>
    ''' Starts from MemberwiseClone, a shallow copy, then replaces the members below with results of
    ''' Clone, CloneListe and CloneObjet. Reference fields not listed, such as RationParent,
    ''' RationAlternative, EquationsMineraux and ListeCommentaires, still refer to the same objects
    ''' as in the original.
    ''' </summary>
    Public Overrides Function Clone() As Object
        ' The shallow copy also carries the original's PropertyChanged delegate, so the setter
        ' calls below can notify handlers of the original, with the clone as sender.
        Dim liste = CType(Me.MemberwiseClone(), Ration)
        liste.ActionCalculViewModel = CType(ActionCalculViewModel.Clone(), RationActionCalculViewModel)
        liste.CorrectionViewModel = CType(CorrectionViewModel.Clone(), CorrectionViewModel)
        ' Assigning through the properties rather than the fields sends each value through
        ' IsEquals and can raise PropertyChanged on the clone.
        liste.ListeEtapesCalcul = CloneListe(Of EtapeCalcul)(Me.ListeEtapesCalcul)
        liste.ListeNutrimentsEnCours = CloneListe(Of NutrimentsRationEnCours)(Me.ListeNutrimentsEnCours)
        liste.ListeNutrimentsSansMinerauxCalcul = CloneListe(Of NutrimentsRationEnCours)(Me.ListeNutrimentsSansMinerauxCalcul)
        liste.ListeNutrimentsCalcul = CloneListe(Of NutrimentCalcul)(Me.ListeNutrimentsCalcul)
        liste.EtapeEnCours = CType(CloneObjet(Me.EtapeEnCours), EtapeCalcul)
        liste.ListeNutrimentsCristalSystem = CloneListe(Of NutrimentCristalSystem)(Me.ListeNutrimentsCristalSystem)
        liste.ListeQuantiteCalcul = CloneListe(Of QuantiteCalcul)(Me.ListeQuantiteCalcul)
        liste.ListeAllProduits = CloneListe(Of Produit)(Me.ListeAllProduits)
        liste.IndicateurViewModel = CType(CloneObjet(Me.IndicateurViewModel), IndicateursViewModel)
        liste.ListeProduitCalculInfo = CloneListe(Of ProduitCalculInfo)(Me.ListeProduitCalculInfo)
        liste.IndicateurEconomiqueViewModel = CType(CloneObjet(Me.IndicateurEconomiqueViewModel), IndicateursEconomiquesViewModel)
        liste.BilanRation = CloneListe(Of BilanContenuRation)(Me.BilanRation)
        liste.CriteresViewModel = CType(CriteresViewModel.Clone(), CriteresViewModel)
        Return liste

    End Function

    ''' <summary>
    ''' Returns the Donnees of the step whose Numero equals noEtape. It gives Nothing when no step
    ''' matches, SingleOrDefault throws when two steps share the number, and ListeEtapesCalcul must
    ''' not be Nothing.
    ''' </summary>
    Public Function GetDonneesCalcul(noEtape As Single) As DonneesCalcul
        Return ListeEtapesCalcul.
               Where(Function(etape) etape.Numero = noEtape).
                    Select(Function(etape) etape.Donnees).SingleOrDefault
    End Function

    ''' <summary>
    ''' Copies every public property of origin's runtime type that has a setter, assigning the same
    ''' values, so lists and objects become shared with origin rather than copied. Each property is
    ''' tried alone and any failure is swallowed, leaving the ration partly updated with no sign.
    ''' Setters run as usual and can raise PropertyChanged. A Nothing origin changes nothing.
    ''' </summary>
    Public Sub CopyFrom(origin As Ration)
        If Not IsNothing(origin) Then
            For Each p As Reflection.PropertyInfo In origin.GetType.GetProperties()
                Try
                    If p.CanWrite Then
                        p.SetValue(Me, p.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes a log entry, then sets the step, product, indicator and calculation lists to new
    ''' empty lists and the view models to new instances. EtapeEnCours, ListeNutrimentsEnCours,
    ''' ListeNutrimentsSansMinerauxCalcul and TableauRationnement stay Nothing.
    ''' </summary>
    Sub New() 'Constructeur du calcul
        GestionApplication.EcritLog(Me.GetType.Name & ":New")

        Me.ActionCalculViewModel = New RationActionCalculViewModel
        Me.ActionCalculViewModel.ListeActionCalcul = Nothing
        ' Both branches end with a new empty list. When a list already exists, its steps first
        ' have their CI levels and Donnees cleared, which also affects any other holder of those
        ' same EtapeCalcul objects.
        If Not IsNothing(Me.ListeEtapesCalcul) Then
            For Each etape In Me.ListeEtapesCalcul
                etape.ListeNiveauCI = Nothing
                etape.ListeNiveauCINbJours = Nothing
                etape.Donnees = Nothing
            Next
            Me.ListeEtapesCalcul = New List(Of EtapeCalcul)
        Else
            Me.ListeEtapesCalcul = New List(Of EtapeCalcul)
        End If

        Me.ListeNutrimentsCristalSystem = New List(Of NutrimentCristalSystem)
        Me.ListeQuantiteCalcul = New List(Of QuantiteCalcul)
        Me.ListeAllProduits = New List(Of Produit)
        Me.IndicateurViewModel = New IndicateursViewModel
        Me.IndicateurEconomiqueViewModel = New IndicateursEconomiquesViewModel
        Me.ListeProduitCalculInfo = New List(Of ProduitCalculInfo)

        ' Starts with one blank BilanContenuRation rather than an empty list, so code reading the
        ' first balance entry finds one.
        BilanRation = New List(Of BilanContenuRation) From {New BilanContenuRation}

        Me.ListeNutrimentsCalcul = New List(Of NutrimentCalcul)
        Me.PeriodeEngraissementViewModel = New PeriodeEngraissementViewModel
        Me.TableauRationnement = Nothing


    End Sub

    ''' <summary>
    ''' SetEtapeSuivant depends on this starting step: from step 2 with an empty or missing list, it
    ''' loads the step list before moving.
    ''' </summary>
    Public Sub InitialiserPremiereEtape()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        EtapeEnCours = EtapeCalculRepository.GetElementByCode(2)
    End Sub

    ''' <summary>
    ''' Moves EtapeEnCours to the next step and returns True, or returns False with EtapeEnCours
    ''' unchanged. It is declared without a return type, so the Boolean comes back as Object.
    ''' </summary>
    Public Function SetEtapeSuivant()
        Dim nextElement As EtapeCalcul
        Dim index As Integer

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' And does not short-circuit, so EtapeEnCours.Numero is read even when the list exists,
        ' and EtapeEnCours must be set before this call. A missing list is loaded only from step
        ' 2. From any step other than 1 or 2, the list must already exist for the Count below.
        If (IsNothing(ListeEtapesCalcul) OrElse ListeEtapesCalcul.Count = 0) And EtapeEnCours.Numero = 2 Then
            Me.ChargeListeEtapesCalcul()
            Me.VerifierListeEtapesCalcul()
        Else
            ' Step 1 jumps straight to repository step 3 without looking at the list.
            If EtapeEnCours.Numero = 1 Then
                EtapeEnCours = EtapeCalculRepository.GetElementByCode(3)
                Return True
            End If
            If EtapeEnCours.Numero = 2 Then 'Mise à jour de la liste des étapes
                Me.VerifierListeEtapesCalcul()
            End If
        End If

        If ListeEtapesCalcul.Count = 0 Then Return False
        'Recherche l'index de l'élément en cours
        index = 0
        ' Finds the position of the current step by Numero. When the step is not in the list,
        ' index stays 0 and the move goes to the second entry.
        For i = 0 To ListeEtapesCalcul.Count - 1
            If ListeEtapesCalcul(i).Numero = EtapeEnCours.Numero Then
                index = i
                Exit For
            End If
        Next


        ' Skips at most one hidden step. With steps 2, 3, 4, 5, current step 3 at index 1 and step
        ' 4 marked Affiche_etape False, index becomes 2 and the move lands on 5. Two hidden steps
        ' in a row still land on the second of them.
        If ListeEtapesCalcul.Count > index + 1 AndAlso Not ListeEtapesCalcul.ElementAt(index + 1).Affiche_etape Then
            index = index + 1
        End If

        ' Returns False when the current or skipped step is the last entry, for example index 3 in
        ' a list of four steps.
        If ListeEtapesCalcul.Count <= index + 1 Then Return False
        'Détermine l'élément suivant
        nextElement = ListeEtapesCalcul.ElementAt(index + 1)
        EtapeEnCours = nextElement
        Return True

    End Function

    ''' <summary>
    ''' Moves back one entry and returns True, but returns False without moving when the current
    ''' step is at index 0 or 1, so going back never reaches the first entry. For example, with
    ''' steps 2, 3, 4, moving back from 4 lands on 3, and moving back from 3 returns False. Hidden
    ''' steps are not skipped.
    ''' </summary>
    Public Function SetEtapePrecedent()
        Dim previousElement As EtapeCalcul
        Dim index As Integer

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Recherche l'index de l'élément en cours
        index = 0
        ' A current step missing from the list leaves index at 0, so the method returns False; the
        ' list must not be Nothing.
        For i = 0 To ListeEtapesCalcul.Count - 1
            If ListeEtapesCalcul(i).Numero = EtapeEnCours.Numero Then
                index = i
                Exit For
            End If
        Next

        If (index - 1) <= 0 Then Return False

        previousElement = ListeEtapesCalcul.ElementAt(index - 1)
        EtapeEnCours = previousElement
        Return True

    End Function

    ''' <summary>
    ''' Sets EtapeEnCours to the step whose Numero equals numero. When none matches, index stays 0
    ''' and the first entry is chosen instead.
    ''' </summary>
    Public Sub SetEtapeByNumero(numero As Single)
        Dim index As Integer

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Recherche l'index de l'élément en cours
        index = 0
        ' And does not short-circuit, so ListeEtapesCalcul.Count is read even when Icownic is not
        ' set; the list must not be Nothing. When Icownic is set and the list is empty, the list
        ' is filled from GetListeEtapesJalvelio.
        If GestionInterfaces.ApplicationJalveLio.Icownic And ListeEtapesCalcul.Count = 0 Then
            ListeEtapesCalcul = EtapeCalculRepository.GetListeEtapesJalvelio()
        End If


        For i = 0 To ListeEtapesCalcul.Count - 1
            If ListeEtapesCalcul(i).Numero = numero Then
                index = i
                Exit For
            End If
        Next

        'Détermine l'élément suivant
        Try
            ' On an empty list ElementAt throws, and the Catch leaves EtapeEnCours unchanged.
            EtapeEnCours = ListeEtapesCalcul.ElementAt(index)
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Uses the same lookup and bounds as SetEtapePrecedent, returning Nothing at index 0 or 1, but
    ''' only returns the previous step and never changes EtapeEnCours.
    ''' </summary>
    Public Function GetEtapePrecedent() As EtapeCalcul
        Dim previousElement As EtapeCalcul
        Dim index As Integer

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Recherche l'index de l'élément en cours
        index = 0
        For i = 0 To ListeEtapesCalcul.Count - 1
            If ListeEtapesCalcul(i).Numero = EtapeEnCours.Numero Then
                index = i
                Exit For
            End If
        Next
        If (index - 1) <= 0 Then Return Nothing

        previousElement = ListeEtapesCalcul.ElementAt(index - 1)

        Return previousElement
    End Function

    Public Event RationChanged As EventHandler

    ''' <summary>The mineral specification change awaiting confirmation, with the products it archived.</summary>
    Public Property EtatCDCAConfirmer As EtatCDCAConfirmer

    ''' <summary>
    ''' The print model chosen for this ration.
    ''' </summary>
    Public Property ModeleX As Modele

    ''' <summary>The mineral mix settings put into this ration.</summary>
    Public Property EvremexEnCours As LansaTro.Evremex.DAO.EvremexRecetteParametres

End Class
