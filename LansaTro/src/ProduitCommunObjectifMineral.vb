''' <summary>
''' What the mineral goal rows of every product level share, for copying between levels.
''' </summary>
Public MustInherit Class ProduitCommunObjectifMineral
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public MustOverride Sub SetCodeProduit(ByVal codeProduit As Integer)
    Public MustOverride Sub SetCodeEntite()
    Public MustOverride Property Code_objectif_mineral() As Integer
    Public MustOverride Property Statut() As Nullable(Of Byte)

End Class
