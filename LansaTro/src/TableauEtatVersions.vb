''' <summary>
''' One technician in the versions grid: who they are, the application version and last access
''' read from the site, and whether a mail can be sent to them (IsEnabled) and is chosen (Ok).
''' </summary>
Public Class TableauEtatVersions
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property Numero As Integer
    Public Property NumeroOrdre As Integer
    Public Property Code_technicien As Integer
    Public Property Nom As String
    Public Property Prenom As String
    Public Property Region As String
    Public Property Email As String
    ''' <summary>"True" or "False": whether the technician's base connects to the internet.</summary>
    Public Property Connecte As String
    Public Property Version As String
    Public Property VersionDetaillee As VersionApplicationDetaille
    Public Property Access As Nullable(Of Date)
    Public Property IsEnabled As Boolean
    Public Property EstSelectionne As Boolean

    Private _ok As Boolean
    Public Property Ok As Boolean
        Get
            Return _ok
        End Get
        Set(ByVal value As Boolean)
            _ok = value
            OnPropertyChanged("Ok")
        End Set
    End Property
End Class
