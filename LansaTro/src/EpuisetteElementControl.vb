''' <summary>A depletion parameter on its canvas: name and an editor for its type; a user edit raises ValeurChanged then ParametreEndEdit.</summary>
Public Class EpuisetteElementControl
    Inherits UserControl

    Public Event ValeurChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event ParametreEndEdit(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Private _parametre As ParametreEpuisette

    ''' <summary>
    ''' Builds a horizontal row with the parameter's name in a 120-wide block and one editor chosen
    ''' by Type_parametre: a combo for "L", a check box for "B", and a bound text box for any other
    ''' type.
    ''' </summary>
    Public Sub Init(parametre As ParametreEpuisette)
        _parametre = parametre
        DataContext = parametre
        Dim panneau As New StackPanel With {.Orientation = Orientation.Horizontal}
        panneau.Children.Add(New TextBlock With {.Text = parametre.ParametreX.Nom, .Width = 120, .TextWrapping = TextWrapping.Wrap, .VerticalAlignment = VerticalAlignment.Center})
        Select Case parametre.ParametreX.Type_parametre
            Case "L"
                ' The choices are this parameter's ParametreListe rows in No_element order. The
                ' row whose No_element equals Valeur is preselected, or none if no row matches.
                Dim liste As List(Of ParametreListe) = (From lv In db.ParametreListe Where lv.Code_parametre = parametre.Code_parametre Select lv Order By lv.No_element).ToList
                Dim cbo As New ComboBox With {.Width = 120, .ItemsSource = liste, .DisplayMemberPath = "Libelle_element",
                    .SelectedItem = liste.FirstOrDefault(Function(lv) lv.No_element = parametre.Valeur)}
                ' The handler is attached after SelectedItem is set, so the preselection raises no
                ' event. Clearing the selection passes Nothing through the null-conditional, so
                ' Valeur becomes empty.
                AddHandler cbo.SelectionChanged, Sub() Modifier(CType(cbo.SelectedItem, ParametreListe)?.No_element)
                panneau.Children.Add(cbo)
            Case "B"
                ' Any non-zero value shows as checked, and a click stores exactly 1 or 0.
                Dim chk As New CheckBox With {.IsChecked = Val(parametre.Valeur) <> 0, .VerticalAlignment = VerticalAlignment.Center}
                AddHandler chk.Click, Sub() Modifier(If(chk.IsChecked, 1, 0))
                panneau.Children.Add(chk)
            Case Else
                Dim txt As New TextBox With {.Width = 60}
                txt.SetBinding(TextBox.TextProperty, New Binding("Valeur") With {.NotifyOnSourceUpdated = True})
                ' The binding writes Valeur first. SourceUpdated, enabled by
                ' NotifyOnSourceUpdated, then lets Modifier raise the events with that value.
                AddHandler txt.SourceUpdated, Sub() Modifier(parametre.Valeur)
                panneau.Children.Add(txt)
        End Select
        Content = panneau
    End Sub

    Private Sub Modifier(valeur As Single?)
        _parametre.Valeur = valeur
        RaiseEvent ValeurChanged(_parametre, New RoutedEventArgs)
        RaiseEvent ParametreEndEdit(_parametre, New RoutedEventArgs)
    End Sub
End Class
