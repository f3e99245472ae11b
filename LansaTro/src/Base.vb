''' <summary>
''' Maps the BASE table.
''' </summary>
<Table(Name:="BASE")>
Public Class Base
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by OnPropertyChanged when a mapped setter gets a value that IsEquals reports as
    ''' different.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Nullable so that a base with no application code yet can be told apart;
    ''' SetApplicationJalvelio fills it only in that case.
    ''' </summary>
    Private _Code_application_jalvelio As Nullable(Of Integer)

    ''' <summary>
    ''' Storage makes LINQ to SQL fill the field directly on load, so reading a row raises no
    ''' PropertyChanged.
    ''' </summary>
    <Column(Storage:="_Code_application_jalvelio", CanBeNull:=True)>
    Public Property Code_application_jalvelio() As Nullable(Of Integer)
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

    Private _Date_derniere_sauvegarde As Nullable(Of Date)

    ''' <summary>
    ''' Like the other date columns, CanBeNull maps a NULL to a Nullable(Of Date) whose HasValue is
    ''' False.
    ''' </summary>
    <Column(Storage:="_Date_derniere_sauvegarde", CanBeNull:=True)>
    Public Property Date_derniere_sauvegarde() As Nullable(Of Date)
        Get
            Return _Date_derniere_sauvegarde
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_derniere_sauvegarde, value) Then
                _Date_derniere_sauvegarde = value
                OnPropertyChanged("Date_derniere_sauvegarde")
            End If
        End Set
    End Property

    Private _Date_derniere_sauvegarde_internet As Nullable(Of Date)

    <Column(Storage:="_Date_derniere_sauvegarde_internet", CanBeNull:=True)>
    Public Property Date_derniere_sauvegarde_internet() As Nullable(Of Date)
        Get
            Return _Date_derniere_sauvegarde_internet
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_derniere_sauvegarde_internet, value) Then
                _Date_derniere_sauvegarde_internet = value
                OnPropertyChanged("Date_derniere_sauvegarde_internet")
            End If
        End Set
    End Property

    Private _Date_maj_prod_txt As Nullable(Of Date)

    ''' <summary>
    ''' This and the other Date_maj fields are plain mapped dates; nothing in this class assigns
    ''' them.
    ''' </summary>
    <Column(Storage:="_Date_maj_prod_txt", CanBeNull:=True)>
    Public Property Date_maj_prod_txt() As Nullable(Of Date)
        Get
            Return _Date_maj_prod_txt
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_maj_prod_txt, value) Then
                _Date_maj_prod_txt = value
                OnPropertyChanged("Date_maj_prod_txt")
            End If
        End Set
    End Property

    Private _Date_maj_tech_txt As Nullable(Of Date)

    <Column(Storage:="_Date_maj_tech_txt", CanBeNull:=True)>
    Public Property Date_maj_tech_txt() As Nullable(Of Date)
        Get
            Return _Date_maj_tech_txt
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_maj_tech_txt, value) Then
                _Date_maj_tech_txt = value
                OnPropertyChanged("Date_maj_tech_txt")
            End If
        End Set
    End Property

    Private _Date_maj_txt As Nullable(Of Date)

    <Column(Storage:="_Date_maj_txt", CanBeNull:=True)>
    Public Property Date_maj_txt() As Nullable(Of Date)
        Get
            Return _Date_maj_txt
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_maj_txt, value) Then
                _Date_maj_txt = value
                OnPropertyChanged("Date_maj_txt")
            End If
        End Set
    End Property

    Private _Date_schema As Nullable(Of Date)

    ''' <summary>
    ''' Set to the current time by SetBaseInfo, the only method here that writes a date.
    ''' </summary>
    <Column(Storage:="_Date_schema", CanBeNull:=True)>
    Public Property Date_schema() As Nullable(Of Date)
        Get
            Return _Date_schema
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_schema, value) Then
                _Date_schema = value
                OnPropertyChanged("Date_schema")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Version is the single IsPrimaryKey column, so LINQ to SQL identifies a Base row by this
    ''' string alone.
    ''' </summary>
    Private _Version As String

    <Column(Storage:="_Version", IsPrimaryKey:=True)>
    Public Property Version() As String
        Get
            Return _Version
        End Get
        Set(ByVal value As String)
            ' For the String key as for the others, IsEquals decides whether anything is stored
            ' and raised; assigning the same text notifies nothing.
            If Not IsEquals(_Version, value) Then
                _Version = value
                OnPropertyChanged("Version")
            End If
        End Set
    End Property

    Private _Version_test As Boolean

    ''' <summary>
    ''' A non-nullable Boolean column; a new Base holds False until set.
    ''' </summary>
    <Column(Storage:="_Version_test")>
    Public Property Version_test() As Boolean
        Get
            Return _Version_test
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Version_test, value) Then
                _Version_test = value
                OnPropertyChanged("Version_test")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A base without an application code takes the running application's; a code already set is
    ''' kept so that VerifierVersionApplication can refuse a base made for the other application.
    ''' </summary>
    Public Sub SetApplicationJalvelio()
        ' Assigning through the property, not the field, raises PropertyChanged for the code when
        ' it is filled. When HasValue is already True, nothing is assigned and nothing is raised.
        If Not Code_application_jalvelio.HasValue Then Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
    End Sub

    Public Sub SetBaseInfo()
        ' Now is the local date and time. Each call overwrites Date_schema, while the application
        ' code is written only the first time.
        Date_schema = Now
        ' Runs after the date stamp, so Date_schema is renewed whether or not the application code
        ' changes.
        SetApplicationJalvelio()
    End Sub

End Class
