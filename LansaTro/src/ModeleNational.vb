''' <summary>
''' Maps the MODELE_NATIONAL table.
''' </summary>
<Table(Name:="MODELE_NATIONAL")>
Public Class ModeleNational
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised through OnPropertyChanged by the setters, so listeners such as data bindings see
    ''' edits made through the properties.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Column(Storage:=...) makes LINQ to SQL read and write this field directly, so values loaded
    ''' from the database bypass the setter and raise no PropertyChanged.
    ''' </summary>
    Private _Code_modele_national As Integer

    ''' <summary>
    ''' First half of the composite primary key; Code_pays is the second half.
    ''' </summary>
    <Column(Storage:="_Code_modele_national", IsPrimaryKey:=True)>
    Public Property Code_modele_national() As Integer
        Get
            Return _Code_modele_national
        End Get
        Set(ByVal value As Integer)
            ' IsEquals gates the update: assigning the current value changes nothing and raises no
            ' event. Every notifying property below follows the same pattern.
            If Not IsEquals(_Code_modele_national, value) Then
                _Code_modele_national = value
                OnPropertyChanged("Code_modele_national")
            End If
        End Set
    End Property

    Private _Code_pays As Integer

    ''' <summary>
    ''' Because the key includes the country, two rows may share a Code_modele_national as long as
    ''' their Code_pays differs.
    ''' </summary>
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

    ''' <summary>
    ''' A required name: Valider trims it and rejects it when it is empty.
    ''' </summary>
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

    ''' <summary>
    ''' CanBeNull:=True maps a NULL column to Nothing in this Nullable field.
    ''' </summary>
    Private _Date_creation As Nullable(Of Date)

    <Column(Storage:="_Date_creation", CanBeNull:=True)>
    Public Property Date_creation() As Nullable(Of Date)
        Get
            Return _Date_creation
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_creation, value) Then
                _Date_creation = value
                OnPropertyChanged("Date_creation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tri-state flag: True, False, or Nothing when the column is NULL.
    ''' </summary>
    Private _Image_fond As Nullable(Of Boolean)

    <Column(Storage:="_Image_fond", CanBeNull:=True)>
    Public Property Image_fond() As Nullable(Of Boolean)
        Get
            Return _Image_fond
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Image_fond, value) Then
                _Image_fond = value
                OnPropertyChanged("Image_fond")
            End If
        End Set
    End Property

    Private _Nom_ration_imprime As Nullable(Of Boolean)

    <Column(Storage:="_Nom_ration_imprime", CanBeNull:=True)>
    Public Property Nom_ration_imprime() As Nullable(Of Boolean)
        Get
            Return _Nom_ration_imprime
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Nom_ration_imprime, value) Then
                _Nom_ration_imprime = value
                OnPropertyChanged("Nom_ration_imprime")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The page columns come in sets of three, with one value each for pages 1 to 3.
    ''' </summary>
    Private _Code_etape_page1 As Nullable(Of Integer)

    <Column(Storage:="_Code_etape_page1", CanBeNull:=True)>
    Public Property Code_etape_page1() As Nullable(Of Integer)
        Get
            Return _Code_etape_page1
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_etape_page1, value) Then
                _Code_etape_page1 = value
                OnPropertyChanged("Code_etape_page1")
            End If
        End Set
    End Property

    Private _Code_etape_page2 As Nullable(Of Integer)

    <Column(Storage:="_Code_etape_page2", CanBeNull:=True)>
    Public Property Code_etape_page2() As Nullable(Of Integer)
        Get
            Return _Code_etape_page2
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_etape_page2, value) Then
                _Code_etape_page2 = value
                OnPropertyChanged("Code_etape_page2")
            End If
        End Set
    End Property

    Private _Code_etape_page3 As Nullable(Of Integer)

    <Column(Storage:="_Code_etape_page3", CanBeNull:=True)>
    Public Property Code_etape_page3() As Nullable(Of Integer)
        Get
            Return _Code_etape_page3
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_etape_page3, value) Then
                _Code_etape_page3 = value
                OnPropertyChanged("Code_etape_page3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A second set of three per-page nullable columns that follows the same pattern.
    ''' </summary>
    Private _Code_niveau_CI_page1 As Nullable(Of Integer)

    <Column(Storage:="_Code_niveau_CI_page1", CanBeNull:=True)>
    Public Property Code_niveau_CI_page1() As Nullable(Of Integer)
        Get
            Return _Code_niveau_CI_page1
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_niveau_CI_page1, value) Then
                _Code_niveau_CI_page1 = value
                OnPropertyChanged("Code_niveau_CI_page1")
            End If
        End Set
    End Property

    Private _Code_niveau_CI_page2 As Nullable(Of Integer)

    <Column(Storage:="_Code_niveau_CI_page2", CanBeNull:=True)>
    Public Property Code_niveau_CI_page2() As Nullable(Of Integer)
        Get
            Return _Code_niveau_CI_page2
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_niveau_CI_page2, value) Then
                _Code_niveau_CI_page2 = value
                OnPropertyChanged("Code_niveau_CI_page2")
            End If
        End Set
    End Property

    Private _Code_niveau_CI_page3 As Nullable(Of Integer)

    <Column(Storage:="_Code_niveau_CI_page3", CanBeNull:=True)>
    Public Property Code_niveau_CI_page3() As Nullable(Of Integer)
        Get
            Return _Code_niveau_CI_page3
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_niveau_CI_page3, value) Then
                _Code_niveau_CI_page3 = value
                OnPropertyChanged("Code_niveau_CI_page3")
            End If
        End Set
    End Property

    Private _Obsolete As Nullable(Of Boolean)

    <Column(Storage:="_Obsolete", CanBeNull:=True)>
    Public Property Obsolete() As Nullable(Of Boolean)
        Get
            Return _Obsolete
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Obsolete, value) Then
                _Obsolete = value
                OnPropertyChanged("Obsolete")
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
            ' Unlike the other setters, this one assigns without comparing and raises no
            ' PropertyChanged, so listeners are not told of status changes.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every writable public property of origin's runtime type onto this object through the
    ''' setters. Keys are copied too, and changed values raise PropertyChanged, except Statut. Each
    ''' property is tried on its own: one that throws is skipped by the empty Catch and the rest are
    ''' still copied. Nothing happens when origin is Nothing.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As ModeleNational)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    Public Sub SetCodeModele()
        ' Sets only the code part of the key, from NewCode for this table name; Code_pays keeps
        ' whatever value it already had.
        Code_modele_national = NewCode("MODELE_NATIONAL")
    End Sub

    ''' <summary>
    ''' A template needs a name; the level of the screen does not change that rule.
    ''' </summary>
    Public Function Valider(ByVal ecran As Declarations.Location) As Boolean
        ' The trimmed value is written back, so Nom is stored trimmed even when valid, and
        ' PropertyChanged fires if trimming changed it. VB Trim turns Nothing into an empty
        ' string, so a missing name fails like a blank one: "  Été " becomes "Été" and passes,
        ' while "   " becomes "" and fails.
        Nom = Trim(Nom)
        If Len(Nom) = 0 Then
            ' The empty-field error is shown to the user before False is returned; the caller
            ' receives only the Boolean.
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "")
            Return False
        End If
        Return True
    End Function

End Class
