' Observable list of calculated products, so bound views are notified of changes.
Imports System.Collections.ObjectModel

Public Class ProduitCalculCollection
    Inherits ObservableCollection(Of ProduitCalcul)
End Class
