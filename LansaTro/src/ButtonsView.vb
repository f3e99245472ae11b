Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' Base of the button sets of BandeauButtons, which binds its buttons to these properties. Each
''' AfficheBtnXxx is the visibility of one button: hidden until a subclass shows it.
''' EtatBtnValider and EtatBtnModifier hold whether Valider and Modifier can be pressed.
''' </summary>
Public MustInherit Class ButtonsView
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by Afficher with the name of the one AfficheBtnXxx property that changed, and by
    ''' CacherTousLesBoutonsAction with an empty name, which WPF bindings read as a change of every
    ''' property of this object.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Holds the visibility of each button, keyed by the name of its AfficheBtnXxx property; an
    ''' entry exists only once that property has been set, and CacherTousLesBoutonsAction removes
    ''' them all.
    ''' </summary>
    Private ReadOnly _affiche As New Dictionary(Of String, Visibility)

    ''' <summary>
    ''' These two and the Etat properties below raise no PropertyChanged when replaced, so a bound
    ''' view sees a new value only on a later full refresh, such as the one
    ''' CacherTousLesBoutonsAction raises.
    ''' </summary>
    Public Overridable Property AjouterToolTip As String
    Public Overridable Property TooltipCopier As String
    ''' <summary>
    ''' Each instance gets its own Etat objects, all pressable at first; code that toggles them,
    ''' such as RationAlternativeActive, changes EstActive on the same object rather than replacing
    ''' it, so bindings keep pointing at it.
    ''' </summary>
    Public Property EtatBtnValider As New Etat With {.EstActive = True}
    Public Property EtatBtnModifier As New Etat With {.EstActive = True}
    Public Property EtatBtnRationAlternative As New Etat With {.EstActive = True}

    ''' <summary>
    ''' The clicks of the buttons of this set, handled by the view model that holds it.
    ''' </summary>
    Public Event BtnAfficherFicheClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnAfficherListeClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnAjouterNutrimentClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnAjouterProduitClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnEmailClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnEuroClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnExcelClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnExportClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    ''' <summary>
    ''' Raised by OnBtnFermerClick in the relay part of this class, which passes the host's sender
    ''' and arguments through unchanged.
    ''' </summary>
    Public Event BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnImprimerClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnLibraClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnMiseAJourClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnModifierClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnNouveauPrixClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnPdfClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event BtnSupprimerClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
    ''' <summary>
    ''' Raised by OnBtnValiderClick in the relay part of this class, so handlers see the original
    ''' sender rather than this object.
    ''' </summary>
    Public Event BtnValiderClick(ByVal sender As Object, ByVal e As RoutedEventArgs)

    ''' <summary>
    ''' Each button set decides here which AfficheBtnXxx to show and which Etat to enable; every
    ''' overload below ends up calling it unless a subclass overrides that overload.
    ''' </summary>
    Public MustOverride Sub MiseAJourAffichageBoutonAction()

    ''' <summary>
    ''' The overloads with a context fall back to the plain update in a set that has no use for it.
    ''' </summary>
    Public Overridable Sub MiseAJourAffichageBoutonAction(ByVal noEtape As Single, ByVal newRation As Ration, ByVal compositionAffiche As Boolean)
        ' The step number, ration and composition flag are dropped here; a set whose buttons
        ' depend on them overrides this overload.
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Same fallback for callers that pass the screen state, the selected index and a location.
    ''' </summary>
    Public Overridable Sub MiseAJourAffichageBoutonAction(ByVal ecran As Declarations.EtatEcran, ByVal selectedIndex As Integer, ByVal location As Declarations.Location)
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Same fallback for the fullest context; a subclass may override any subset of the three
    ''' overloads, and each one it leaves alone still reaches the plain update.
    ''' </summary>
    Public Overridable Sub MiseAJourAffichageBoutonAction(ByVal ecran As Declarations.EtatEcran, ByVal selectedIndex As Integer, ByVal action As Declarations.EtatEcran, ByVal ecranEleveur As EcranEleveur, ByVal itemSource As System.Collections.IList, ByVal transfertBase As Boolean, ByVal afficheGraphes As Boolean, ByVal eleveurCommun As Boolean)
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Clearing the store drops every stored visibility in one step; the single empty-name
    ''' notification then makes each binding re-read its property, instead of one event per button.
    ''' </summary>
    Public Sub CacherTousLesBoutonsAction()
        _affiche.Clear()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    ''' <summary>
    ''' Overridable, unlike AfficherBtnNouveauPrix, so a set can tie other changes to the showing or
    ''' hiding of Enregistrer.
    ''' </summary>
    Public Overridable Sub AfficherBtnEnregistrer()
        AfficheBtnEnregistrer = Visibility.Visible
    End Sub

    Public Overridable Sub CacherBtnEnregistrer()
        AfficheBtnEnregistrer = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Does nothing here; a set that has something to show for step 9 with a model overrides it.
    ''' </summary>
    Public Overridable Sub AfficherEtape9(ByVal modele As Modele)
    End Sub

    ''' <summary>
    ''' Sets AfficheBtnInformation; the method name says Info where the property says Information.
    ''' </summary>
    Public Sub AfficherBtnInfo()
        AfficheBtnInformation = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Changes the existing Etat in place; this class raises no PropertyChanged for it, so any
    ''' update of the bound button depends on Etat itself.
    ''' </summary>
    Public Sub RationAlternativeActive()
        EtatBtnRationAlternative.EstActive = True
    End Sub

    Public Sub RationAlternativeDesactive()
        EtatBtnRationAlternative.EstActive = False
    End Sub

    ''' <summary>
    ''' CallerMemberName fills nom with the name of the property whose getter calls this, e.g.
    ''' "AfficheBtnPdf" from AfficheBtnPdf, so each property reads its own entry without spelling
    ''' out its name.
    ''' </summary>
    Private Function Affiche(<CallerMemberName> Optional nom As String = Nothing) As Visibility
        Dim valeur As Visibility = Visibility.Collapsed
        _affiche.TryGetValue(nom, valeur)
        Return valeur
    End Function

    ''' <summary>
    ''' Stores the value under the calling setter's name and notifies with that same name, which is
    ''' the binding path; it notifies on every set, even when the value is unchanged.
    ''' </summary>
    Private Sub Afficher(valeur As Visibility, <CallerMemberName> Optional nom As String = Nothing)
        _affiche(nom) = valeur
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(nom))
    End Sub

    ''' <summary>
    ''' Every AfficheBtnXxx follows this shape; because the key and the notified name both come from
    ''' the property name, renaming a property keeps them in step but breaks any binding path that
    ''' still uses the old name.
    ''' </summary>
    Public Property AfficheBtnAfficherFiche As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnAfficherListe As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnAjouterNutriment As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnAjouterProduit As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnArchiver As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnBasculePMS As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnBilanRationnement As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnCalculer As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnComparaison As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnCopie As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnCopierDepuis As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnEmail As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    ''' <summary>
    ''' Also set by AfficherBtnEnregistrer and CacherBtnEnregistrer, which subclasses may override.
    ''' </summary>
    Public Property AfficheBtnEnregistrer As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnEuro As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnExcel As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnExport As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnExtractionMelange As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnFermer As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnImprimer As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnImprimerEtape4 As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    ''' <summary>
    ''' Set by AfficherBtnInfo as well as directly.
    ''' </summary>
    Public Property AfficheBtnInformation As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnLibra As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnMineralCarte As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnMiseAJour As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnModeleImpression As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    ''' <summary>
    ''' Visibility only; whether the shown Modifier button can be pressed is held in
    ''' EtatBtnModifier.
    ''' </summary>
    Public Property AfficheBtnModifier As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnNouveauPrix As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnPdf As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnPermutation As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnPlanRationnement As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnPrecedent As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    ''' <summary>
    ''' Visibility only; whether the shown button can be pressed is EtatBtnRationAlternative,
    ''' changed by RationAlternativeActive and RationAlternativeDesactive.
    ''' </summary>
    Public Property AfficheBtnRationAlternative As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnRecuperer As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnSuivant As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    Public Property AfficheBtnSupprimer As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property
    ''' <summary>
    ''' Visibility only; whether the shown Valider button can be pressed is held in EtatBtnValider.
    ''' </summary>
    Public Property AfficheBtnValider As Visibility
        Get
            Return Affiche()
        End Get
        Set(value As Visibility)
            Afficher(value)
        End Set
    End Property


    ''' <summary>
    ''' Shortcut for the NouveauPrix visibility; not overridable, so every set shows this button the
    ''' same way.
    ''' </summary>
    Public Sub AfficherBtnNouveauPrix()
        AfficheBtnNouveauPrix = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Counterpart of AfficherBtnNouveauPrix, likewise not overridable, so every set hides this
    ''' button the same way.
    ''' </summary>
    Public Sub CacherBtnNouveauPrix()
        AfficheBtnNouveauPrix = Visibility.Collapsed
    End Sub

End Class
