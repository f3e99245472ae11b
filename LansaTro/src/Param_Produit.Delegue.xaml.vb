' Adds a parameterless delegate type to the partial Param_Produit page class.
Imports LansaTro.DonneesMgr
Imports LansaTro.Produit
Imports LansaTro.Declarations
Imports System.Windows.Media.Animation


Partial Public Class Param_Produit
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Matching handlers take no arguments and return nothing.
    ''' </summary>
    Public Delegate Sub ProduitChangedEventHandler()

End Class
