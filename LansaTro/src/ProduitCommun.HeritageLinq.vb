Partial Public Class ProduitCommun
    Inherits LinqCommun


End Class
