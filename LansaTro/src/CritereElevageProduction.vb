''' <summary>
''' Maps the CRITERE_ELEVAGE_PRODUCTION table.
''' </summary>
<Table(Name:="CRITERE_ELEVAGE_PRODUCTION")>
Public Class CritereElevageProduction
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_application_jalvelio As Integer

    ''' <summary>
    ''' Three key columns: Code_application_jalvelio, criterion and production; a row exists once
    ''' per combination.
    ''' </summary>
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)>
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            ' Stores and notifies only when IsEquals reports the new value differs from the
            ' current one.
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

    Private _Code_critere_elevage As Integer

    ''' <summary>
    ''' Unlike the economic tables, this one keys on Code_critere_elevage and links CritereElevage
    ''' instead of CritereEconomique.
    ''' </summary>
    <Column(Storage:="_Code_critere_elevage", IsPrimaryKey:=True)>
    Public Property Code_critere_elevage() As Integer
        Get
            Return _Code_critere_elevage
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_critere_elevage, value) Then
                _Code_critere_elevage = value
                OnPropertyChanged("Code_critere_elevage")
            End If
        End Set
    End Property

    Private _Code_production As Integer

    ''' <summary>
    ''' Code_production completes the key; this class holds no value column, only Statut.
    ''' </summary>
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

    Private _Statut As Nullable(Of Byte)

    ''' <summary>
    ''' Written without a change check or PropertyChanged.
    ''' </summary>
    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property

    Private _CritereX As EntityRef(Of CritereElevage)

    ''' <summary>
    ''' Links the CritereElevage row matched through Code_critere_elevage.
    ''' </summary>
    <Association(Storage:="_CritereX", ThisKey:="Code_critere_elevage")>
    Public Property CritereX() As CritereElevage
        Get
            Return _CritereX.Entity
        End Get
        Set(ByVal value As CritereElevage)
            _CritereX.Entity = value
            ' The key field is copied straight from the assigned CritereElevage so the two agree,
            ' bypassing the Code_critere_elevage setter so no PropertyChanged is raised; assigning
            ' Nothing drops the entity but keeps the code.
            If Not IsNothing(value) Then _Code_critere_elevage = value.Code_critere_elevage
        End Set
    End Property

End Class
