' Page that builds and shows a feeding table for one ration: a grid bound to the table's
' ListeBilan with one column per weight level, plus two graphs drawn from ListeLignes. Init takes
' the parent page and the ration and hides the results area. A stored table that passes
' VerifierCoherence is rebuilt and shown at once; otherwise the user enters the step and mix
' quantity and presses OK to create a new TableauRationnement. Editing a cell, clearing or
' computing first changes the table, then rebinds the grid and redraws both graphs. Closing works
' in two steps: the first close returns to the choice area, the second closes the window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Partial Public Class Rationnement2019
    Inherits Page

#Region "ATTRIBUTS"

    Private rationEnCours As Ration
    Private ParentPage As CalculRation
    ''' <summary>
    ''' Set to the number of weight lines plus two, for the two fixed grid columns.
    ''' </summary>
    Private QteColonnes As Integer

    Private listeTitres As List(Of String)
    Private ViewModel As RationnementViewModel


#End Region

#Region "CONSTRUCTEUR"

    Public Sub New()
        InitializeComponent()
        ' Translation runs after InitializeComponent, because the controls it translates only
        ' exist once that call has created them.
        TraduireForm(Me)
    End Sub


#End Region

#Region "ROUTINES PUBLIQUES"

    Public Sub Init(ByVal page As CalculRation, ByVal ration As Ration)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ParentPage = page
        rationEnCours = ration
        ucBandeauButtons.CacherBtnImprimer()
        dgComposition2019.Visibility = Visibility.Hidden
        grdBoutons.Visibility = Visibility.Hidden
        stkGraphes.Visibility = Visibility.Hidden
        ' Bindings on the page read from the ration.
        Me.DataContext = rationEnCours
        ' The reference weight is taken from the PV of the production criteria.
        rationEnCours.Poids_reference = rationEnCours.CriteresViewModel.criteresProduction.PV
        ' A missing or zero mix quantity becomes 1000, which lies inside the 1 to 5000 range that
        ' BtnOKClick enforces.
        If IsNothing(rationEnCours.Quantite_melange) OrElse rationEnCours.Quantite_melange = 0 Then rationEnCours.Quantite_melange = 1000

        If Not IsNothing(rationEnCours.TableauRationnement) Then
            ' Only a stored table that passes this check is shown again; otherwise the results
            ' stay hidden until OK is pressed.
            If rationEnCours.TableauRationnement.VerifierCoherence(rationEnCours) Then
                'Initialisation du 1er mélange basée sur le 1er niveau de CI tabulé
                grapheCIUFL.RafraichitUFLRationnement(New List(Of LigneRationnement))
                grapheCIMAT.RafraichitPMSRationnement(New List(Of LigneRationnement))
                'Récupération des niveaux de CI avec plusieurs niveaux
                ViewModel = New RationnementViewModel(rationEnCours)
                ' The calculation data is copied into the table and converted before display,
                ' because AfficherBilanRationnement2019 reads ListeLignes and ListeBilan.
                rationEnCours.TableauRationnement.RecopierDonneesCalcul(rationEnCours)
                rationEnCours.TableauRationnement.ConvertirRationToTable()
                AfficherBilanRationnement2019()
            End If
        End If
    End Sub

    Private Sub BtnOKClick(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Val returns 0 for empty or non-numeric text, so such input fails the step check: "3" or
        ' "abc" shows the message, while 5 and 100 are accepted.
        If Val(txtPas.Text) < 5 Or Val(txtPas.Text) > 100 Then
            MsgBox(Traduire("Le pas doit être compris entre 5 et 100 !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        ElseIf Val(txtQuantiteMelange.Text) < 1 Or Val(txtQuantiteMelange.Text) > 5000 Then
            MsgBox(Traduire("La quantité par mélange doit être comprise entre 1 et 5000 !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            'Initialisation du 1er mélange basée sur le 1er niveau de CI tabulé
            grapheCIUFL.RafraichitUFLRationnement(New List(Of LigneRationnement))
            grapheCIMAT.RafraichitPMSRationnement(New List(Of LigneRationnement))
            Try
                'Récupération des niveaux de CI avec plusieurs niveaux
                ViewModel = New RationnementViewModel(rationEnCours)
                ' The CI levels are loaded from the ration's calculation data, and any existing
                ' table is replaced by a new one before it is initialised.
                ViewModel.ChargerListeNiveauxCI(rationEnCours.ChargementCalcul)
                rationEnCours.TableauRationnement = New TableauRationnement(rationEnCours)
                rationEnCours.TableauRationnement.InitialiserRationnement(False)
                AfficherBilanRationnement2019()
            Catch ex As Exception
                ' On any exception the error is reported and the table is not displayed.
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
        End If
    End Sub

    Private Sub AfficherBilanRationnement2019()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim j As Integer
        Dim cumulPoidsBrut, cumulPoidsNet As Single
        Dim cumulEnergie(5) As Single
        Dim cumulMinerau(5) As Single
        Dim cumulDegAzote(2, 5) As Single
        Dim cumulAzote(5) As Single
        Dim iNbLignes As Integer = 0
        Dim rgEnergie(10) As Nullable(Of Single)
        Dim rgAzote(10) As Nullable(Of Single)
        Dim lignesBilan As New List(Of BilanRationnement)

        ' The results area is shown and the choice area is locked until BtnFermerClick unlocks it.
        QteColonnes = 7

        listeTitres = New List(Of String)
        Try
            'Affichage du tableau global et du graphique
            dgComposition2019.Visibility = Visibility.Visible
            ucBandeauButtons.AfficherBtnImprimer()
            stkGraphes.Visibility = Visibility.Visible
            grdBoutons.Visibility = Visibility.Visible
            grdChoix.IsEnabled = False

            ' With four weight lines, this gives 6.
            QteColonnes = rationEnCours.TableauRationnement.ListeLignes.Count + 2
            'Suppression des contrôles DataGrid auxquels les données d'un Rationnement précédent sont liés pour pouvoir en saisir un nouveau
            For j = 2 To dgComposition2019.Columns.Count - 1
                dgComposition2019.Columns.RemoveAt(2)
            Next j
            ' The bound properties are named Valeur1, Valeur2 and so on, so the n-th weight line's
            ' column binds to Valeur n.
            j = 1
            'Création des colonnes
            For Each LigneRationnement As LigneRationnement In rationEnCours.TableauRationnement.ListeLignes
                Dim column As New DataGridTextColumn()
                column.Header = LigneRationnement.Poids & " " & Traduire("kgPV", False, False, "")

                Dim myBinding As New System.Windows.Data.Binding("Valeur" & j)
                myBinding.Converter = New NumberConverter()
                myBinding.UpdateSourceTrigger = Data.UpdateSourceTrigger.PropertyChanged
                column.Binding = myBinding

                column.Width = "80"
                ' The column for the reference weight cannot be edited.
                If LigneRationnement.Poids = rationEnCours.TableauRationnement.PoidsReference Then
                    column.IsReadOnly = True
                End If
                dgComposition2019.Columns.Add(column)
                j += 1
            Next

            ' ItemsSource is reassigned so the grid shows the current bilan list.
            dgComposition2019.ItemsSource = rationEnCours.TableauRationnement.ListeBilan
            grapheCIUFL.RafraichitUFLRationnement(rationEnCours.TableauRationnement.ListeLignes)
            grapheCIMAT.RafraichitPMSRationnement(rationEnCours.TableauRationnement.ListeLignes)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try


    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim fen As Window

        ' When results are visible, this returns to the choice area instead of closing.
        If dgComposition2019.Visibility = Visibility.Visible Then
            grdChoix.IsEnabled = True
            ucBandeauButtons.CacherBtnImprimer()
            dgComposition2019.Visibility = Visibility.Hidden
            stkGraphes.Visibility = Visibility.Hidden
            grdBoutons.Visibility = Visibility.Hidden
        Else
            ' The page's parent is used as a Window.
            fen = Me.Parent
            fen.Close()
        End If

    End Sub

    Private Sub BtnImprimerListeClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim impression As New ImpressionRationnement
        impression.SetRation(rationEnCours)
        impression.SetTableauRationnement(rationEnCours.TableauRationnement)
        ' The bilan currently bound to the grid is the one printed.
        impression.SetBilanRationnement(dgComposition2019.ItemsSource)
        impression.Imprimer("", True)

    End Sub

    Private Sub DgComposition2019CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgComposition2019.CellEditEnding
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim column As DataGridColumn = e.Column
        Dim NumLigne As Integer = 0
        For i As Integer = 0 To dgComposition2019.Columns.Count - 1
            If dgComposition2019.Columns(i).Header = e.Column.Header Then
                NumLigne = i - 2
            End If
        Next

        'Mise à jour du bilan
        rationEnCours.TableauRationnement.RafraichitLigne(NumLigne)
        ' After the line is recomputed, the grid is rebound and both graphs are redrawn from the
        ' updated lines.
        dgComposition2019.ItemsSource = rationEnCours.TableauRationnement.ListeBilan
        grapheCIUFL.RafraichitUFLRationnement(rationEnCours.TableauRationnement.ListeLignes)
        grapheCIMAT.RafraichitPMSRationnement(rationEnCours.TableauRationnement.ListeLignes)
    End Sub

    Private Sub BtnEffacerClick(sender As Object, e As RoutedEventArgs) Handles btnEffacer.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The entered values are cleared, then the grid and graphs are refreshed in the same way
        ' as after an edit.
        rationEnCours.TableauRationnement.EffacerValeurs()
        dgComposition2019.ItemsSource = rationEnCours.TableauRationnement.ListeBilan
        grapheCIUFL.RafraichitUFLRationnement(rationEnCours.TableauRationnement.ListeLignes)
        grapheCIMAT.RafraichitPMSRationnement(rationEnCours.TableauRationnement.ListeLignes)
    End Sub

    Private Sub BtnCalculerClick(sender As Object, e As RoutedEventArgs) Handles btnCalculer.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The full computation runs first, so the rebinding and graph refresh show its results.
        rationEnCours.TableauRationnement.CalculerRationnement()
        dgComposition2019.ItemsSource = rationEnCours.TableauRationnement.ListeBilan
        grapheCIUFL.RafraichitUFLRationnement(rationEnCours.TableauRationnement.ListeLignes)
        grapheCIMAT.RafraichitPMSRationnement(rationEnCours.TableauRationnement.ListeLignes)

    End Sub

#End Region

End Class
