' Provides a WPF editor for the animal rows of an Epuisette, shown alongside a one-row grid of
' their averages. The caller must call Init after construction: it copies the given object, binds
' its row list to dgTableau and fills the averages. Each finished cell edit renumbers the rows,
' recomputes the averages and may lock one column in the weight group or the date group.
' Validating checks every row and requires unique Code_animal values before it hands the list to
' the parent page and closes the host window.
Imports System.Windows.Markup
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows
Imports System.Reflection

Partial Public Class TableauEpuisette

    ''' <summary>
    ''' Filled by CopyFrom in Init, so edits touch this copy until validation passes its row list
    ''' back to ParentPage.
    ''' </summary>
    Private EpuisetteEnCours As Epuisette
    Private ParentPage As AjoutEpuisette

    ''' <summary>
    ''' Once two different columns of a group have been edited, the group's third column turns
    ''' read-only and its flag stops further tracking.
    ''' </summary>
    Private EstPoidsBloque As Boolean = False
    Private EstDureeBloque As Boolean = False
    Private ListeColumnsPoids As New List(Of DataGridColumn)
    Private ListeColumnsDuree As New List(Of DataGridColumn)
    Private WithEvents win As Window
    ''' <summary>
    ''' Holds the single summary row bound to dgBilan; CalculerResultats overwrites its fields in
    ''' place.
    ''' </summary>
    Private Resultats As New List(Of DonneeAnimalEpuisette)

    Public Sub New()

        InitializeComponent()

        ' Insert code required on object creation below this point.
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitValiderFermer()

        EpuisetteEnCours = New Epuisette()

        Resultats.Add(New DonneeAnimalEpuisette())
        dgBilan.ItemsSource = Resultats

    End Sub

    Public Sub Init(ByVal parent As AjoutEpuisette, ByVal newEpuisette As Epuisette)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ParentPage = parent
        EpuisetteEnCours.CopyFrom(newEpuisette)
        ' A missing list is replaced with an empty one so the grid binding and the averages always
        ' have a list to read.
        If IsNothing(EpuisetteEnCours.ListeTableauEpuisette) Then
            EpuisetteEnCours.ListeTableauEpuisette = New List(Of DonneeAnimalEpuisette)
        End If
        dgTableau.ItemsSource = EpuisetteEnCours.ListeTableauEpuisette
        ' Recomputes GMQ on every loaded row before the first averages are taken.
        For Each d As DonneeAnimalEpuisette In EpuisetteEnCours.ListeTableauEpuisette
            d.CalculerGMQ()
        Next
        CalculerResultats()
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Answering No leaves the window open with the edits intact.
        If (FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous abandonner les changements effectués ?"), MsgBoxStyle.YesNo) = MsgBoxResult.No) Then Exit Sub
        Dim win As Window = Parent
        win.Close()
    End Sub

    Private Sub ResultatsEpuisettesLoaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        win = CType(Parent, Window)

    End Sub

    Private Sub DgTableauCellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgTableau.CellEditEnding
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Repeated edits of one column count once, so editing colPoids_vente and then colRendement
        ' makes colPoids_carcasse read-only.
        If ({colPoids_carcasse, colPoids_vente, colRendement}).Contains(CType(e.Column, DataGridTextColumn)) Then
            If Not EstPoidsBloque Then
                If Not ListeColumnsPoids.Contains(e.Column) Then ListeColumnsPoids.Add(e.Column)
                If ListeColumnsPoids.Count = 2 Then
                    For Each col As DataGridTextColumn In {colPoids_carcasse, colPoids_vente, colRendement}
                        If Not ListeColumnsPoids.Contains(col) Then col.IsReadOnly = True
                    Next
                    EstPoidsBloque = True
                End If
            End If
        End If
        If ({colDate_debut, colDate_vente, colDuree_presence}).Contains(CType(e.Column, DataGridTextColumn)) Then
            If Not EstDureeBloque Then
                If Not ListeColumnsDuree.Contains(e.Column) Then ListeColumnsDuree.Add(e.Column)
                If ListeColumnsDuree.Count = 2 Then
                    For Each col As DataGridTextColumn In {colDate_debut, colDate_vente, colDuree_presence}
                        If Not ListeColumnsDuree.Contains(col) Then col.IsReadOnly = True
                    Next
                    EstDureeBloque = True
                End If
            End If
        End If
        ' Renumbers the rows 1 to n in list order, which keeps Numero right after rows are added.
        Dim i As Integer = 1
        For Each d As DonneeAnimalEpuisette In dgTableau.ItemsSource
            d.Numero = i
            i += 1
        Next
        CalculerResultats()
    End Sub

    Private Sub DgTableauSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgTableau.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim i As Integer = 1
        For Each d As DonneeAnimalEpuisette In dgTableau.ItemsSource
            d.Numero = i
            i += 1
        Next
    End Sub

    Private Sub CalculerResultats()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim dl As List(Of DonneeAnimalEpuisette) = dgTableau.ItemsSource
        ' With no rows the previous averages stay, and Average is never called on an empty list.
        If dl.Count = 0 Then Exit Sub
        ' Weights are rounded to whole units and yield to one decimal; Math.Round rounds halves to
        ' even, so 110 and 115 average 112.5 and give 112.
        Resultats(0).Poids_debut = Math.Round(Val(dl.Average(Function(ByVal poids As DonneeAnimalEpuisette) poids.Poids_debut)), 0)
        Resultats(0).Poids_vente = Math.Round(Val(dl.Average(Function(ByVal poids As DonneeAnimalEpuisette) poids.Poids_vente)), 0)
        Resultats(0).Poids_carcasse = Math.Round(Val(dl.Average(Function(ByVal poids As DonneeAnimalEpuisette) poids.Poids_carcasse)), 0)
        Resultats(0).Rendement = Math.Round(Val(dl.Average(Function(ByVal poids As DonneeAnimalEpuisette) poids.Rendement)), 1)
        Resultats(0).Duree_presence = CInt(Math.Round(Val(dl.Average(Function(ByVal poids As DonneeAnimalEpuisette) poids.Duree_presence)), 0))
        Resultats(0).GMQ = Math.Round(Val(dl.Average(Function(ByVal poids As DonneeAnimalEpuisette) poids.GMQ)), 0)

    End Sub

    Private Sub BtnOKClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim i, k As Integer
        Dim dl As List(Of DonneeAnimalEpuisette) = dgTableau.ItemsSource
        ' Stops at the first incomplete row and reports it with a 1-based number.
        For i = 0 To dl.Count - 1
            If Not dl(i).Valider() Then
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Ligne ") & i + 1 & " : " & TraitementChaines.Traduire(" Toutes les données doivent être saisies !"))
                Exit Sub
            End If
        Next
        ' Compares each pair of distinct rows and reports the row at k; if rows 1 and 3 share a
        ' code, i=0 and k=2 give "Ligne 3".
        For i = 0 To dl.Count - 1
            For k = 1 To dl.Count - 1
                If dl(i).Code_animal = dl(k).Code_animal And k <> i Then
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Ligne ") & k + 1 & " : " & TraitementChaines.Traduire(" Le nom n'est pas unique ! "))
                    Exit Sub
                End If
            Next
        Next

        ' Reached only after both checks pass.
        ParentPage.SetListeDonneesAnimal(EpuisetteEnCours.ListeTableauEpuisette)

        ' Assumes the control sits directly inside a Window, as in BtnFermerClick.
        Dim win As Window = Parent
        win.Close()
    End Sub

End Class
