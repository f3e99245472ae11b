''' <summary>
''' Dialog code-behind that edits a mineral product's range, objectives and forage types. Init ticks
''' the list entries whose codes appear in the product's lists. Validating writes the ticked entries
''' and the chosen range back into that product, then raises Valider. Closing raises Fermer and
''' changes nothing. Init must run before validating, because validation writes into the product
''' that Init stored.
''' </summary>
Public Class ParametresMineraux
    Public Event Fermer As EventHandler
    Public Event Valider As EventHandler
    ''' <summary>
    ''' Product handed to Init; btnValider_Click overwrites its lists and range in place.
    ''' </summary>
    Public mineral As ProduitCommun
    Public Sub New()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Me.InitializeComponent()
        GestionApplication.TraduireForm(Me)
        Me.ucBandeauButtons.InitValiderFermer()
    End Sub

    ''' <summary>
    ''' Entries are matched by code, not by reference. For example, if the product lists objective
    ''' code 3, only the entry with code 3 ends up ticked.
    ''' </summary>
    Public Sub Init(ByVal produit As ProduitCommun)
        mineral = produit
        cboGammeMineral.SelectedItem = produit.GammeMineralX

        ' Objectifs
        For Each objmineral As ObjectifMineral In Me.lvObjectifs.ItemsSource
            ' Clears earlier ticks first, so a reused dialog shows only this product's choices. A
            ' product with no list leaves every entry unticked.
            objmineral.Etat.EstSelectionne = False
            If Not IsNothing(produit.ListeObjectifs) Then
                For Each prodobjectifs As ObjectifMineral In produit.ListeObjectifs
                    If objmineral.Code_objectif_mineral = prodobjectifs.Code_objectif_mineral Then
                        objmineral.Etat.EstSelectionne = True
                    End If
                Next
            End If
        Next

        ' Types
        For Each typemineral As TypeFourrage In Me.lvTypes.ItemsSource
            typemineral.Etat.EstSelectionne = False
            If Not IsNothing(produit.ListeTypesFourrages) Then
                For Each prodtype As TypeFourrage In produit.ListeTypesFourrages
                    If typemineral.Code_type_fourrage = prodtype.Code_type_fourrage Then
                        typemineral.Etat.EstSelectionne = True
                    End If
                Next
            End If
        Next
    End Sub

    Private Sub btnFermer_Click(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RaiseEvent Fermer(ucBandeauButtons.btnFermer, New System.EventArgs)
    End Sub

    ''' <summary>
    ''' Replaces the product's lists with fresh ones holding only the ticked entries, so unticked
    ''' entries are removed from the product.
    ''' </summary>
    Private Sub btnValider_Click(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' traitement
        ' Types
        mineral.ListeTypesFourrages = New List(Of TypeFourrage)
        For Each typefourrage As TypeFourrage In Me.lvTypes.ItemsSource
            If typefourrage.Etat.EstSelectionne Then
                mineral.ListeTypesFourrages.Add(typefourrage)
            End If
        Next
        ' Objectifs
        mineral.ListeObjectifs = New List(Of ObjectifMineral)
        For Each objectifmineral As ObjectifMineral In Me.lvObjectifs.ItemsSource
            If objectifmineral.Etat.EstSelectionne Then
                mineral.ListeObjectifs.Add(objectifmineral)
            End If
        Next

        ' Gamme 
        mineral.GammeMineralX = Me.cboGammeMineral.SelectedItem

        ' The sender is the validate button, and it is raised only after the product has been
        ' updated.
        RaiseEvent Valider(ucBandeauButtons.btnValider, New System.EventArgs)
    End Sub

    Public Sub ChkObjectifsClick(sender As Object, e As RoutedEventArgs)
    End Sub

    Public Sub ChkTypesClick(sender As Object, e As RoutedEventArgs)
    End Sub

End Class
