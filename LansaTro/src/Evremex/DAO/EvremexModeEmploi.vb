Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Runtime.CompilerServices

Namespace Evremex.DAO
''' <summary>
''' Mapped to EVREMEX_MODE_EMPLOI with a four-column key: base, formula, application and
''' workshop. There is no region here, unlike the regional table.
''' </summary>
<Table(Name:="EVREMEX_MODE_EMPLOI")> _
Public Class EvremexModeEmploi
    Implements INotifyPropertyChanged
    Implements ICloneable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Passes the name as plain text, so the string must match the property name exactly or bound
    ''' controls will not refresh that field.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The four key fields start at 0. A new instance therefore has the key (0, 0, 0, 0) until each
    ''' key property is set.
    ''' </summary>
    Private _Code_evremex_base As Integer
    Private _Code_evremex_formule As Integer
    Private _Code_application_jalvelio As Integer
    Private _Code_atelier As Integer
    ''' <summary>
    ''' Valeur and Statut are the only non-key columns. Both are nullable, so Nothing is stored as a
    ''' database null.
    ''' </summary>
    Private _Valeur As Single?
    Private _Statut As Byte?

    ''' <summary>
    ''' Because Storage names the private field, LINQ to SQL writes the field directly when loading
    ''' rows, so no PropertyChanged fires during materialisation.
    ''' </summary>
    <Column(IsPrimaryKey:=True, Storage:="_Code_evremex_base")> _
    Public Property Code_evremex_base() As Integer
        Get
            Return _Code_evremex_base
        End Get
        Set(ByVal value As Integer)
            ' Assigning a value that IsEquals judges equal to the current one does nothing, so no
            ' PropertyChanged event is raised.
            If Not IsEquals(_Code_evremex_base, value) Then
                _Code_evremex_base = value
                OnPropertyChanged("Code_evremex_base")
            End If
        End Set
    End Property


    <Column(IsPrimaryKey:=True, Storage:="_Code_evremex_formule")> _
    Public Property Code_evremex_formule() As Integer
        Get
            Return _Code_evremex_formule
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_formule, value) Then
                _Code_evremex_formule = value
                OnPropertyChanged("Code_evremex_formule")
            End If
        End Set
    End Property


    <Column(IsPrimaryKey:=True, Storage:="_Code_application_jalvelio")> _
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property


    <Column(IsPrimaryKey:=True, Storage:="_Code_atelier")> _
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Nullable, so a missing rate (Nothing) is kept apart from a rate of 0.
    ''' </summary>
    <Column(Storage:="_Valeur", CanBeNull:=True)> _
    Public Property Valeur() As Single?
        Get
            Return _Valeur
        End Get
        Set(ByVal value As Single?)
            ' Only a value that IsEquals reports as different raises PropertyChanged("Valeur"),
            ' including a switch between Nothing and a number.
            If Not IsEquals(_Valeur, value) Then
                _Valeur = value
                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property


    <Column(Storage:="_Statut")> _
    Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            If Not IsEquals(_Statut, value) Then
                _Statut = value
                OnPropertyChanged("Statut")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is a structure whose default holds no entity, so AtelierX returns Nothing until LINQ to
    ''' SQL loads it or the setter assigns one.
    ''' </summary>
    Private _AtelierX As EntityRef(Of Atelier)

    ''' <summary>
    ''' No OtherKey is given, so LINQ to SQL pairs Code_atelier with the primary key of Atelier.
    ''' </summary>
    <Association(ThisKey:="Code_atelier", Storage:="_AtelierX")> _
    Public Property AtelierX() As Atelier
        Get
            ' On an instance attached to a DataContext, the first read can run a query to load the
            ' Atelier.
            Return _AtelierX.Entity
        End Get
        Set(ByVal value As Atelier)
            ' The workshop key is set through Code_atelier, which raises
            ' PropertyChanged("Code_atelier"). Assigning Nothing leaves the old key in place.
            _AtelierX.Entity = value
            If Not IsNothing(value) Then
                ' The key is copied from the Atelier just assigned, which keeps Code_atelier in
                ' step with the referenced entity.
                Code_atelier = _AtelierX.Entity.Code_atelier
            End If
        End Set
    End Property

    ''' <summary>
    ''' The result is typed Object, so callers must cast it back to EvremexModeEmploi.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Shallow copy: the clone shares the referenced Atelier and the PropertyChanged
        ' subscribers.
        Clone = MemberwiseClone()
    End Function

End Class
End Namespace
