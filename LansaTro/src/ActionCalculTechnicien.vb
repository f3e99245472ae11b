''' <summary>
''' Maps the ACTION_CALCUL_TECHNICIEN table.
''' </summary>
<Table(Name:="ACTION_CALCUL_TECHNICIEN")>
Public Class ActionCalculTechnicien
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised after a real change by every setter in this class except Statut's.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' This is one of the four key columns, with Code_production, Code_region and Code_technicien.
    ''' Only the four together identify a row. Storage makes LINQ to SQL write this field directly
    ''' when loading rows, which bypasses the setter and its notification.
    ''' </summary>
    Private _Code_action_calcul As Integer

    <Column(Storage:="_Code_action_calcul", IsPrimaryKey:=True)>
    Public Property Code_action_calcul() As Integer
        Get
            Return _Code_action_calcul
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_action_calcul, value) Then
                _Code_action_calcul = value
                OnPropertyChanged("Code_action_calcul")
            End If
        End Set
    End Property

    Private _Code_production As Integer

    <Column(Storage:="_Code_production", IsPrimaryKey:=True)>
    Public Property Code_production() As Integer
        Get
            Return _Code_production
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_production, value) Then
                _Code_production = value
                OnPropertyChanged("Code_production")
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
            If Not IsEquals(_Code_technicien, value) Then
                _Code_technicien = value
                OnPropertyChanged("Code_technicien")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Inactif is not part of the key, so changing it updates the row rather than pointing at
    ''' another one. It is the only non-key column here that raises PropertyChanged.
    ''' </summary>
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

    ''' <summary>
    ''' The type is nullable to match CanBeNull, so a NULL column loads as Nothing rather than
    ''' failing.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the other setters, this one stores every value, equal or not, and raises no
            ' PropertyChanged. Views bound to Statut therefore do not update when code changes it.
            _Statut = value
        End Set
    End Property

End Class
