Partial Public Class Param_Produit
    Inherits System.Windows.Controls.Page

End Class
