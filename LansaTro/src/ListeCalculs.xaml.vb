''' <summary>
''' List of a breeder's calculations. The page fills lvCalculs for the option chosen, which it
''' reloads on CheckBoxChanged, and acts on the selection.
''' </summary>
Public Class ListeCalculs

    Public Event CalculSelectionChanged()
    Public Event MyMouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs, ByVal selectedItem As Calcul)
    Public Event CheckBoxChanged()

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The calculation selected in the list, or Nothing.
    ''' </summary>
    Public ReadOnly Property SelectedItem As Calcul
        Get
            Return TryCast(lvCalculs.SelectedItem, Calcul)
        End Get
    End Property

    ''' <summary>
    ''' Captions in the user's language; the list starts on the current calculations.
    ''' </summary>
    Public Sub Init()
        optCalculsEnCours.Content = TraitementChaines.Traduire("Calculs en cours", False, False, "")
        optCalculsArchives.Content = TraitementChaines.Traduire("Calculs archivés", False, False, "")
        chkConserverNutriments.Content = TraitementChaines.Traduire("Conserver les nutriments", False, False, "")
        colNom.Header = TraitementChaines.Traduire("Nom", False, False, "")
        colDescription.Header = TraitementChaines.Traduire("Description", False, False, "")
        colDate.Header = TraitementChaines.Traduire("Date", False, False, "")
        optCalculsEnCours.IsChecked = True
    End Sub

    Private Sub LvCalculsSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvCalculs.SelectionChanged
        RaiseEvent CalculSelectionChanged()
    End Sub

    Private Sub LvCalculsMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvCalculs.MouseDoubleClick
        RaiseEvent MyMouseDoubleClick(Me, e, SelectedItem)
    End Sub

    ' Only the option turned on raises the change, so one choice reloads the list once.
    Private Sub OptCalculsChecked(sender As Object, e As RoutedEventArgs) Handles optCalculsEnCours.Checked, optCalculsArchives.Checked
        If IsLoaded Then RaiseEvent CheckBoxChanged()
    End Sub

End Class
