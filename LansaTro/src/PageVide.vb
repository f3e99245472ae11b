' Fallback start page for the Cynobex base. Each read of ListeViewModels builds a new empty
' collection, so items added to it are not kept.
Imports System.Collections.ObjectModel
Public Class PageVide
    Implements IPageVide

    Public ReadOnly Property ListeViewModels As System.Collections.ObjectModel.ObservableCollection(Of INOMessage) Implements IPageVide.ListeViewModels
        Get
            Return New ObservableCollection(Of INOMessage)
        End Get
    End Property

End Class
