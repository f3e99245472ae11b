''' <summary>
''' One row of the feed transition of an itinerary (TRANSITION_ITK): the product, its dry matter
''' (Ms) from the start ration, the transition type and its start week, start and lambing
''' percentages and end. Init builds a fresh row from a ration quantity, Load shows a saved one;
''' GetItem hands back the row with what was typed.
''' </summary>
Public Class ITKBrebisLaitiere
    Inherits System.Windows.Controls.UserControl

    Private _transition As TransitionITK
    Private ReadOnly txtProduit As New System.Windows.Controls.TextBlock With {.Width = 250, .VerticalAlignment = System.Windows.VerticalAlignment.Center}
    Private ReadOnly txtMs As New System.Windows.Controls.TextBlock With {.Width = 80, .VerticalAlignment = System.Windows.VerticalAlignment.Center}
    Private ReadOnly cboType As New System.Windows.Controls.ComboBox With {.Width = 60, .ItemsSource = New Integer() {1, 2, 3}}
    Private ReadOnly txtDemarrage As New System.Windows.Controls.TextBox With {.Width = 60}
    Private ReadOnly txtPourcentageDebut As New System.Windows.Controls.TextBox With {.Width = 60}
    Private ReadOnly txtPourcentageMB As New System.Windows.Controls.TextBox With {.Width = 60}
    Private ReadOnly txtFin As New System.Windows.Controls.TextBox With {.Width = 60}

    Public Sub New()
        Dim ligne As New System.Windows.Controls.StackPanel With {.Orientation = System.Windows.Controls.Orientation.Horizontal}
        For Each element As System.Windows.UIElement In New System.Windows.UIElement() {txtProduit, txtMs, cboType, txtDemarrage, txtPourcentageDebut, txtPourcentageMB, txtFin}
            ligne.Children.Add(element)
        Next
        Content = ligne
    End Sub

    ''' <summary>
    ''' A new row for a product of the start ration, under the base technician and region. The
    ''' second argument is not read.
    ''' </summary>
    Public Sub Init(quantite As QuantiteCalcul, autre As Boolean)
        Afficher(New TransitionITK With {.Code_produit = quantite.Code_produit, .Code_user = CODE_TECHNICIEN_BASE,
                                         .Code_region_user = CODE_REGION_BASE, .Ms = quantite.Quantite_MS, .ProduitX = quantite.ProduitX})
    End Sub

    ''' <summary>A saved row; its Ms is taken again from the start ration codeCalcul when the product is there.</summary>
    Public Sub Load(transition As TransitionITK, codeCalcul As Integer)
        Dim copie As New TransitionITK
        copie.CopyFrom(transition)
        Dim codeProduit As Integer = transition.Code_produit
        Dim quantite = (From source In db.QuantiteCalcul
                        Where source.Code_calcul = codeCalcul And source.Code_produit = codeProduit And
                              source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE
                        Select source).FirstOrDefault
        If Not IsNothing(quantite) Then copie.Ms = quantite.Quantite_MS
        Afficher(copie)
    End Sub

    Public Function GetItem() As TransitionITK
        _transition.Type_transition = Val(cboType.SelectedItem)
        _transition.Demarrage_transition = Val(txtDemarrage.Text)
        _transition.Pourcentage_debut = Val(txtPourcentageDebut.Text)
        _transition.Pourcentage_mb = Val(txtPourcentageMB.Text)
        _transition.Fin_transition = Val(txtFin.Text)
        Return _transition
    End Function

    Private Sub Afficher(transition As TransitionITK)
        _transition = transition
        txtProduit.Text = If(IsNothing(transition.ProduitX), "", transition.ProduitX.Nom)
        txtMs.Text = CStr(transition.Ms)
        cboType.SelectedItem = If(transition.Type_transition = 0, Nothing, CObj(transition.Type_transition))
        txtDemarrage.Text = CStr(transition.Demarrage_transition)
        txtPourcentageDebut.Text = CStr(transition.Pourcentage_debut)
        txtPourcentageMB.Text = CStr(transition.Pourcentage_mb)
        txtFin.Text = CStr(transition.Fin_transition)
    End Sub

End Class

''' <summary>The same transition row for the dairy goat itinerary (kidding instead of lambing).</summary>
Namespace Itineraires
    Public Class ITKChevreLaitiere
        Inherits ITKBrebisLaitiere
    End Class
End Namespace
