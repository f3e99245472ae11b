Namespace Produits
''' <summary>
''' Texts of the product sheet, in French; the screen passes them through the translation.
''' </summary>
Public NotInheritable Class Constantes
    ' The label the other product screen gives its copy list (Param_Produit.xaml).
    Public Const strCopierFormule As String = "Copier depuis"
End Class
End Namespace
