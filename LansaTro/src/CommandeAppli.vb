' Maps one row of the COMMANDE_APPLI table through LINQ to SQL attributes, keyed jointly by
' command code, user code and user region code, with an integer Etat and an optional execution
' date. Each setter asks IsEquals whether the value differs and only then stores it and raises
' PropertyChanged. Column Storage points LINQ to SQL at the private fields, so loaded rows bypass
' the setters and raise no events. Unlike CalculComplementation, this class offers no Clone.
Imports System.Data.Linq.Mapping

<Table(Name:="COMMANDE_APPLI")>
Public Class CommandeAppli
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _Code_commande_appli As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    Private _Etat As Integer
    ''' <summary>
    ''' Nullable so that a row with no execution date can be held; its column declares CanBeNull
    ''' True to match.
    ''' </summary>
    Private _Date_execution As Nullable(Of DateTime)

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Private, unlike CalculComplementation's Friend version, so only this class's own setters can
    ''' raise notifications.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    <Column(Storage:="_Code_commande_appli", IsPrimaryKey:=True)> _
    Public Property Code_commande_appli() As Integer
        Get
            Return Me._Code_commande_appli
        End Get
        Set(ByVal value As Integer)
            If IsEquals(Me._Code_commande_appli, value) = False Then
                Me._Code_commande_appli = value
                Me.OnPropertyChanged("Code_commande_appli")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            If IsEquals(Me._Code_user, value) = False Then
                Me._Code_user = value
                Me.OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
   Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            If IsEquals(Me._Code_region_user, value) = False Then
                Me._Code_region_user = value
                Me.OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Etat is explicitly outside the key, so changing it updates the row in place without changing
    ''' its identity.
    ''' </summary>
    <Column(Storage:="_Etat", IsPrimaryKey:=False)> _
    Public Property Etat() As Integer
        Get
            Return Me._Etat
        End Get
        Set(ByVal value As Integer)
            If IsEquals(Me._Etat, value) = False Then
                Me._Etat = value
                Me.OnPropertyChanged("Etat")
            End If
        End Set
    End Property

    <Column(Storage:="_Date_execution", CanBeNull:=True)> _
    Public Property Date_execution() As Nullable(Of DateTime)
        Get
            Return Me._Date_execution
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            If IsEquals(Me._Date_execution, value) = False Then
                Me._Date_execution = value
                Me.OnPropertyChanged("Date_execution")
            End If
        End Set
    End Property
End Class
