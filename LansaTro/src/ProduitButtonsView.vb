''' ---------------------------------------------------------------------------------------------
''' Summary: Classe de gestion des boutons pour l'interface de saisie des produits
''' ---------------------------------------------------------------------------------------------
Public Class ProduitButtonsView
    Inherits ButtonsView

    ' Tooltip
    Public Property TooltipCopier As String = TraitementChaines.Traduire("Copie depuis un produit existant", False, False, "")

    ''' <summary>
    ''' This view shows no action button through this method. TooltipCopier is still exposed as
    ''' a property.
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        Me.CacherTousLesBoutonsAction()
    End Sub


End Class
