''' <summary>
''' The strip under a list: BoutonAjouter, BoutonModifier and BoutonSupprimer each name the command
''' of the DataContext that the Ajouter, Modifier or Supprimer button runs on ValeurSelectionnee.
''' Modifier and Supprimer are enabled only while ValeurSelectionnee is set and present in
''' ListeReferencePresence (when that list is given).
''' </summary>
Partial Public Class BandeauButtons

    Public Property BoutonAjouter As String
    Public Property BoutonModifier As String
    Public Property BoutonSupprimer As String

    ''' <summary>
    ''' Assigning a new value to ListeReferencePresence or ValeurSelectionnee reruns
    ''' MettreAJourBoutonsListe through the change callback. Adding or removing items in the same
    ''' list instance does not rerun it, because the property value itself stays the same.
    ''' </summary>
    Public Shared ReadOnly ListeReferencePresenceProperty As DependencyProperty =
        DependencyProperty.Register("ListeReferencePresence", GetType(IEnumerable), GetType(BandeauButtons),
                                    New PropertyMetadata(Nothing, Sub(d, e) DirectCast(d, BandeauButtons).MettreAJourBoutonsListe()))

    Public Property ListeReferencePresence As IEnumerable
        Get
            Return GetValue(ListeReferencePresenceProperty)
        End Get
        Set(value As IEnumerable)
            SetValue(ListeReferencePresenceProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ValeurSelectionneeProperty As DependencyProperty =
        DependencyProperty.Register("ValeurSelectionnee", GetType(Object), GetType(BandeauButtons),
                                    New PropertyMetadata(Nothing, Sub(d, e) DirectCast(d, BandeauButtons).MettreAJourBoutonsListe()))

    Public Property ValeurSelectionnee As Object
        Get
            Return GetValue(ValeurSelectionneeProperty)
        End Get
        Set(value As Object)
            SetValue(ValeurSelectionneeProperty, value)
        End Set
    End Property

    Private Sub MettreAJourBoutonsListe()
        ' Presence is tested by Contains over the items cast to Object, which compares with
        ' Equals. For example, a selection that is not among the list's items disables Modifier
        ' and Supprimer, while with no list given any non-Nothing selection enables both.
        Dim presente = Not IsNothing(ValeurSelectionnee) AndAlso
            (IsNothing(ListeReferencePresence) OrElse ListeReferencePresence.Cast(Of Object).Contains(ValeurSelectionnee))
        btnModifier.IsEnabled = presente
        btnSupprimer.IsEnabled = presente
    End Sub

    Private Sub ExecuterCommandeListe(nomCommande As String)
        ' A click does nothing while the button's command name is unset or no DataContext is bound
        ' yet.
        If String.IsNullOrEmpty(nomCommande) OrElse IsNothing(DataContext) Then Exit Sub
        ' The command is found by reflection as a public property of the DataContext with that
        ' name. A missing property or a value that is not an ICommand leaves commande as Nothing
        ' and the click does nothing.
        Dim propriete = DataContext.GetType.GetProperty(nomCommande)
        Dim commande = If(IsNothing(propriete), Nothing, TryCast(propriete.GetValue(DataContext, Nothing), ICommand))
        ' The selection goes to both CanExecute and Execute, Ajouter included, so a command may
        ' receive Nothing; a CanExecute of False skips the run.
        If Not IsNothing(commande) AndAlso commande.CanExecute(ValeurSelectionnee) Then commande.Execute(ValeurSelectionnee)
    End Sub

    Private Sub BtnAjouterListeClick(sender As Object, e As RoutedEventArgs) Handles btnAjouterProduit.Click
        ExecuterCommandeListe(BoutonAjouter)
    End Sub

    Private Sub BtnModifierListeClick(sender As Object, e As RoutedEventArgs) Handles btnModifier.Click
        ExecuterCommandeListe(BoutonModifier)
    End Sub

    Private Sub BtnSupprimerListeClick(sender As Object, e As RoutedEventArgs) Handles btnSupprimer.Click
        ExecuterCommandeListe(BoutonSupprimer)
    End Sub
End Class
