Partial Public Class ProduitCommun
    Inherits SelectableItem


End Class
