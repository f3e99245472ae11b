Partial Public Class EvremexParamProduitQuantity

End Class
