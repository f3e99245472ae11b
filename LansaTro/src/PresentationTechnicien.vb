''' <summary>
''' Maps the PRESENTATION_TECHNICIEN table.
''' </summary>
<Table(Name:="PRESENTATION_TECHNICIEN")>
Public Class PresentationTechnicien
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the three key setters and by Inactif; changes to Statut raise nothing.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' This class has no association property, unlike PresentationRegion, so the related
    ''' presentation can only be found through this code.
    ''' </summary>
    Private _Code_presentation As Integer

    ''' <summary>
    ''' Code_presentation, Code_region and Code_technicien together form the key, so one
    ''' Code_technicien value can appear in several rows, once for each presentation and region
    ''' pair.
    ''' </summary>
    <Column(Storage:="_Code_presentation", IsPrimaryKey:=True)>
    Public Property Code_presentation() As Integer
        Get
            Return _Code_presentation
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_presentation, value) Then
                _Code_presentation = value
                OnPropertyChanged("Code_presentation")
            End If
        End Set
    End Property

    Private _Code_region As Integer

    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    Private _Code_technicien As Integer

    <Column(Storage:="_Code_technicien", IsPrimaryKey:=True)>
    Public Property Code_technicien() As Integer
        Get
            Return _Code_technicien
        End Get
        Set(ByVal value As Integer)
            ' As in the other setters, the field is updated before the event, so handlers read the
            ' new value.
            If Not IsEquals(_Code_technicien, value) Then
                _Code_technicien = value
                OnPropertyChanged("Code_technicien")
            End If
        End Set
    End Property

    Private _Inactif As Boolean

    <Column(Storage:="_Inactif")>
    Public Property Inactif() As Boolean
        Get
            Return _Inactif
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Inactif, value) Then
                _Inactif = value
                OnPropertyChanged("Inactif")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Plain assignment with no IsEquals check and no PropertyChanged; a NULL column reads
            ' back as Nothing.
            _Statut = value
        End Set
    End Property

End Class
