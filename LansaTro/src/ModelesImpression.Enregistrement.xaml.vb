' Saves, closes and deletes templates held as Modele, ModeleRegional or ModeleNational rows
' through the LINQ to SQL context db. The page's screen state in EcranEnCours drives each path.
' Every way of leaving goes through BtnFermerClick, whose Boolean result tells the caller whether
' leaving may go on. Edits are made on the working copy ModeleEnCours and copied into the tracked
' entity ModeleSource before SubmitChanges, then productions and buttons are saved. Deletion
' submits each selected template's children first and queues the template for one final submit.
#Region " Imports "

Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Ink
Imports System.Data.Linq

Imports LansaTro.CalculRepository
Imports LansaTro.ModeleRepository
Imports LansaTro.BoutonRepository

#End Region

Partial Public Class ModelesImpression
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Set elsewhere; when True, the next ContainerLoaded refreshes the button list once and clears
    ''' it.
    ''' </summary>
    Private Ouvert As Boolean
    ''' <summary>
    ''' Current screen state; closing and saving branch on it, and a successful add switches it to
    ''' MODIFICATION.
    ''' </summary>
    Private EcranEnCours As EtatEcran
    ''' <summary>
    ''' Working copy being edited or deleted, late-bound as Object so it can hold any of the three
    ''' template types; its members are resolved at run time.
    ''' </summary>
    Private ModeleEnCours As Object
    ''' <summary>
    ''' Entity attached to db that receives the working copy's values through CopyFrom before each
    ''' submit.
    ''' </summary>
    Private ModeleSource As Object
    ''' <summary>
    ''' Calling page when hosted in a window; Nothing means the page runs inside navigation, which
    ''' changes how closing works.
    ''' </summary>
    Private ParentPage As CalculRation
    ''' <summary>
    ''' Once True, BtnFermerClick returns True at once and FormeClosing skips it, so no save prompt
    ''' appears again.
    ''' </summary>
    Private Abandonner As Boolean

