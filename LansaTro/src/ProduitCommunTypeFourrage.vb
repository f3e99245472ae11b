''' <summary>
''' What the forage type rows of every product level share, for copying between levels.
''' </summary>
Public MustInherit Class ProduitCommunTypeFourrage
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public MustOverride Sub SetCodeProduit(ByVal codeProduit As Integer)
    Public MustOverride Sub SetCodeEntite()
    Public MustOverride Property Code_type_fourrage() As Integer
    Public MustOverride Property Statut() As Nullable(Of Byte)

End Class
