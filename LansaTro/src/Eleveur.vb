''' <summary>
''' Maps the ELEVEUR table.
''' </summary>
<Table(Name:="ELEVEUR")>
Public Class Eleveur
    Implements INotifyPropertyChanged, IComparable(Of Eleveur)

    ''' <summary>
    ''' Raised by the column setters when a value really changes. The PaysX and RegionX setters and
    ''' Statut do not raise it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Code_eleveur, Code_user and Code_region_user form the composite primary key, so the same
    ''' breeder code can exist once for each user and region. SupprimerEffetEnvironnementEleveur
    ''' matches on these same three values to remove the breeder's environment rows.
    ''' </summary>
    Private _Code_eleveur As Integer

    <Column(Storage:="_Code_eleveur", IsPrimaryKey:=True)>
    Public Property Code_eleveur() As Integer
        Get
            Return _Code_eleveur
        End Get
        Set(ByVal value As Integer)
            ' The helper is qualified with FunctionsApplication because an unqualified IsEquals
            ' inside this class would find the class's own IsEquals(Eleveur) member first, and
            ' that member takes a breeder, not two values.
            If Not FunctionsApplication.IsEquals(_Code_eleveur, value) Then
                _Code_eleveur = value
                OnPropertyChanged("Code_eleveur")
            End If
        End Set
    End Property

    Private _Code_user As Integer

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The text columns follow the same pattern: the setter skips both the assignment and the event
    ''' when the helper reports the old and new strings equal.
    ''' </summary>
    Private _Nom As String

    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Private _Prenom As String

    <Column(Storage:="_Prenom")>
    Public Property Prenom() As String
        Get
            Return _Prenom
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Prenom, value) Then
                _Prenom = value
                OnPropertyChanged("Prenom")
            End If
        End Set
    End Property

    Private _Nom_exploitation As String

    <Column(Storage:="_Nom_exploitation")>
    Public Property Nom_exploitation() As String
        Get
            Return _Nom_exploitation
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Nom_exploitation, value) Then
                _Nom_exploitation = value
                OnPropertyChanged("Nom_exploitation")
            End If
        End Set
    End Property

    Private _Adresse1 As String

    <Column(Storage:="_Adresse1")>
    Public Property Adresse1() As String
        Get
            Return _Adresse1
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Adresse1, value) Then
                _Adresse1 = value
                OnPropertyChanged("Adresse1")
            End If
        End Set
    End Property

    Private _Code_postal As String

    <Column(Storage:="_Code_postal")>
    Public Property Code_postal() As String
        Get
            Return _Code_postal
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Code_postal, value) Then
                _Code_postal = value
                OnPropertyChanged("Code_postal")
            End If
        End Set
    End Property

    Private _Ville As String

    <Column(Storage:="_Ville")>
    Public Property Ville() As String
        Get
            Return _Ville
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Ville, value) Then
                _Ville = value
                OnPropertyChanged("Ville")
            End If
        End Set
    End Property

    Private _No_telephone As String

    <Column(Storage:="_No_telephone")>
    Public Property No_telephone() As String
        Get
            Return _No_telephone
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_No_telephone, value) Then
                _No_telephone = value
                OnPropertyChanged("No_telephone")
            End If
        End Set
    End Property

    Private _No_fax As String

    <Column(Storage:="_No_fax")>
    Public Property No_fax() As String
        Get
            Return _No_fax
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_No_fax, value) Then
                _No_fax = value
                OnPropertyChanged("No_fax")
            End If
        End Set
    End Property

    Private _email As String

    <Column(Storage:="_email")>
    Public Property email() As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_email, value) Then
                _email = value
                OnPropertyChanged("email")
            End If
        End Set
    End Property

    Private _Siret As String

    <Column(Storage:="_Siret")>
    Public Property Siret() As String
        Get
            Return _Siret
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Siret, value) Then
                _Siret = value
                OnPropertyChanged("Siret")
            End If
        End Set
    End Property

    Private _Ede As String

    <Column(Storage:="_Ede")>
    Public Property Ede() As String
        Get
            Return _Ede
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Ede, value) Then
                _Ede = value
                OnPropertyChanged("Ede")
            End If
        End Set
    End Property

    Private _Code_gescom As String

    <Column(Storage:="_Code_gescom")>
    Public Property Code_gescom() As String
        Get
            Return _Code_gescom
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Code_gescom, value) Then
                _Code_gescom = value
                OnPropertyChanged("Code_gescom")
            End If
        End Set
    End Property

    Private _Code_client_heracles As String

    <Column(Storage:="_Code_client_heracles")>
    Public Property Code_client_heracles() As String
        Get
            Return _Code_client_heracles
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(_Code_client_heracles, value) Then
                _Code_client_heracles = value
                OnPropertyChanged("Code_client_heracles")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Code_technicien and Code_region are ordinary columns, distinct from the key fields Code_user
    ''' and Code_region_user. Code_region is also the key used by the RegionX association.
    ''' </summary>
    Private _Code_technicien As Integer

    <Column(Storage:="_Code_technicien")>
    Public Property Code_technicien() As Integer
        Get
            Return _Code_technicien
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_technicien, value) Then
                _Code_technicien = value
                OnPropertyChanged("Code_technicien")
            End If
        End Set
    End Property

    Private _Code_region As Integer

    <Column(Storage:="_Code_region")>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Code_pays is the key used by the PaysX association below.
    ''' </summary>
    Private _Code_pays As Integer

    <Column(Storage:="_Code_pays")>
    Public Property Code_pays() As Integer
        Get
            Return _Code_pays
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(_Code_pays, value) Then
                _Code_pays = value
                OnPropertyChanged("Code_pays")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Inactif and Projet_data are plain flags, compared and notified like the other columns.
    ''' </summary>
    Private _Inactif As Boolean

    <Column(Storage:="_Inactif")>
    Public Property Inactif() As Boolean
        Get
            Return _Inactif
        End Get
        Set(ByVal value As Boolean)
            If Not FunctionsApplication.IsEquals(_Inactif, value) Then
                _Inactif = value
                OnPropertyChanged("Inactif")
            End If
        End Set
    End Property

    Private _Projet_data As Boolean

    <Column(Storage:="_Projet_data")>
    Public Property Projet_data() As Boolean
        Get
            Return _Projet_data
        End Get
        Set(ByVal value As Boolean)
            If Not FunctionsApplication.IsEquals(_Projet_data, value) Then
                _Projet_data = value
                OnPropertyChanged("Projet_data")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so a row may have no creation date.
    ''' </summary>
    Private _Date_creation As Nullable(Of Date)

    <Column(Storage:="_Date_creation", CanBeNull:=True)>
    Public Property Date_creation() As Nullable(Of Date)
        Get
            Return _Date_creation
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not FunctionsApplication.IsEquals(_Date_creation, value) Then
                _Date_creation = value
                OnPropertyChanged("Date_creation")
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
            ' As in EffetEnvironnementEleveur, Statut is assigned without comparison and without
            ' PropertyChanged.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the country row referenced through Code_pays. Reading PaysX returns its Entity.
    ''' </summary>
    Private _PaysX As EntityRef(Of Pays)

    <Association(Storage:="_PaysX", ThisKey:="Code_pays")>
    Public Property PaysX() As Pays
        Get
            Return _PaysX.Entity
        End Get
        Set(ByVal value As Pays)
            _PaysX.Entity = value
            ' The key field is written directly, so no PropertyChanged is raised for Code_pays.
            ' Assigning Nothing clears the reference but keeps the previous Code_pays.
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
            ' Works as PaysX does: the region key follows the assigned Region, and Nothing leaves
            ' Code_region as it was.
            If Not IsNothing(value) Then _Code_region = value.Code_region
        End Set
    End Property

    ''' <summary>
    ''' This property and those below carry no Column attribute, so they are not table columns and
    ''' EstEgal ignores them.
    ''' </summary>
    Public Property Ok As Boolean

    ''' <summary>
    ''' Shared, so one value serves every Eleveur instance.
    ''' </summary>
    Public Shared Property NomCanope As String

    Public Property VisibilityInterface As System.Windows.Visibility

    ''' <summary>
    ''' A working list attached to the breeder in memory. It is not mapped to ELEVEUR.
    ''' </summary>
    Public Property ListeAteliers As List(Of Atelier)

    Public Property ListeProductions As List(Of Production)

    Public Property ListeRaces As List(Of RaceAtelier)

    Public Property ListeSystemes As List(Of SystemeElevage)

    ''' <summary>
    ''' Copies every public writable property of origin onto this instance through reflection, the
    ''' unmapped lists and associations included. A Nothing origin leaves the instance unchanged.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Eleveur)
        If Not IsNothing(origin) Then
            ' Values of reference type, such as the List properties, are assigned and not cloned,
            ' so afterwards both breeders share the same list instances.
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' Goes through each property's setter, so column setters raise PropertyChanged
                    ' for values that differ. A property whose getter or setter throws is skipped
                    ' silently, and the copy goes on with the next one.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when every mapped column of obj holds the same value as this row.
    ''' </summary>
    Public Function EstEgal(ByRef obj As Eleveur) As Boolean
        ' A Nothing argument is never equal.
        If IsNothing(obj) Then Return False
        ' Only properties carrying ColumnAttribute take part. Ok, the lists and the PaysX and
        ' RegionX associations are left out, while Statut and the key fields are compared.
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Equals with two arguments is the shared Object.Equals. It compares boxed integers,
            ' booleans and dates by value and strings by content, and it treats two Nothing values
            ' as equal, while Nothing and an empty string differ.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        ' Trim writes the trimmed name back through the property, so surrounding spaces are
        ' removed from the stored name. A Nothing name becomes an empty string and fails the next
        ' check.
        Nom = Trim(Nom)
        If Len(Nom) = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "")
            Return False
        End If
        ' RenvoieCode returns the code as text, which is why the test below compares it with
        ' Code_eleveur.ToString.
        Dim codeExistant As String = RenvoieCode(Nom, "ELEVEUR")
        ' A name found with a code fails as a duplicate unless this is a modification and the code
        ' is the breeder's own. Example: editing breeder 12 when the name yields "12" passes, but
        ' adding, or editing breeder 15, with that same name fails.
        If codeExistant <> "" And Not (modification And codeExistant = Code_eleveur.ToString) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        Return True
    End Function

    Public Sub SetCodeEleveur()
        ' Goes through the property setter, so PropertyChanged fires when the new code differs
        ' from the current one.
        Code_eleveur = NewCode("ELEVEUR")
    End Sub

    Public Function IsEquals(ByRef obj As Eleveur) As Boolean
        ' Gives the same result as EstEgal. This member is the reason the setters qualify
        ' FunctionsApplication.IsEquals.
        Return EstEgal(obj)
    End Function


    ''' <summary>Farmers are compared by code alone, as the mineral bases are.</summary>
    Public Function CompareTo(other As Eleveur) As Integer Implements IComparable(Of Eleveur).CompareTo
        ' Orders by Code_eleveur only, so two breeders with the same code but a different user or
        ' region sort as equal. The other breeder must not be Nothing, because its code is read.
        Return Code_eleveur.CompareTo(other.Code_eleveur)
    End Function

End Class
