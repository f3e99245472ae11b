''' <summary>
''' Backs the region settings screen and plugs into the access-rights machinery by returning its
''' RegionModel and current RegionX through GetModel and GetElementEnCours. InitView builds three
''' menus in a fixed order: settings, access rights, then zootechnical effects. The two menu
''' properties read that list by position. Opening or adding a region follows one sequence: the
''' model loads or creates the record, RegionX takes it from the model, the model and lists are
''' refreshed, the obsolete state is updated, and then AfficherEcran picks the screen.
''' </summary>
Public Class RegionViewModel
Inherits DroitsDAccessViewModel
    Private modeleRegion As RegionModel

    Public Property RegionX As Region
        Get
            Return _regionX
        End Get
        Set(value As Region)
            _regionX = value
            OnPropertyChanged("RegionX")
        End Set
    End Property
    Private _regionX As Region

    ''' <summary>
    ''' The shared access-rights logic reaches this screen's model through this override.
    ''' </summary>
    Public Overrides Function GetModel() As DroitsDAccessModel
        Return Me.modeleRegion
    End Function

    ''' <summary>
    ''' The current region is returned as the generic access-rights record, so RegionX has to be set
    ''' before the inherited logic uses it.
    ''' </summary>
    Public Overrides Function GetElementEnCours() As DroitsDAccessTable
        Return Me.RegionX
    End Function


    Public Property ListeElements As List(Of Region)
        Get
            Return _listeElements
        End Get
        Set(value As List(Of Region))
            _listeElements = value
            OnPropertyChanged("ListeElements")
        End Set
    End Property
    Private _listeElements As List(Of Region)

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
    Public EcranEnCours As Declarations.EtatEcran = Declarations.EtatEcran.CONSULTATION_LISTE

    ''' <summary>
    ''' Index 2 is the third menu added in InitView, "Effets zootechniques", so reordering those Add
    ''' calls changes what this property returns.
    ''' </summary>
    Public Overrides ReadOnly Property MenuEffetZootechnique As MenuModele
        Get
            Return EcranParametrageModele.ListeMenus(2)
        End Get
    End Property
    ''' <summary>
    ''' Index 1 is the second menu added in InitView, "Droits d'accès".
    ''' </summary>
    Public Overrides ReadOnly Property MenuDroitsDAccess As MenuModele
        Get
            Return EcranParametrageModele.ListeMenus(1)
        End Get
    End Property

    Public Sub SupprimerElement(elements As List(Of Region))
        modeleRegion.SupprimerElement(elements, False)
    End Sub

    Public Function EnregistrerElement() As Boolean
        Return modeleRegion.EnregistrerElement
    End Function

    Public Sub New()
        modeleRegion = New RegionModel()
        InitView()
    End Sub

    Private Sub InitView()
        Etat.EstActive = modeleRegion.EditionPossible

        ' The menu list is rebuilt from scratch, with the grid visible only for the first menu.
        ' The settings menu then becomes the selected menu.
        EcranParametrageModele.ListeMenus = New List(Of MenuModele)
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Paramétrage", False, False, ""), .GridVisibility = Windows.Visibility.Visible})
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Droits d'accès", False, False, ""), .GridVisibility = Windows.Visibility.Collapsed})
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Effets zootechniques", False, False, ""), .GridVisibility = Windows.Visibility.Collapsed})
        EcranParametrageModele.MenuX = EcranParametrageModele.ListeMenus.FirstOrDefault
        InitListes()


    End Sub

    ''' <summary>
    ''' AfficheFiche also resets the selected menu to the first entry before AfficheMenu runs, so
    ''' each screen change returns to the settings menu. The list case then switches back to the
    ''' list and hides the menu. The record cases read RegionX.Nom, so RegionX must be set.
    ''' </summary>
    Public Sub AfficherEcran(newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        EcranEnCours = newEcran
        AfficheFiche()
        EcranParametrageModele.AfficheMenu()
        Select Case EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Gestion des clients", False, False, "")
                AfficheListe()
                EcranParametrageModele.CacherMenu()
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Fiche client", False, False, "") & " " & RegionX.Nom
            Case Declarations.EtatEcran.MODIFICATION
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Modification client", False, False, "") & " " & RegionX.Nom
            Case Declarations.EtatEcran.AJOUT
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Ajout client", False, False, "") & " " & RegionX.Nom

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
        ' ListeMenus(0) relies on InitView having filled the menu list, which the constructor
        ' does.
        EcranParametrageModele.MenuX = EcranParametrageModele.ListeMenus(0)
    End Sub

    Public Sub AfficherListeRegions()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ListeElements = RegionModel.GetListeElements(AfficheObsolete)
    End Sub

    Public Sub OuvrirRegion(region As Region)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' RegionX is taken from the model's RegionEnCours after OpenRegion, so the screen and the
        ' model share the same current region before refreshing.
        modeleRegion.OpenRegion(region)
        RegionX = modeleRegion.RegionEnCours
        RafraichitModel()
        RafraichitListes()
        UpdateObsolete()
        ' Unlike the nutrient screen, only Etat.EstActive decides between the editable screen and
        ' the read-only screen here.
        If Etat.EstActive Then
            AfficherEcran(Declarations.EtatEcran.MODIFICATION)
        Else
            AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        End If
    End Sub

    Public Sub AjouterRegion()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The new region is created by the model, and ObsoleteEtat is updated before
        ' RafraichitModel and RafraichitListes run.
        modeleRegion.CreateNewRegion()
        RegionX = modeleRegion.RegionEnCours
        UpdateObsolete()
        RafraichitModel()
        RafraichitListes()
        AfficherEcran(Declarations.EtatEcran.AJOUT)
    End Sub

    Public Function ModificationApportee() As Boolean
        ' The list screen and the read-only record screen cannot hold edits, so the model is asked
        ' only in the MODIFICATION and AJOUT states.
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Or EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then
            Return False
        Else
            Return modeleRegion.ModificationApportee()
        End If
    End Function

    Public Sub UpdateObsolete()
        ' This changes the existing Etat object in place, so the ObsoleteEtat property itself
        ' raises no notification.
        ObsoleteEtat.EstActive = modeleRegion.ObsoleteActive()
    End Sub

    Friend Sub ValiderAffichageModules()
        modeleRegion.ValiderAffichageModules()
    End Sub
End Class
