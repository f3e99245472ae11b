Partial Public Class EvremexRepartition
    Inherits EvremexRepartitionEtapeDB

End Class
