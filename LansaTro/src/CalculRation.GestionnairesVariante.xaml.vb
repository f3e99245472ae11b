' Handles events for the ration calculation page. A right-click on the criteria grid combo is
' swallowed unless it lands on a Border. Checking a fattening-period radio button selects the
' product of that name from ProduitsRationEngraissement into ProduitSelectionneBis.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives


Partial Public Class CalculRation
    Inherits Page

    Private Sub DgCboCriteresElevageMouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        If (TypeOf (e.OriginalSource) Is Border) Then
            Return
        Else
            ' Marking the event handled stops it routing further; a Border source is left to
            ' bubble normally.
            e.Handled = True
        End If

    End Sub

    Private Sub TypeRationChanged(sender As Object, e As SelectionChangedEventArgs)
    End Sub

    Private Sub PeriodeEngraissementChanged(sender As Object, e As RoutedEventArgs)

        If TypeOf sender Is RadioButton Then
            Dim rdBtn As Boolean = CType(CType(sender, RadioButton).IsChecked, Boolean)
            Dim nomRadio As String = CType(sender, RadioButton).Content

            If rdBtn Then

                ' The radio button's Content text is matched against each product's Nom.
                If Not Me.ProduitsRationEngraissement.Where(Function(x) x.Nom = nomRadio).First Is Nothing Then
                    Me.ProduitSelectionneBis = Me.ProduitsRationEngraissement.Where(Function(x) x.Nom = nomRadio).First
                End If

            End If

        End If

    End Sub


End Class
