''' <summary>
''' Backs the nutrient settings screen. It holds the list of nutrients and the nutrient being
''' edited, and passes all loading, saving, deleting and change checks to a NutrimentModel instance.
''' AfficherEcran switches between the list screen and the record screen by toggling two visibility
''' properties, and writes a translated header into EcranParametrageModele. The location decides
''' which edit permissions switch on Etat and EtatRegional. The constructor applies them while
''' location still holds its default value, and SetLocation applies them again once the real
''' location is known.
''' </summary>
Public Class NutrimentView
Inherits BaseModeleParametrage

    Private modeleNutriment As NutrimentModel
    Private location As Declarations.Location

    Public Property NutrimentX As Nutriment
        Get
            Return _nutrimentX
        End Get
        Set(value As Nutriment)
            ' Change notification is raised only when FunctionsApplication.IsEquals reports a
            ' different value, so assigning the same nutrient again does not refresh bindings.
            If Not FunctionsApplication.IsEquals(_nutrimentX, value) Then
                _nutrimentX = value
                OnPropertyChanged("NutrimentX")
            End If
        End Set
    End Property
    Private _nutrimentX As Nutriment

    ''' <summary>
    ''' The property is typed IList, but the setter stores the value in a List(Of Nutriment) field,
    ''' so the assigned value has to be that kind of list.
    ''' </summary>
    Public Property ListeElements As IList
        Get
            Return _listeElements
        End Get
        Set(value As IList)
            _listeElements = value
            OnPropertyChanged("ListeElements")
        End Set
    End Property
    Private _listeElements As List(Of Nutriment)

    ''' <summary>
    ''' The model receives the location before InitView runs, so the permission flags InitView reads
    ''' are taken after the model knows the location.
    ''' </summary>
    Friend Sub SetLocation(location As Declarations.Location)
        Me.location = location
        modeleNutriment.SetLocation(location)
        InitView()
    End Sub

    ''' <summary>
    ''' This fills the backing field directly, so no ListeElements notification is raised and bound
    ''' controls are not refreshed, unlike AfficherListeNutriments.
    ''' </summary>
    Public Sub GetListeElements()
        ' GetListeElements is called on the NutrimentModel type, not on modeleNutriment;
        ' AfficheObsolete is passed to it, so the result depends on that flag.
        _listeElements = NutrimentModel.GetListeElements(AfficheObsolete)
    End Sub

    Public Property AfficheObsolete As Boolean
        Get
            Return _afficheObsolete
        End Get
        Set(value As Boolean)
            _afficheObsolete = value
            OnPropertyChanged("AfficheObsolete")
        End Set
    End Property
    Private _afficheObsolete As Boolean = False

    Public Property ObsoleteEtat As Etat
        Get
            Return _obsoleteEtat
        End Get
        Set(value As Etat)
            _obsoleteEtat = value
            OnPropertyChanged("ObsoleteEtat")
        End Set
    End Property
    Private _obsoleteEtat As Etat = New Etat

    Public Property Etat As Etat = New Etat

    Public Property EtatRegional As Etat = New Etat

    Private WithEvents _EcranParametrageModele As EcranParametrageModele = New EcranParametrageModele
    Public Property EcranParametrageModele As EcranParametrageModele
        Get
            Return _EcranParametrageModele
        End Get
        Set(value As EcranParametrageModele)
            _EcranParametrageModele = value
        End Set
    End Property
    Public Property EcranListeVisibility As Windows.Visibility
        Get
            Return _EcranListeVisibility
        End Get
        Set(value As Windows.Visibility)
            _EcranListeVisibility = value
            OnPropertyChanged("EcranListeVisibility")
        End Set
    End Property
    Private _EcranListeVisibility As Windows.Visibility

    Public Property EcranFicheVisibility As Windows.Visibility
        Get
            Return _EcranFicheVisibility
        End Get
        Set(value As Windows.Visibility)
            _EcranFicheVisibility = value
            OnPropertyChanged("EcranFicheVisibility")
        End Set
    End Property
    Private _EcranFicheVisibility As Windows.Visibility
    ''' <summary>
    ''' This is a plain field, so changing it raises no notification. It starts on the list screen,
    ''' and ModificationApportee reads it.
    ''' </summary>
    Public EcranEnCours As Declarations.EtatEcran = Declarations.EtatEcran.CONSULTATION_LISTE

    Public Sub SupprimerElement(elements As List(Of Nutriment))
        modeleNutriment.SupprimerElement(elements, False)
    End Sub

    Public Function EnregistrerElement() As Boolean
        Return modeleNutriment.EnregistrerElement
    End Function

    Public Sub New()
        modeleNutriment = New NutrimentModel()
        InitView()
    End Sub

    Private Sub InitView()

        ' At MONDIAL level, both states follow EditionPossible. At any other level, general
        ' editing is off and only the regional state may be on, through EditionRegionalPossible.
        If location = Declarations.Location.MONDIAL Then
            Etat.EstActive = modeleNutriment.EditionPossible
            EtatRegional.EstActive = modeleNutriment.EditionPossible
        Else
            Etat.EstActive = False
            EtatRegional.EstActive = modeleNutriment.EditionRegionalPossible
        End If

        InitListes()


    End Sub
    Friend Sub InitListes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    End Sub

    Public Sub AfficherListeNutriments()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ListeElements = NutrimentModel.GetListeElements(AfficheObsolete)
    End Sub

    ''' <summary>
    ''' AfficheFiche always shows the record screen first, and only the list case switches back
    ''' through AfficheListe. For example, in REGIONAL mode the list header is the translated
    ''' "Gestion des nutriments", then " - ", then the region name. The three record cases read
    ''' NutrimentX.NomTraduction, so NutrimentX must already be set.
    ''' </summary>
    Public Sub AfficherEcran(newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        EcranEnCours = newEcran

        AfficheFiche()
        Dim AjoutNomBase As String = ""
        ' The region suffix stays empty except in REGIONAL mode, where it is built from the name
        ' that GestionDonnees.RenvoieNom returns for CODE_REGION_BASE.
        If location = Declarations.Location.REGIONAL Then AjoutNomBase = " - " & GestionDonnees.RenvoieNom(CStr(Declarations.CODE_REGION_BASE), "REGION", "", "", "", False, True, False, "")
        Select Case EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Gestion des nutriments", False, False, "") & AjoutNomBase
                AfficheListe()
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Fiche nutriment", False, False, "") & " " & NutrimentX.NomTraduction & AjoutNomBase
            Case Declarations.EtatEcran.MODIFICATION
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Modification nutriment", False, False, "") & " " & NutrimentX.NomTraduction & AjoutNomBase
            Case Declarations.EtatEcran.AJOUT
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Ajout nutriment", False, False, "") & " " & NutrimentX.NomTraduction & AjoutNomBase
        End Select
    End Sub

    Private Sub AfficheListe()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        EcranFicheVisibility = Windows.Visibility.Collapsed
        EcranListeVisibility = Windows.Visibility.Visible
    End Sub
    Private Sub AfficheFiche()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        EcranFicheVisibility = Windows.Visibility.Visible
        EcranListeVisibility = Windows.Visibility.Collapsed
    End Sub

    Public Sub AfficherListeNutriment()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ListeElements = NutrimentModel.GetListeElements(AfficheObsolete)
    End Sub

    Public Sub OuvrirNutriment(nutriment As Nutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The model opens the nutriment first, and the displayed object is then read back from the
        ' model as GetNutrimentEnCours, not taken from the argument.
        modeleNutriment.OpenNutriment(nutriment)
        NutrimentX = modeleNutriment.GetNutrimentEnCours
        ' The editable screen opens when general editing is active or when the user is region
        ' responsible. Otherwise the read-only record screen opens.
        If Etat.EstActive Or Declarations.EST_RESPONSABLE_REGION Then
            AfficherEcran(Declarations.EtatEcran.MODIFICATION)
        Else
            AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        End If
    End Sub

    Public Sub AjouterNutriment()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The new nutrient comes from the model, so NutrimentX and the model share the same
        ' current record before the AJOUT screen reads its name.
        modeleNutriment.CreateNewNutriment()
        NutrimentX = modeleNutriment.GetNutrimentEnCours
        AfficherEcran(Declarations.EtatEcran.AJOUT)
    End Sub

    Public Function ModificationApportee() As Boolean
        ' The list screen and the read-only record screen cannot hold edits, so the model is asked
        ' only on the MODIFICATION and AJOUT screens.
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Or EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then
            Return False
        Else
            Return modeleNutriment.ModificationApportee()
        End If
    End Function

    Friend Sub RafraichitListes()
        ' Only the model's unit list is reloaded here.
        modeleNutriment.ChargerListeUnites()
    End Sub
End Class
