''' <summary>
''' Maps the PARAM table.
''' </summary>
<Table(Name:="PARAM")>
Public Class Param
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by OnPropertyChanged from each column setter except Statut's, and by neither
    ''' association setter.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_technicien As Integer

    ''' <summary>
    ''' Code_technicien, Code_region and Code_pays are all marked IsPrimaryKey, so a row is
    ''' identified by the three together. LINQ to SQL fills each through its Storage field without
    ''' calling the setter.
    ''' </summary>
    <Column(Storage:="_Code_technicien", IsPrimaryKey:=True)>
    Public Property Code_technicien() As Integer
        Get
            Return _Code_technicien
        End Get
        Set(ByVal value As Integer)
            ' Setters assign and notify only when IsEquals reports a change, so applying the same
            ' value again raises nothing.
            If Not IsEquals(_Code_technicien, value) Then
                _Code_technicien = value
                OnPropertyChanged("Code_technicien")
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

    Private _Code_pays As Integer

    <Column(Storage:="_Code_pays", IsPrimaryKey:=True)>
    Public Property Code_pays() As Integer
        Get
            Return _Code_pays
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_pays, value) Then
                _Code_pays = value
                OnPropertyChanged("Code_pays")
            End If
        End Set
    End Property

    Private _Nom As String

    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Private _Nom_societe As String

    <Column(Storage:="_Nom_societe")>
    Public Property Nom_societe() As String
        Get
            Return _Nom_societe
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom_societe, value) Then
                _Nom_societe = value
                OnPropertyChanged("Nom_societe")
            End If
        End Set
    End Property

    Private _Nom_application As String

    <Column(Storage:="_Nom_application")>
    Public Property Nom_application() As String
        Get
            Return _Nom_application
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom_application, value) Then
                _Nom_application = value
                OnPropertyChanged("Nom_application")
            End If
        End Set
    End Property

    Private _Logo As String

    <Column(Storage:="_Logo")>
    Public Property Logo() As String
        Get
            Return _Logo
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Logo, value) Then
                _Logo = value
                OnPropertyChanged("Logo")
            End If
        End Set
    End Property

    Private _Code_presentation As Integer

    <Column(Storage:="_Code_presentation")>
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

    Private _Centralisation As Boolean

    <Column(Storage:="_Centralisation")>
    Public Property Centralisation() As Boolean
        Get
            Return _Centralisation
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Centralisation, value) Then
                _Centralisation = value
                OnPropertyChanged("Centralisation")
            End If
        End Set
    End Property

    Private _Utilisateur_unique As Nullable(Of Boolean)

    ''' <summary>
    ''' CanBeNull matches the Nullable type, so Nothing here stands for an unset column. Initialiser
    ''' always gives it True or False.
    ''' </summary>
    <Column(Storage:="_Utilisateur_unique", CanBeNull:=True)>
    Public Property Utilisateur_unique() As Nullable(Of Boolean)
        Get
            Return _Utilisateur_unique
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Utilisateur_unique, value) Then
                _Utilisateur_unique = value
                OnPropertyChanged("Utilisateur_unique")
            End If
        End Set
    End Property

    Private _Date_envoi_centralisation As Nullable(Of Date)

    <Column(Storage:="_Date_envoi_centralisation", CanBeNull:=True)>
    Public Property Date_envoi_centralisation() As Nullable(Of Date)
        Get
            Return _Date_envoi_centralisation
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_envoi_centralisation, value) Then
                _Date_envoi_centralisation = value
                OnPropertyChanged("Date_envoi_centralisation")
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
            ' Statut is assigned without comparison and without PropertyChanged, so bound views
            ' are not told when it changes.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' _PaysX and _RegionX are EntityRef fields that LINQ to SQL fills through the Association
    ''' attributes on the properties below.
    ''' </summary>
    Private _PaysX As EntityRef(Of Pays)

    ''' <summary>
    ''' The EntityRef is tied to the row through ThisKey Code_pays. RegionX below works the same way
    ''' with Code_region.
    ''' </summary>
    <Association(Storage:="_PaysX", ThisKey:="Code_pays")>
    Public Property PaysX() As Pays
        Get
            Return _PaysX.Entity
        End Get
        Set(ByVal value As Pays)
            _PaysX.Entity = value
            ' The key is copied into the backing field, not through Code_pays, so no
            ' PropertyChanged is raised for it. Assigning Nothing clears the reference but leaves
            ' Code_pays unchanged.
            If Not IsNothing(value) Then _Code_pays = value.Code_pays
        End Set
    End Property

    Private _RegionX As EntityRef(Of Region)

    <Association(Storage:="_RegionX", ThisKey:="Code_region")>
    Public Property RegionX() As Region
        Get
            Return _RegionX.Entity
        End Get
        Set(ByVal value As Region)
            _RegionX.Entity = value
            If Not IsNothing(value) Then _Code_region = value.Code_region
        End Set
    End Property

    ''' <summary>
    ''' Copies every writable property of origin through its setter, so changed columns raise
    ''' PropertyChanged as usual, and an origin of Nothing copies nothing. The association
    ''' properties PaysX and RegionX are copied too, and a non-Nothing entity also resets the
    ''' matching key field.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Param)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' Any exception from reading or writing one property is swallowed. That
                    ' property keeps its previous value while the loop goes on with the rest.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills a new row from the current technician, region, country and branding.
    ''' </summary>
    Public Sub Initialiser(Optional ByVal utilisateurUnique As Boolean = False)
        ' Values come from the current shared settings and go through the setters, so each one
        ' that differs raises PropertyChanged. Centralisation, Date_envoi_centralisation and
        ' Statut are not touched and keep what the row already held.
        Code_technicien = CODE_TECHNICIEN_BASE
        Code_region = CODE_REGION_BASE
        Code_pays = CODE_PAYS_BASE
        Nom = NOM_TECHNICIEN_BASE
        ' The Boolean argument widens to Nullable, so after this call Utilisateur_unique is never
        ' Nothing. If the argument is omitted, it becomes False.
        Utilisateur_unique = utilisateurUnique
        Logo = LOGO_SOCIETE
        Nom_societe = SOCIETE
        Nom_application = NOM_APPLI
        ' Code_presentation is taken from the application's interface settings rather than from
        ' the current user's values.
        Code_presentation = GestionInterfaces.ApplicationJalveLio.Code_presentation
    End Sub

    ''' <summary>
    ''' Makes this row's technician, region and country the current ones.
    ''' </summary>
    Public Sub SetUserInfo()
        ' Works in the opposite direction from Initialiser: the row's technician, name, region and
        ' country overwrite the shared current values, which Initialiser and any other reader then
        ' use. Logo, company and application name are not written back.
        CODE_TECHNICIEN_BASE = Code_technicien
        NOM_TECHNICIEN_BASE = Nom
        CODE_REGION_BASE = Code_region
        CODE_PAYS_BASE = Code_pays
    End Sub

End Class