#Region " Init "

    Private Sub ContainerLoaded(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The flag makes the refresh happen only on the first load after it was set, not on every
        ' later load.
        If Ouvert Then
            RefreshListBoutons()
            Ouvert = False
        End If
    End Sub

#End Region

#Region " Evenements Bouton Bandeau "

    ''' <summary>
    ''' Returns True when leaving may go on and False to keep the user on the page; FormeClosing
    ''' uses the result to cancel the window close.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If Not Abandonner Then
            Select Case EcranEnCours
                Case EtatEcran.CONSULTATION_FICHE
                    AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                    MiseAJourAffichageBoutonAction()
                    Return True
                Case EtatEcran.CONSULTATION_LISTE
                    ' FormeClosing passes Me as sender, so only a real click on the close button
                    ' closes or navigates; a window already closing just gets True.
                    If sender.Equals(ucBandeauButtons.btnFermer) Then
                        If Not IsNothing(ParentPage) Then
                            ParentPage.ChargerListeImpression()
                            ' The page's parent must be a Window here, which holds only when
                            ' ParentPage was given.
                            CType(Me.Parent, Window).Close()
                        Else
                            NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                        End If
                    Else
                        Return True
                    End If
                Case EtatEcran.MODIFICATION, EtatEcran.AJOUT
                    ' Yes saves and returns to the list, Cancel stays on the page with False, and
                    ' any other answer discards the edits.
                    Dim rep As Integer = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?"), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                    If rep = MessageBoxResult.Yes Then
                        If EnregistrerModifications() = False Then
                            Return False
                        End If
                        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                        MiseAJourAffichageBoutonAction()
                    ElseIf rep = MessageBoxResult.Cancel Then
                        Return False
                    Else
                        ' Without a parent window, discarding just drops back to the list and
                        ' clears the bound data.
                        If IsNothing(ParentPage) Then
                            AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                            DataContext = Nothing
                            Return True
                        End If
                        ' Set before Close so the FormeClosing that Close raises doesn't prompt a
                        ' second time.
                        Abandonner = True
                        ParentPage.ChargerListeImpression()
                        If sender.Equals(ucBandeauButtons.btnFermer) Then
                            CType(Me.Parent, Window).Close()
                        End If
                        Return True
                    End If
                    Return True
            End Select
            Return True
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Runs the close logic unless already abandoned and cancels the window close when it returns
    ''' False; the parent list is reloaded even when the close is cancelled.
    ''' </summary>
    Private Sub FormeClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If Not Abandonner Then
            If Not BtnFermerClick(Me, New System.Windows.RoutedEventArgs) Then e.Cancel = True
        End If
        If Not IsNothing(ParentPage) Then ParentPage.ChargerListeImpression()
    End Sub

    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' On failure the form stays open with its data so the user can correct it.
        If EnregistrerModifications() Then
            AfficherEcran(EtatEcran.CONSULTATION_LISTE)
            DataContext = Nothing
        End If
    End Sub

#End Region

#Region " Enregistrement "

    ''' <summary>
    ''' Saves according to the screen state and reloads the list; returns False when validation or
    ''' the database write fails. The wait cursor is set back to the arrow on every return path.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait

        ' Runs before any template is validated or submitted, whatever the screen state.
        SauvegarderRation()

        Select Case EcranEnCours
            Case EtatEcran.MODIFICATION
                If ModifierModele() = False Then
                    Mouse.OverrideCursor = Cursors.Arrow
                    Return False
                End If
            Case EtatEcran.AJOUT
                If AjouterModele() Then
                    ' After the first insert, later saves of the same template update it instead
                    ' of inserting it again.
                    EcranEnCours = EtatEcran.MODIFICATION
                Else
                    Mouse.OverrideCursor = Cursors.Arrow
                    Return False
                End If
        End Select

        ' Other screen states skip both branches, save only the ration, and still reload and
        ' return True.
        ChargerListeElement()
        Mouse.OverrideCursor = Cursors.Arrow
        Return True
    End Function

    ''' <summary>
    ''' Productions and buttons are saved only after the template itself was written. Any exception
    ''' from these steps drops pending updates and returns False.
    ''' </summary>
    Private Function ModifierModele() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If ModeleEnCours.Valider(EcranEnCours) Then
            ModeleEnCours.Statut = StatutApplication.Modifie
            ' db tracks ModeleSource, not the working copy, so the values must be copied before
            ' SubmitChanges.
            ModeleSource.CopyFrom(ModeleEnCours)
            Try
                db.SubmitChanges()
                SauvegarderProductions()
                SauvegarderBoutons()
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                GestionBase.DiscardUpdates()
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same flow as ModifierModele for a new template, adding code generation, owner fields and an
    ''' insert into the table of the current level.
    ''' </summary>
    Private Function AjouterModele() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If ModeleEnCours.Valider(EcranEnCours) Then
            ModeleEnCours.SetCodeModele()
            ' Each level stamps only its own owner fields: breeder templates get technician and
            ' region, regional templates the region, national templates the country.
            Select Case EcranModeleEnCours
                Case Location.ELEVEUR
                    ModeleEnCours.Code_user = CODE_TECHNICIEN_BASE
                    ModeleEnCours.Code_region_user = CODE_REGION_BASE
                Case Location.REGIONAL
                    ModeleEnCours.Code_region = CODE_REGION_BASE
                Case Location.NATIONAL
                    ModeleEnCours.Code_pays = CODE_PAYS_BASE
            End Select
            ModeleEnCours.Statut = StatutApplication.Cree
            ModeleSource.CopyFrom(ModeleEnCours)
            ' The insert target must match the level, since the three levels are separate entity
            ' types and tables.
            Select Case EcranModeleEnCours
                Case Location.ELEVEUR
                    db.Modele.InsertOnSubmit(ModeleSource)
                Case Location.REGIONAL
                    db.ModeleRegional.InsertOnSubmit(ModeleSource)
                Case Location.NATIONAL
                    db.ModeleNational.InsertOnSubmit(ModeleSource)
            End Select
            Try
                db.SubmitChanges()
                SauvegarderProductions()
                SauvegarderBoutons()
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' Drops the queued insert so a failed add isn't sent again by the next submit.
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

#End Region

#Region " Suppression "

    ''' <summary>
    ''' Each selected template is loaded into the working copy so the child-deletion helpers know
    ''' its key; children are submitted at once, while template deletes are queued and sent by the
    ''' final submit.
    ''' </summary>
    Private Sub SupprimerModele()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Dim msg As String
        Dim msgObsoletes As String = ""
        Dim lstObsoletes As New List(Of Modele)
        Dim NbCalculs As Integer
        Dim CodeModele As Integer
        Try
            'Suppression de chaque element sélectionné s'il n'est pas utilisé dans un calcul
            Select Case EcranModeleEnCours
                Case Location.ELEVEUR
                    For Each Modele As Modele In lvModeles.SelectedItems
                        ' Overwrites the working copy; SupprimerProductions and SupprimerBoutons
                        ' read the key from it.
                        ModeleEnCours.CopyFrom(Modele)
                        CodeModele = CType(ModeleEnCours, Modele).Code_modele
                        ' Only breeder templates are checked for use by calculations; regional and
                        ' national ones are deleted without this check.
                        NbCalculs = CalculRepository.GetListeCalculsByModele(CodeModele).Count
                        If NbCalculs = 0 Then
                            ' AndAlso skips button removal when productions fail, and the template
                            ' stays if either step fails.
                            If SupprimerProductions() AndAlso SupprimerBoutons() Then
                                db.Modele.DeleteOnSubmit(Modele)
                            End If
                        Else
                            ' Used templates are kept and their names listed for the prompt below,
                            ' one per line: used templates A and B give "A" CRLF "B" CRLF.
                            msgObsoletes &= Modele.Nom & vbCrLf
                            lstObsoletes.Add(Modele)
                        End If
                    Next
                Case Location.REGIONAL
                    For Each ModeleRegional As ModeleRegional In lvModeles.SelectedItems
                        ModeleEnCours.CopyFrom(ModeleRegional)
                        ' The template is queued for deletion only when both removals succeed.
                        If SupprimerProductions() AndAlso SupprimerBoutons() Then
                            db.ModeleRegional.DeleteOnSubmit(ModeleRegional)
                        End If
                    Next
                Case Location.NATIONAL
                    For Each ModeleNational As ModeleNational In lvModeles.SelectedItems
                        ModeleEnCours.CopyFrom(ModeleNational)
                        If SupprimerProductions() AndAlso SupprimerBoutons() Then
                            db.ModeleNational.DeleteOnSubmit(ModeleNational)
                        End If
                    Next
            End Select
            If msgObsoletes <> "" Then
                msg = ""
                If msgObsoletes <> "" Then
                    msg &= TraitementChaines.Traduire("Impossible de supprimer ses modèles : ") & vbCrLf _
                        & msgObsoletes & vbCrLf _
                        & TraitementChaines.Traduire("un calcul au moins en fait partie !")
                    msg &= vbCrLf & TraitementChaines.Traduire("Voulez-vous les déclarer obsolètes ?")
                End If

                ' Answering Yes only flags the listed templates; none used by a calculation is
                ' deleted.
                If MsgBox(msg, MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes Then
                    For Each Modele As Modele In lstObsoletes
                        Modele.Obsolete = True
                    Next
                End If
            End If
            ' Sends the queued template deletions and any obsolete flags together.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the production rows of the template in ModeleEnCours and submits at once; on error
    ''' it logs, discards pending inserts and deletes, and returns False.
    ''' </summary>
    Private Function SupprimerProductions() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            Select Case Me.EcranModeleEnCours
                Case Location.ELEVEUR
                    ' Breeder rows go through the repository with the key and -1 for both other
                    ' arguments.
                    ModeleProductionRepository.SupprimerByCodeModele(CType(ModeleEnCours, Modele).Code_modele, -1, -1)
                Case Location.REGIONAL
                    db.ModeleRegionalProduction.DeleteAllOnSubmit(From ar In db.ModeleRegionalProduction Where ar.Code_modele_regional = CType(ModeleEnCours, ModeleRegional).Code_modele_regional)
                Case Location.NATIONAL
                    db.ModeleNationalProduction.DeleteAllOnSubmit(From ar In db.ModeleNationalProduction Where ar.Code_modele_national = CType(ModeleEnCours, ModeleNational).Code_modele_national)
            End Select
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes characteristics first, then the button rows of the template in ModeleEnCours,
    ''' submitting right away.
    ''' </summary>
    Private Function SupprimerBoutons() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            ' A failure there returns before any button row is queued.
            If Not SupprimerCaracteristiques() Then Return False
            Select Case Me.EcranModeleEnCours
                Case Location.ELEVEUR
                    db.ModeleBouton.DeleteAllOnSubmit(From ar In db.ModeleBouton Where ar.Code_modele = CType(ModeleEnCours, Modele).Code_modele)
                Case Location.REGIONAL
                    db.ModeleRegionalBouton.DeleteAllOnSubmit(From ar In db.ModeleRegionalBouton Where ar.Code_modele_regional = CType(ModeleEnCours, ModeleRegional).Code_modele_regional)
                Case Location.NATIONAL
                    db.ModeleNationalBouton.DeleteAllOnSubmit(From ar In db.ModeleNationalBouton Where ar.Code_modele_national = CType(ModeleEnCours, ModeleNational).Code_modele_national)
            End Select
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

#End Region

End Class
