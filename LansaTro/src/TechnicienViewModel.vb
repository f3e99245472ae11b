' Backs the technician management screen. It holds the bindable state (technician list, countries,
' languages, current technician, visibility flags) and hands loading, opening, creating, saving
' and deleting to `technicienModel`. It drives the shared `EcranParametrageModele` to switch
' between the list view and the detail view and its tab menus. The constructor builds four menus
' through `InitView`, and the two menu properties index into that list, so their positions must
' stay fixed. Opening or adding a technician sets `TechnicienX` from the model, refreshes the
' base-class data and then calls `AfficherEcran`, whose headers read `TechnicienX`.
Imports System.Windows.Input
Imports System.Windows

Public Class TechnicienViewModel
    Inherits DroitsDAccessViewModel
    ''' <summary>
    ''' Declared WithEvents so that `technicienModel_OpenPageRegions` can handle the model's
    ''' `OpenPageRegions` event.
    ''' </summary>
    Public WithEvents technicienModel As New TechnicienModel
    Public Overrides Function GetModel() As DroitsDAccessModel
        Return technicienModel
    End Function
    Public Overrides Function GetElementEnCours() As DroitsDAccessTable
        Return TechnicienX
    End Function

    Private _VersionVisibility As Visibility
    Public Property VersionVisibility As Visibility
        Get
            Return _VersionVisibility
        End Get
        Set(value As Visibility)
            _VersionVisibility = value
            OnPropertyChanged("VersionVisibility")
        End Set
    End Property
    ''' <summary>
    ''' `EstActive` is set by `InitView` from the user's role, and `OuvrirTechnicien` reads it to
    ''' choose between the modification screen and the read-only detail screen.
    ''' </summary>
    Private _etat As New Etat
    Public Property Etat As Etat
        Get
            Return _etat
        End Get
        Set(value As Etat)
            _etat = value
        End Set
    End Property
    ''' <summary>
    ''' Updated only by `AfficherEcran`, and starts on the list screen.
    ''' </summary>
    Public EcranEnCours As EtatEcran = EtatEcran.CONSULTATION_LISTE
    Private _afficherAncienes As Boolean = False
    Public Property AfficherAncienes As Boolean
        Get
            Return _afficherAncienes
        End Get
        Set(value As Boolean)
            _afficherAncienes = value
            OnPropertyChanged("AfficherAncienes")
        End Set
    End Property
    Private _afficherSolutions As Boolean = False
    Public Property AfficherSolutions As Boolean
        Get
            Return _afficherSolutions
        End Get
        Set(value As Boolean)
            _afficherSolutions = value
            OnPropertyChanged("AfficherSolutions")
        End Set
    End Property


    Private _etatAdministration As New Etat
    Public Property EtatAdministration As Etat
        Get
            Return _etatAdministration
        End Get
        Set(value As Etat)
            _etatAdministration = value
            OnPropertyChanged("EtatAdministration")
        End Set
    End Property

    Private _etatAdministrationRegional As New Etat
    Public Property EtatAdministrationRegional As Etat
        Get
            Return _etatAdministrationRegional
        End Get
        Set(value As Etat)
            _etatAdministrationRegional = value
            OnPropertyChanged("EtatAdministrationRegional")
        End Set
    End Property

    Private _afficheInactif As Visibility
    Public Property AfficheInactif As Visibility
        Get
            Return _afficheInactif
        End Get
        Set(value As Visibility)
            _afficheInactif = value
            OnPropertyChanged("AfficheInactif")
        End Set
    End Property

    Private _afficheDateFin As Visibility
    Public Property AfficheDateFin As Visibility
        Get
            Return _afficheDateFin
        End Get
        Set(value As Visibility)
            _afficheDateFin = value
            OnPropertyChanged("AfficheDateFin")
        End Set
    End Property

    ''' <summary>
    ''' The property is typed `IList`, but the backing field is `List(Of Technicien)`, so any value
    ''' assigned must be a `List(Of Technicien)` for the conversion in the setter to succeed.
    ''' </summary>
    Private _listeElements As List(Of Technicien)
    Public Property ListeElements As IList
        Get
            Return _listeElements
        End Get
        Set(value As IList)
            _listeElements = value
            OnPropertyChanged("ListeElements")
        End Set
    End Property

    Private _listePays As List(Of Pays)
    Public Property ListePays As List(Of Pays)
        Get
            Return _listePays
        End Get
        Set(value As List(Of Pays))
            _listePays = value
            OnPropertyChanged("ListePays")
        End Set
    End Property

    Private _listeLangues As List(Of Langue)
    Public Property ListeLangues As List(Of Langue)
        Get
            Return _listeLangues
        End Get
        Set(value As List(Of Langue))
            _listeLangues = value
            OnPropertyChanged("ListeLangues")
        End Set
    End Property

    Private _technicienX As Technicien
    Public Property TechnicienX As Technicien
        Get
            Return _technicienX
        End Get
        Set(value As Technicien)
            _technicienX = value
            OnPropertyChanged("TechnicienX")
        End Set
    End Property

    ''' <summary>
    ''' Index 3 is the "Effets zootechniques" entry added fourth in `InitView`, so this returns
    ''' nothing useful until `InitView` has rebuilt the list.
    ''' </summary>
    Public Overrides ReadOnly Property MenuEffetZootechnique As MenuModele
        Get
            Return EcranParametrageModele.ListeMenus(3)
        End Get
    End Property
    ''' <summary>
    ''' Index 2 is the "Droits d'accès" entry added third in `InitView`.
    ''' </summary>
    Public Overrides ReadOnly Property MenuDroitsDAccess As MenuModele
        Get
            Return EcranParametrageModele.ListeMenus(2)
        End Get
    End Property
    ''' <summary>
    ''' Builds the folder name from the full name by lowercasing it and then removing "~" and
    ''' spaces, for example "Dupont ~Jean" becomes "dupont jean" and then "dupontjean".
    ''' </summary>
    Friend Shared Function GetSousDossierTechnicien(nomPrenom As String) As String
        Dim sousDossier As String = LCase(nomPrenom)
        sousDossier = Replace(sousDossier, "~", "")
        sousDossier = Replace(sousDossier, " ", "")
        Return sousDossier
    End Function
    Public Sub New()
        InitView()
    End Sub
    ''' <summary>
    ''' Lists the .zip backups under "&lt;root&gt;/clients/&lt;sousDossier&gt;" and turns each into
    ''' a `BaseTechnicien` carrying its name and last write time. When
    ''' `ControleURLAccessibleLecture` returns an empty path, no listing is made and an empty list
    ''' is returned. The wait cursor stays on while the listing is read.
    ''' </summary>
    Friend Shared Function GetListeBasesTechnicien(sousDossier As String) As List(Of BaseTechnicien)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        Dim chemin As String = Connexion.ControleURLAccessibleLecture
        Dim liste As New List(Of BaseTechnicien)
        If chemin <> "" Then
            Dim liste_fichiers As List(Of BaseInfo) = Connexion.LectureListeFichiers(chemin + "/clients/" + sousDossier, ".zip")
            For Each info In liste_fichiers
                Dim element As New BaseTechnicien With {.Nom = info.Nom, .Date_sauvegarde = info.LastWriteTime}
                liste.Add(element)
            Next
        End If
        Mouse.OverrideCursor = Cursors.Arrow
        Return liste
    End Function
    ''' <summary>
    ''' Runs once from the constructor, and every instance replaces the shared menu list.
    ''' </summary>
    Private Sub InitView()
        If ADMINISTRATEUR Or DEVELOPPEUR Then
            Etat.EstActive = True
        Else
            Etat.EstActive = False
        End If

        ' The order of these four entries fixes the indexes 0 to 3 used by `AfficheFiche`, the two
        ' menu properties and the region handler. The last two entries start collapsed.
        EcranParametrageModele.ListeMenus = New List(Of MenuModele)
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Paramétrage"), .GridVisibility = Visibility.Visible})
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Administration"), .GridVisibility = Visibility.Visible})
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Droits d'accès"), .GridVisibility = Visibility.Collapsed})
        EcranParametrageModele.ListeMenus.Add(New MenuModele With {.Entete = TraitementChaines.Traduire("Effets zootechniques"), .GridVisibility = Visibility.Collapsed})

        ' Selects the "Paramétrage" tab, the first entry.
        EcranParametrageModele.MenuX = EcranParametrageModele.ListeMenus.FirstOrDefault

        If ADMINISTRATEUR Or DEVELOPPEUR Then
            VersionVisibility = Visibility.Visible
        Else
            VersionVisibility = Visibility.Collapsed
        End If

        InitListes()

        ' World-level administration is editable only when the model allows it. The regional flag,
        ' by contrast, is set per technician on open.
        EtatAdministration.EstActive = technicienModel.EditionMondialPossible
    End Sub
    ''' <summary>
    ''' `AfficheFiche` always runs first, which shows the detail view and selects tab 0. For the
    ''' list case, `AfficheListe` then flips the two visibilities back and the menu is hidden again.
    ''' The three detail headers append `TechnicienX.NomPrenom`, so `TechnicienX` must be set before
    ''' those cases are reached.
    ''' </summary>
    Friend Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        EcranEnCours = newEcran
        AfficheFiche()
        EcranParametrageModele.AfficheMenu()
        Select Case EcranEnCours
            Case EtatEcran.CONSULTATION_LISTE
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Gestion des techniciens")
                AfficheListe()
                EcranParametrageModele.CacherMenu()
            Case EtatEcran.CONSULTATION_FICHE
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Fiche technicien") + " " + TechnicienX.NomPrenom
            Case EtatEcran.MODIFICATION
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Modification technicien") + " " + TechnicienX.NomPrenom
            Case EtatEcran.AJOUT
                EcranParametrageModele.Entete = TraitementChaines.Traduire("Ajout technicien") + " " + TechnicienX.NomPrenom
        End Select
    End Sub
    Private Sub AfficheListe()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        EcranFicheVisibility = Visibility.Collapsed
        EcranListeVisibility = Visibility.Visible
    End Sub
    Private Sub AfficheFiche()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        EcranFicheVisibility = Visibility.Visible
        EcranListeVisibility = Visibility.Collapsed
        ' Resets the selected tab to "Paramétrage" whenever a screen is displayed.
        EcranParametrageModele.MenuX = EcranParametrageModele.ListeMenus(0)
    End Sub
    Public Sub AfficherListeTechniciens()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The two flags choose whether former technicians and solution entries are included in the
        ' reloaded list.
        ListeElements = technicienModel.ChargerListeElements(AfficherAncienes, AfficherSolutions)
    End Sub
    ''' <summary>
    ''' The order matters. The model must load the technician before `TechnicienX` is taken from it,
    ''' and both refreshes run before the screen is chosen, so the header and lists reflect the
    ''' opened record. Users whose `Etat` is active go straight to modification, and all others get
    ''' the read-only detail screen.
    ''' </summary>
    Public Sub OuvrirTechnicien(technicien As Technicien)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        technicienModel.OpenTechnicien(technicien, True)
        TechnicienX = technicienModel.TechnicienEnCours
        RafraichitModel()
        RafraichitListes()
        ' Evaluated after the model has opened this technician.
        EtatAdministrationRegional.EstActive = technicienModel.EditionRegionalPossible
        If Etat.EstActive Then
            AfficherEcran(EtatEcran.MODIFICATION)
        Else
            AfficherEcran(EtatEcran.CONSULTATION_FICHE)
        End If

    End Sub
    ''' <summary>
    ''' A new technician gets regional administration disabled and calls `InitListes` rather than
    ''' `RafraichitListes`, so the lists start from their initial state instead of a loaded record.
    ''' </summary>
    Public Sub AjouterTechnicien()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        technicienModel.CreateNewTechnicien()
        TechnicienX = technicienModel.TechnicienEnCours
        EtatAdministrationRegional.EstActive = False
        RafraichitModel()
        InitListes()
        AfficherEcran(EtatEcran.AJOUT)
    End Sub
    Public Function ModificationApportee() As Boolean
        Return technicienModel.ModificationApportee
    End Function
    ''' <summary>
    ''' Shows the inactivity block when the technician is inactive or has a comment. Only an
    ''' inactive technician also shows and validates the end date. For example, Inactif False with
    ''' Commentaire "x" gives `AfficheInactif` Visible and `AfficheDateFin` Collapsed. Inactif True
    ''' gives both Visible and calls `ValiderDateFin`.
    ''' </summary>
    Public Sub InitActivite()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If technicienModel.TechnicienEnCours.Inactif Or technicienModel.TechnicienEnCours.Commentaire <> "" Then
            AfficheInactif = Visibility.Visible
            If technicienModel.TechnicienEnCours.Inactif Then
                AfficheDateFin = Visibility.Visible
                technicienModel.ValiderDateFin()
            Else
                AfficheDateFin = Visibility.Collapsed
            End If
        Else
            AfficheInactif = Visibility.Collapsed
        End If
    End Sub
    Public Sub SupprimerElements(elements As IList)
        ' Passes False as the second argument of `SupprimerElement`, for all elements given.
        technicienModel.SupprimerElement(elements, False)
    End Sub
    Public Function EnregistrerElement() As Boolean
        Return technicienModel.EnregistrerElement()
    End Function
    ''' <summary>
    ''' After the model refreshes regions, `RegionX` is reset to the selected region whose code is
    ''' `CODE_REGION_BASE` when it is unset or no longer selected. It becomes Nothing when no such
    ''' region is selected. The "Droits d'accès" tab is then shown only for a region manager whose
    ''' technician has the base region selected.
    ''' </summary>
    Public Overrides Sub BeforeRafraichitListes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        technicienModel.RafraichitRegions()
        If IsNothing(TechnicienX.RegionX) Or Not TechnicienX.ListeRegionsSelectionnes.Contains(TechnicienX.RegionX) Then
            TechnicienX.RegionX = (From r In TechnicienX.ListeRegionsSelectionnes Where r.Code_region = CODE_REGION_BASE Select r).FirstOrDefault
        End If
        MenuDroitsDAccess.Etat.Visible = Visibility.Collapsed
        If EST_RESPONSABLE_REGION Then
            For Each region As Region In TechnicienX.ListeRegionsSelectionnes
                If region.Code_region = CODE_REGION_BASE Then
                    MenuDroitsDAccess.Etat.Visible = Visibility.Visible
                End If
            Next
        End If
        ' Hides the zootechnical effects tab whenever access rights are hidden. This method never
        ' makes that tab visible.
        If MenuDroitsDAccess.Etat.Visible = Visibility.Collapsed Then MenuEffetZootechnique.Etat.Visible = Visibility.Collapsed
        technicienModel.VerifierDisponibilitePresentations()
    End Sub

    ''' <summary>
    ''' Raised by the model to bring the user to the "Administration" tab, index 1.
    ''' </summary>
    Private Sub technicienModel_OpenPageRegions() Handles technicienModel.OpenPageRegions
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        EcranParametrageModele.MenuX = EcranParametrageModele.ListeMenus(1)
    End Sub

End Class
