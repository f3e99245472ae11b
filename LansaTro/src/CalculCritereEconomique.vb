' Maps one row of CALCUL_CRITERE_ECONOMIQUE as a LINQ to SQL entity built on CalculCritereCommun,
' identified by a four-column composite key of criterion, calculation, user and user region. Most
' setters raise OnPropertyChanged only when IsEquals reports a difference. Valeur is rounded to
' nbDecimales places when that is set, so nbDecimales must be assigned before Valeur for the
' rounding to apply. Min, Max, nbDecimales and Etat carry no Column attribute and live only in
' memory, and the translated criterion name is reached through the CritereEconomiqueX association.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="CALCUL_CRITERE_ECONOMIQUE")>
Public Class CalculCritereEconomique
    Inherits CalculCritereCommun

    Private _Code_critere_economique As Integer

    ''' <summary>
    ''' Together with the three key columns that follow, this forms a composite primary key, so no
    ''' single code identifies a row on its own.
    ''' </summary>
    <Column(Storage:="_Code_critere_economique", IsPrimaryKey:=True)>
    Public Property Code_critere_economique() As Integer
        Get
            Return _Code_critere_economique
        End Get
        Set(value As Integer)
            If Not IsEquals(_Code_critere_economique, value) Then
                _Code_critere_economique = value
                OnPropertyChanged("Code_critere_economique")
            End If
        End Set
    End Property

    Private _Code_calcul As Integer

    <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)>
    Public Property Code_calcul() As Integer
        Get
            Return _Code_calcul
        End Get
        Set(value As Integer)
            If Not IsEquals(_Code_calcul, value) Then
                _Code_calcul = value
                OnPropertyChanged("Code_calcul")
            End If
        End Set
    End Property

    Private _Code_user As Integer

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(value As Integer)
            If Not IsEquals(_Code_user, value) Then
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
        Set(value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _Valeur As Single
    ''' <summary>
    ''' Because Storage names the field, LINQ to SQL fills _Valeur directly when loading a row, so
    ''' values read from the database skip the rounding in the setter.
    ''' </summary>
    <Column(Storage:="_Valeur", CanBeNull:=False)>
    Public Overrides Property Valeur() As Single
        Get
            Return _Valeur
        End Get
        Set(value As Single)
            If Not IsEquals(_Valeur, value) Then
                ' With nbDecimales = 2, setting 3.14159 goes through string conversion and
                ' Math.Round and stores 3.14; with nbDecimales unset the value is kept as given.
                ' The IsEquals check above compares the unrounded input with the stored, already
                ' rounded value.
                If Not IsNothing(nbDecimales) Then
                    _Valeur = Single.Parse(Math.Round(Single.Parse(value), (Integer.Parse(nbDecimales.Value))))
                Else
                    _Valeur = value
                End If

                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

    Private _Statut As Byte?

    ''' <summary>
    ''' Unlike the other setters, this one raises no change notification.
    ''' </summary>
    <Column(Storage:="_Statut")>
    Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(value As Byte?)
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Min and Max have no Column attribute, so they are neither read from nor written to the
    ''' table.
    ''' </summary>
    Public _Min As Single?
    Public Overrides Property Min() As Single?
        Get
            Return _Min
        End Get
        Set(value As Single?)
            If Not IsEquals(_Min, value) Then
                _Min = value
                OnPropertyChanged("Min")
            End If
        End Set
    End Property

    Public _Max As Single?
    Public Overrides Property Max() As Single?
        Get
            Return _Max
        End Get
        Set(value As Single?)
            If Not IsEquals(_Max, value) Then
                _Max = value
                OnPropertyChanged("Max")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not persisted; it only drives the rounding in the Valeur setter, and changing it does not
    ''' re-round a value already stored.
    ''' </summary>
    Public _nbDecimales As Integer?
    Public Property nbDecimales() As Integer?
        Get
            Return _nbDecimales
        End Get
        Set(value As Integer?)
            If Not IsEquals(_nbDecimales, value) Then
                _nbDecimales = value
                OnPropertyChanged("nbDecimales")
            End If
        End Set
    End Property

    Private _CritereEconomiqueX As EntityRef(Of CritereEconomique)

    ''' <summary>
    ''' ThisKey ties the lookup to Code_critere_economique; the referenced criterion is resolved
    ''' through the EntityRef.
    ''' </summary>
    <Association(Storage:="_CritereEconomiqueX", ThisKey:="Code_critere_economique")>
    Public Property CritereEconomiqueX() As CritereEconomique
        Get
            Return _CritereEconomiqueX.Entity
        End Get
        Set(value As CritereEconomique)
            _CritereEconomiqueX.Entity = value
        End Set
    End Property


    ''' <summary>
    ''' Created per instance, so Etat is not Nothing unless a caller assigns Nothing.
    ''' </summary>
    Dim _etat As New Etat

    Public Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(value As Etat)
            _etat = value
        End Set
    End Property

    Public Overrides Function GetCode() As Integer
        Return Code_critere_economique
    End Function

    ''' <summary>
    ''' Requires CritereEconomiqueX to resolve to an entity; if the association has none, this
    ''' dereference fails.
    ''' </summary>
    Public Overrides Function GetNomTraduction() As String
        Return CritereEconomiqueX.NomTraduction
    End Function
End Class
