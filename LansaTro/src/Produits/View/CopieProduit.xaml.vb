' WPF code-behind for a product-copy view that lets the user type a prefix to jump to a product in
' the list shown by the active tab. Controls are translated on construction, and the search box
' gets focus on load. Each data context change stores the context as the view model. Each
' keystroke in the search box selects and scrolls to the first matching item.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports LansaTro.Produits.ViewModel
Imports System.Windows.Controls.Primitives
Imports System.Reflection

Namespace Produits.View
Partial Public Class CopieProduit
    Inherits UserControl

    ''' <summary>
    ''' Set only in FormDataContextChanged; a data context of any other type makes CType throw.
    ''' </summary>
    Private WithEvents _viewModel As CopieProduitExistantViewModel

    Public Sub New()
        Call Me.InitializeComponent()
        ' Runs after InitializeComponent so the named controls already exist to translate.
        GestionTraduction.TraduireForm(Me)
    End Sub

    Private Sub PageLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Me.txtRecherche.Focus()
    End Sub

    Private Sub FormDataContextChanged(sender As System.Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _viewModel = CType(Me.DataContext, CopieProduitExistantViewModel)
    End Sub

    Private Sub txtRecherche_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtRecherche.TextChanged
        If IsNothing(Me.txtRecherche.Text) = False Then
            Dim valeurRecherchee As String = Me.txtRecherche.Text.ToUpper
            If valeurRecherchee <> "" Then
                Dim lvSelected As ListView
                ' Indexes 0 to 2 pick the matching tab's list; any other index, including -1 with
                ' no tab selected, falls back to lvProduit.
                Select Case Me.tbProduitEleveur.SelectedIndex
                    Case 0
                        lvSelected = Me.lvProduitEleveur
                    Case 1
                        lvSelected = Me.lvProduitRegional
                    Case 2
                        lvSelected = Me.lvProduitNational
                    Case Else
                        lvSelected = Me.lvProduit
                End Select
                If IsNothing(lvSelected) = False Then
                    If IsNothing(lvSelected.ItemsSource) = False Then
                        ' Items are late-bound and need a Nom member. Typing "ca" selects the
                        ' first item in list order whose Nom starts with "CA".
                        For Each mod_En In lvSelected.ItemsSource
                            If mod_En.Nom.ToString.ToUpper.StartsWith(valeurRecherchee) Then
                                lvSelected.SelectedItem = mod_En
                                lvSelected.ScrollIntoView(mod_En)
                                Exit For
                            End If
                        Next
                    End If

                End If
            End If
        End If
    End Sub
End Class
End Namespace
