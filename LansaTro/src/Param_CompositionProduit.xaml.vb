' Page that edits the composition of a composite product: a list of component rows, each with a
' rate, whose rates must add up to 100 before saving. Init picks one of two modes (Produit with
' CompositionProduit rows, or ProduitRegional with CompositionProduitRegional rows), fills the two
' combo boxes and loads the rows. Rows are held twice: ComposantsSource keeps the database
' entities and ComposantsEnCours keeps copies bound to the grid, so edits stay off the entities
' until saving. Grid events and the copy button compare the two lists to show or hide the Save
' button, and the close handler reads that button's visibility as the unsaved-changes flag. Saving
' writes back through the shared db context and then closes the hosting window.
Option Explicit On

Imports System.Linq.Enumerable
Imports System.Linq.Queryable
Imports System.ComponentModel.TypeDescriptor
Imports System.Reflection

Imports System.Data.SqlServerCe


Public Class Param_CompositionProduit
    Inherits System.Windows.Controls.Page

#Region "Déclaration variables générales"

    ''' <summary>
    ''' Screen state, written only by AfficherEcran.
    ''' </summary>
    Private EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Grid-bound copies of the rows, typed Object so one field can hold either a List(Of
    ''' CompositionProduit) or a List(Of CompositionProduitRegional); its members are resolved
    ''' late-bound.
    ''' </summary>
    Private ComposantsEnCours As Object
    ''' <summary>
    ''' Entities as loaded from db, or as rebuilt after a delete-and-insert save; the reference list
    ''' for change detection and the targets of in-place updates.
    ''' </summary>
    Private ComposantsSource As Object
    Private ProduitSource As Object
    ''' <summary>
    ''' Copy of the product passed to Init; its code filters the queries in both modes.
    ''' </summary>
    Private ProduitEnCours As Object
    ''' <summary>
    ''' True selects the Produit tables and False the ProduitRegional tables; the load, save and
    ''' display branches switch on it.
    ''' </summary>
    Private ProduitEleveur As Boolean
    Private ParentPage As Object


#End Region

#Region "Constructeur"
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Traduction de la form
        TraduireForm(Me)

        ' Starts the button bar in its close state; the Save button is shown later, when a change
        ' is detected.
        Me.ucBandeauButtons.InitFermer()

    End Sub

#End Region

#Region "Chargement données"

    Public Sub Init(ByVal page As Param_Produit, ByVal estProduitEleveur As Boolean, ByVal produit As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ProduitEleveur = estProduitEleveur
        ParentPage = page
        If ProduitEleveur Then
            Me.ProduitSource = New Produit
            Me.ProduitEnCours = New Produit
        Else
            Me.ProduitSource = New ProduitRegional
            Me.ProduitEnCours = New ProduitRegional
        End If
        Me.ProduitSource = produit
        ' ProduitEnCours takes the field values of the passed product through CopyFrom, so the
        ' queries below read the product code from this copy.
        Me.ProduitEnCours.CopyFrom(Me.ProduitSource)

        ' Order matters: ProduitEleveur and ProduitEnCours must be set first, because each loader
        ' casts ProduitEnCours to the type that the mode implies.
        ChargerListeProduits()
        ChargerListeProduitsComposants()
        ChargerComposants()

        GererAffichage()

    End Sub

    Public Sub ChargerListeProduits()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim listeProduits As Object
            If Me.ProduitEleveur Then
                ' Lists only other composite products, excluding the current one so it cannot be
                ' copied from itself; in the Produit mode, rows with Statut 3 are also left out.
                ' Results are sorted by Nom.
                listeProduits = (From prod In db.Produit Where prod.Compose And prod.Code_produit <> CType(Me.ProduitEnCours, Produit).Code_produit And prod.Statut <> CByte(3) Select prod).OrderBy(Function(prod) prod.Nom).ToList()
            Else
                listeProduits = (From prod In db.ProduitRegional Where prod.Compose And prod.Code_produit_regional <> CType(Me.ProduitEnCours, ProduitRegional).Code_produit_regional Select prod).OrderBy(Function(prod) prod.Nom).ToList()
            End If
            Me.cboProduits.ItemsSource = listeProduits
        Catch ex As Exception
            ' On failure the error is logged and the combo box keeps its previous ItemsSource.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ChargerListeProduitsComposants()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim listeProduits As Object
            If Me.ProduitEleveur Then
                listeProduits = (From prod In db.Produit Where prod.Statut <> CByte(3) Select prod).OrderBy(Function(prod) prod.Nom).ToList()
            Else
                ' The regional list comes from the repository call with -1 as its argument, not
                ' from a local query.
                listeProduits = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
            End If
            Me.cboProduitComposant.ItemsSource = listeProduits
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Public Sub ChargerComposants()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            If Me.ProduitEleveur Then
                Me.ComposantsEnCours = New List(Of CompositionProduit)
                ' Source rows are the entities whose compose code equals the current product's
                ' code.
                Me.ComposantsSource = (From prod In db.CompositionProduit Where prod.Code_produit_compose = CType(Me.ProduitEnCours, Produit).Code_produit Select prod).ToList()
            Else
                Me.ComposantsEnCours = New List(Of CompositionProduitRegional)
                Me.ComposantsSource = (From prod In db.CompositionProduitRegional Where prod.Code_produit_regional_compose = CType(Me.ProduitEnCours, ProduitRegional).Code_produit_regional Select prod).ToList()
            End If
            For Each composant In Me.ComposantsSource
                Dim newComposantEnCours
                If ProduitEleveur Then
                    newComposantEnCours = New CompositionProduit
                Else
                    newComposantEnCours = New CompositionProduitRegional
                End If
                ' Each row is copied so that grid edits change only the copy, while
                ' ComposantsSource stays as loaded for ModificationApportee.
                newComposantEnCours.CopyFrom(composant)
                Me.ComposantsEnCours.Add(newComposantEnCours)
            Next
            Me.dgComposition.ItemsSource = Me.ComposantsEnCours

            CalculerTauxGlobal()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub CalculerTauxGlobal()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Rafraichissement Taux Global
        If Not IsNothing(Me.ComposantsEnCours) Then
            Dim tauxGlobal As Single
            ' Sums Taux over all rows, late-bound, starting from 0 as Single; for example, rates
            ' 50, 30 and 20 give 100, and an empty list gives 0.
            tauxGlobal = Me.ComposantsEnCours.Cast(Of Object).Aggregate(Of Single)(0, Function(current, composant) current + composant.Taux)
            Me.txtTauxGlobal.Text = tauxGlobal
        Else
            Me.txtTauxGlobal.Text = ""
        End If

    End Sub

    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Saving is refused unless the displayed total converts to exactly 100; with rates 40, 35
        ' and 24 the total is 99, and the message box is shown instead.
        If CDbl(Me.txtTauxGlobal.Text) = 100 Then
            ' Mise à jour composants dans objet Produit
            Try
                ' With the same row count, rows are matched by index: the source entity at
                ' position i takes the values of grid row i, marked with Statut 1, and one
                ' SubmitChanges updates them all.
                If Me.ComposantsEnCours.Count = Me.ComposantsSource.Count Then
                    ' Update des objets
                    For iComposant = 0 To Me.ComposantsEnCours.Count - 1
                        Me.ComposantsEnCours(iComposant).Statut = CByte(1)
                        Me.ComposantsSource(iComposant).CopyFrom(Me.ComposantsEnCours(iComposant))
                    Next
                    ' Update en base
                    db.SubmitChanges()
                Else
                    'Supprimer toutes les lignes ayant le même produit composé et correspondant à VeilleurPerf
                    ' Et insertion des nouvelles lignes présentes dans la datagrid
                    If Me.ProduitEleveur Then
                        Dim listeComposantstoImport As New List(Of CompositionProduit)
                        ' Grid rows are gathered into a list before the delete is submitted.
                        For Each ligne As CompositionProduit In Me.dgComposition.ItemsSource
                            listeComposantstoImport.Add(ligne)
                        Next
                        ' With a different count, all stored rows of this composite product (here
                        ' also with the same Code_user) are deleted and submitted first; then a
                        ' fresh entity is inserted for each gathered grid row, with Statut 1.
                        db.CompositionProduit.DeleteAllOnSubmit(From np In db.CompositionProduit Where np.Code_produit_compose = CType(Me.ProduitEnCours, Produit).Code_produit And np.Code_user = CType(Me.ProduitEnCours, Produit).Code_user)
                        db.SubmitChanges()
                        For Each ligne As CompositionProduit In listeComposantstoImport
                            Dim nouvelleLigne = New CompositionProduit
                            ligne.Statut = 1
                            nouvelleLigne.CopyFrom(ligne)
                            db.CompositionProduit.InsertOnSubmit(nouvelleLigne)
                        Next
                        db.SubmitChanges()
                    Else
                        Dim listeComposantstoImport As New List(Of CompositionProduitRegional)
                        For Each ligne As CompositionProduitRegional In Me.dgComposition.ItemsSource
                            listeComposantstoImport.Add(ligne)
                        Next
                        db.CompositionProduitRegional.DeleteAllOnSubmit(From np In db.CompositionProduitRegional Where np.Code_produit_regional_compose = CType(Me.ProduitEnCours, ProduitRegional).Code_produit_regional)
                        db.SubmitChanges()
                        For Each ligne As CompositionProduitRegional In listeComposantstoImport
                            Dim nouvelleLigne = New CompositionProduitRegional
                            ' Rows with a compose code or region of 0 receive the current
                            ' product's code or CODE_REGION_BASE before being copied.
                            If ligne.Code_produit_regional_compose = 0 Then
                                ligne.Code_produit_regional_compose = Me.ProduitEnCours.Code_produit_regional
                            End If
                            If ligne.Code_region = 0 Then
                                ligne.Code_region = CODE_REGION_BASE
                            End If
                            ligne.Statut = 1
                            nouvelleLigne.CopyFrom(ligne)
                            db.CompositionProduitRegional.InsertOnSubmit(nouvelleLigne)
                        Next
                        db.SubmitChanges()
                    End If

                    ' ComposantsSource is rebuilt from copies of the grid rows, so a following
                    ' ModificationApportee reports no change.
                    Me.ComposantsSource.Clear()
                    For Each composant In Me.ComposantsEnCours
                        Dim newComposantSource
                        If ProduitEleveur Then
                            newComposantSource = New CompositionProduit
                        Else
                            newComposantSource = New CompositionProduitRegional
                        End If
                        newComposantSource.CopyFrom(composant)
                        Me.ComposantsSource.Add(newComposantSource)
                    Next
                End If
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                ' On any failure, pending updates, inserts and deletes are discarded on the shared
                ' context and False is returned, so the callers keep the page open.
                GestionBase.DiscardUpdates()
                GestionBase.DiscardInsertsAndDeletes()
                Return False
            End Try
        Else
            MsgBox(Traduire("Le taux global n'est pas de 100 %", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        'Masquer boutons Enregistrer
        Me.ucBandeauButtons.CacherBtnEnregistrer()

        Return True
    End Function

    ''' <summary>
    ''' Returns True when the counts differ (a row was added or removed, or a copied list has
    ''' another size); otherwise returns True when any row fails EstEgal against the source row at
    ''' the same index.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' on vérifie s'il y a une modification : nombre de lignes différent sur les 2 listes ou une ligne différente
        If Me.ComposantsEnCours.Count <> Me.ComposantsSource.Count Then
            Return True
        Else
            ' lecture des 2 listes
            For iComposant = 0 To Me.ComposantsEnCours.Count - 1
                If Not Me.ComposantsEnCours(iComposant).EstEgal(Me.ComposantsSource(iComposant)) Then
                    Return True
                End If
            Next
        End If

        Return False

    End Function

#End Region

#Region "Evènements écrans"

    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If EnregistrerModifications() Then
            ' After a successful save the Save button is already hidden, so the close handler
            ' closes without asking.
            BtnFermerClick(Me.ucBandeauButtons.btnFermer, New RoutedEventArgs)
        End If

    End Sub

    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The visible Save button serves as the unsaved-changes flag.
        If Me.ucBandeauButtons.btnEnregistrer.Visibility = Windows.Visibility.Visible Then
            Dim reponse = CInt(MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées ?", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing))
            If reponse = MsgBoxResult.Yes Then
                ' Yes closes only if the save succeeds; Cancel keeps the page open; No hides Save,
                ' clears DataContext and closes without writing.
                If Not EnregistrerModifications() Then Exit Sub
            ElseIf reponse = MsgBoxResult.Cancel Then
                Exit Sub
            Else
                Me.ucBandeauButtons.CacherBtnEnregistrer()
                Me.DataContext = Nothing
            End If
        End If

        Dim win As Window
        ' The page must be hosted directly in a Window, because Parent is converted to Window and
        ' then closed.
        win = Me.Parent
        win.Close()

    End Sub

    Private Sub GererAffichage()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The Produit mode is read-only here, with the grid disabled and the copy panel hidden;
        ' the regional mode allows both editing and copying.
        If Me.ProduitEleveur Then
            Me.grdCopier.Visibility = Windows.Visibility.Collapsed
            Me.dgComposition.IsEnabled = False
        Else
            Me.grdCopier.Visibility = Windows.Visibility.Visible
            Me.dgComposition.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Records the screen state and asks the button bar to refresh its action buttons.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        EcranEnCours = newEcran

        Me.ucBandeauButtons.MiseAJourAffichageBoutonAction()

    End Sub

#End Region

#Region "Evènements composition"

    Private Sub BtnCopierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCopier.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Chargement des composants associés au produit sélectionné
        If Not IsNothing(Me.cboProduits.SelectedItem) Then
            ' The grid receives copies of the selected product's rows, attached to ProduitEnCours.
            ' ComposantsSource keeps the rows loaded for ProduitEnCours.
            Dim produitSelectionne = Me.cboProduits.SelectedItem
            Me.ComposantsEnCours = New List(Of CompositionProduitRegional)
            ' Rows of the product chosen in cboProduits are copied and repointed at
            ' ProduitEnCours; because ComposantsSource is untouched, a different row count sends
            ' the save down the delete-and-insert path.
            For Each composant In (From prod In db.CompositionProduitRegional Where prod.Code_produit_regional_compose = CType(produitSelectionne, ProduitRegional).Code_produit_regional Select prod).ToList()
                Dim nouveauComposant = New CompositionProduitRegional
                nouveauComposant.CopyFrom(composant)
                nouveauComposant.Code_produit_regional_compose = CType(Me.ProduitEnCours, ProduitRegional).Code_produit_regional
                Me.ComposantsEnCours.Add(nouveauComposant)
            Next
            Me.dgComposition.ItemsSource = Me.ComposantsEnCours
            CalculerTauxGlobal()
            ' Save is shown only if the copied rows differ from the loaded ones by count or by
            ' content.
            If ModificationApportee() Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End If

    End Sub

    Private Sub DgCompositionCellEditEnding(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles dgComposition.CellEditEnding
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            ' on affiche bouton enregistrer
            ucBandeauButtons.AfficherBtnEnregistrer()
            ' The total is recomputed only when a change is detected.
            CalculerTauxGlobal()
        Else
            ' on masque bouton enregistrer
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

    Private Sub DgCompositionCurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgComposition.CurrentCellChanged
        ' Utilisé pour la suppression de ligne
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Runs the same check as at the end of a cell edit, so a removed row, which changes the
        ' count, shows the Save button.
        If ModificationApportee() Then
            ' on affiche bouton enregistrer
            ucBandeauButtons.AfficherBtnEnregistrer()
            CalculerTauxGlobal()
        Else
            ' on masque bouton enregistrer
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

#End Region

End Class
