' Provides a page for editing one linearisation equation per category in a data grid.
' ChargerListeValeurs builds EquationSource, holding the stored row or a new blank equation for
' each category. It then fills EquationEnCours with copies of those entries and binds the copies
' to the grid. ModificationApportee compares the two lists position by position to show or hide
' the save button. Saving replaces every stored row with the non-empty equations inside a
' transaction, then copies the edits back into EquationSource. A double-click opens an
' EquationValidation dialog that is given this page, and SetEquation writes an equation string
' into the selected row.
Imports System.Data.Linq.SqlClient

Public Class Param_linearisation_equation

#Region "Declarations"

    Private EcranEnCours As EtatEcran
    Private ProductionEnCours As Production

    ''' <summary>
    ''' Grid-bound working copies; entry i always corresponds to EquationSource entry i, which the
    ''' comparison and save loops rely on.
    ''' </summary>
    Private EquationEnCours As List(Of EquationLinearisationCI)
    ''' <summary>
    ''' Last loaded or saved state, one entry per category in the order the category list returns
    ''' them.
    ''' </summary>
    Private EquationSource As List(Of EquationLinearisationCI)

#End Region

#Region "Initialisations / Chargement des données"

    Public Sub New()

        InitializeComponent()
        TraduireForm(Me)

        ucBandeauButtons.InitFermer()

        EquationEnCours = New List(Of EquationLinearisationCI)
        EquationSource = New List(Of EquationLinearisationCI)

        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        ChargerListeValeurs()

    End Sub

    Sub ChargerListeValeurs()
        ' Clearing both lists together keeps them the same length and order when the data is
        ' reloaded.
        EquationEnCours.Clear()
        EquationSource.Clear()
        Dim eq As EquationLinearisationCI
        For Each CategorieX As Categorie In CType(CategorieViewModel.GetListeElements(True), List(Of Categorie))
            With CategorieX
                Dim hsm = .Code_categorie
                ' If several rows share a category, only the first one is used.
                Dim listEq = (From equat In db.EquationLinearisationCI Where equat.Code_categorie = hsm Select equat).ToList
                ' A category with no stored row gets an unsaved blank equation, so that every
                ' category still appears in the grid.
                If listEq.Count = 0 Then
                    eq = New EquationLinearisationCI
                    eq.Code_categorie = hsm
                    eq.CategorieX = CategorieViewModel.GetElementByCode(hsm)
                Else
                    eq = listEq.Item(0)
                End If
                EquationSource.Add(eq)
            End With
        Next

        ' Separate copies keep grid edits out of EquationSource; without them ModificationApportee
        ' would always find the lists equal.
        For i = 0 To EquationSource.Count - 1
            Dim equat As New EquationLinearisationCI
            equat.CopyFrom(EquationSource(i))
            EquationEnCours.Add(equat)
        Next

        ' Clearing the source first makes the grid rebind even when the same list instance is
        ' assigned again.
        dgValeurs.ItemsSource = Nothing
        dgValeurs.ItemsSource = EquationEnCours
        grdCriteres.Visibility = Windows.Visibility.Visible

    End Sub

#End Region

#Region "Enregistrement / Modifications"

    Private Function EnregistrerModifications() As Boolean

        If Not SauvegarderValeurs() Then Return False
        ucBandeauButtons.CacherBtnEnregistrer()

        Return True

    End Function

    Private Function SauvegarderValeurs() As Boolean
        Try
            Dim valeurASauvegarder = New List(Of EquationLinearisationCI)
            For Each eq As EquationLinearisationCI In dgValeurs.ItemsSource
                ' The VB string comparison treats Nothing as "", so null equations are skipped as
                ' well.
                If eq.Equation <> "" Then
                    valeurASauvegarder.Add(eq)
                End If
            Next
            ' Every stored row is deleted and only the non-empty equations are inserted again, so
            ' an equation emptied in the grid leaves no row for its category. Both run inside one
            ' transaction, so a failed insert rolls the deletes back.
            Dim connexionOuverteIci As Boolean = DebuterTransaction()
            Try
                Dim a = From eq In db.EquationLinearisationCI Select eq
                db.EquationLinearisationCI.DeleteAllOnSubmit(a)
                db.SubmitChanges()
                For Each eq In valeurASauvegarder
                    eq.Statut = 1
                    db.EquationLinearisationCI.InsertOnSubmit(eq)
                Next
                db.SubmitChanges()
                db.Transaction.Commit()
            Finally
                FinirTransaction(connexionOuverteIci)
            End Try

            'Fusion de EquationEnCours et EquationSource pour que EquationSource soit bien à jour
            For x = 0 To EquationEnCours.Count - 1
                ' This runs only after the commit, so a failed save leaves EquationSource
                ' unchanged and the page still reports unsaved changes.
                EquationSource(x).CopyFrom(EquationEnCours(x))
            Next
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            DiscardInsertsAndDeletes()
            ' Returning False makes the close handler keep the page open.
            Return False
        End Try

    End Function

    Private Function ModificationApportee() As Boolean

        ' Returns at the first differing pair; with equal lists, or empty ones, the result is
        ' False.
        For i = 0 To EquationEnCours.Count - 1
            If Not EquationEnCours(i).EstEgal(EquationSource(i)) Then Return True
        Next

        Return False

    End Function

#End Region

#Region "Boutons de saisie"

    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EnregistrerModifications()
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick

        ' Yes leaves only if the save succeeds, No leaves without saving, and Cancel stays on the
        ' page.
        If ModificationApportee() Then
            Dim retRep = MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées  ?", False), MsgBoxStyle.YesNoCancel)
            If retRep = vbYes Then
                If Not EnregistrerModifications() Then
                    Return
                End If
            ElseIf retRep = vbCancel Then
                Return
            End If
        End If


        Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)

    End Sub

#End Region

#Region "Affichage"

    Private Sub AfficherEcran(newEcran As EtatEcran)

        Me.EcranEnCours = newEcran
        ucBandeauButtons.MiseAJourAffichageBoutonAction()

    End Sub

    Private Sub DgValeursCurrentCellChanged(sender As Object, e As System.EventArgs) Handles dgValeurs.CurrentCellChanged

        ' The pending edit is committed first so that the comparison sees the value just typed.
        dgValeurs.CommitEdit()
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

    Private Sub DgValeursMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgValeurs.MouseDoubleClick

        Dim EquationLin As EquationLinearisationCI = dgValeurs.SelectedItem
        If IsNothing(dgValeurs.SelectedItem) Then Return

        Dim equation As String = EquationLin.Equation
        Dim categ As Categorie = EquationLin.CategorieX

        Dim EquationVal As New EquationValidation
        EquationVal.Init(Me, equation, 4, Nothing, Nothing, -1, -1, Traduire("Catégorie : ", False) + categ.Nom)
        Dim win As New WindowVide
        win.Owner = MyMainWindow
        win.Content = EquationVal
        win.ShowDialog()

    End Sub

#End Region

#Region "Edition d'une equation"

    Sub SetEquation(equation As String)
        If dgValeurs.SelectedItem.Equals(Nothing) Or IsNothing(dgValeurs.CurrentCell) Then Return

        ' The selected row is an element of EquationEnCours, so the late-bound assignment is
        ' picked up by the next call to ModificationApportee.
        dgValeurs.SelectedItem.Equation = equation
        dgValeurs.CommitEdit()
    End Sub


#End Region


End Class
