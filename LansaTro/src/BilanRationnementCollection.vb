' An observable list of BilanRationnement that raises a collection-change notification on each
' add, remove or reset.
Imports System.Collections.ObjectModel

Public Class BilanRationnementCollection
    Inherits ObservableCollection(Of BilanRationnement)

End Class
