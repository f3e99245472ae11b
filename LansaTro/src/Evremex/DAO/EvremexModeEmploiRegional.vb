' Holds one numeric Valeur, which may be empty, for a combination of base, region, formula,
' application and workshop codes in EVREMEX_MODE_EMPLOI_REGIONAL. Each setter stores the value and
' raises PropertyChanged only when IsEquals reports a difference. LINQ to SQL loads rows through
' the Storage fields without running the setters. The AtelierX association ties Code_atelier to a
' loaded Atelier, and Clone gives a shallow copy.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Runtime.CompilerServices

Namespace Evremex.DAO
''' <summary>
''' Mapped to EVREMEX_MODE_EMPLOI_REGIONAL with a five-column key: base, region, formula,
''' application and workshop. Changing any of them identifies a different row.
''' </summary>
<Table(Name:="EVREMEX_MODE_EMPLOI_REGIONAL")> _
Public Class EvremexModeEmploiRegional
    Implements INotifyPropertyChanged
    Implements ICloneable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' These backing fields are the ones named in the Column Storage attributes, so LINQ to SQL
    ''' writes them directly when it builds an entity from a row.
    ''' </summary>
    Private _Code_evremex_base_regional As Integer
    Private _Code_region As Integer
    Private _Code_evremex_formule_regional As Integer
    Private _Code_application_jalvelio As Integer
    Private _Code_atelier As Integer
    ''' <summary>
    ''' Valeur stays Nothing until it is set. Its column is declared CanBeNull, so an empty value is
    ''' stored as NULL.
    ''' </summary>
    Private _Valeur As Single?
    Private _Statut As Byte?

    <Column(IsPrimaryKey:=True, Storage:="_Code_evremex_base_regional")> _
    Public Property Code_evremex_base_regional() As Integer
        Get
            Return _Code_evremex_base_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_base_regional, value) Then
                _Code_evremex_base_regional = value
                OnPropertyChanged("Code_evremex_base_regional")
            End If
        End Set
    End Property


    <Column(IsPrimaryKey:=True, Storage:="_Code_region")> _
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


    <Column(IsPrimaryKey:=True, Storage:="_Code_evremex_formule_regional")> _
    Public Property Code_evremex_formule_regional() As Integer
        Get
            Return _Code_evremex_formule_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_formule_regional, value) Then
                _Code_evremex_formule_regional = value
                OnPropertyChanged("Code_evremex_formule_regional")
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


    <Column(Storage:="_Valeur", CanBeNull:=True)> _
    Public Property Valeur() As Single?
        Get
            Return _Valeur
        End Get
        Set(ByVal value As Single?)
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
            ' Like the other setters, this one raises PropertyChanged when the value changes.
            If Not IsEquals(_Statut, value) Then
                _Statut = value
                OnPropertyChanged("Statut")
            End If
        End Set
    End Property

    ''' <summary>
    ''' EntityRef is a structure held by value in this field. The Association matches Code_atelier
    ''' on this side and, since no OtherKey is given, the primary key of Atelier on the other side.
    ''' </summary>
    Private _AtelierX As EntityRef(Of Atelier)

    <Association(ThisKey:="Code_atelier", Storage:="_AtelierX")> _
    Public Property AtelierX() As Atelier
        Get
            Return _AtelierX.Entity
        End Get
        Set(ByVal value As Atelier)
            ' The workshop key is written through the Code_atelier setter,
            ' so PropertyChanged("Code_atelier") is raised. Assigning Nothing clears the
            ' reference but keeps the previous Code_atelier.
            _AtelierX.Entity = value
            If Not IsNothing(value) Then
                Code_atelier = _AtelierX.Entity.Code_atelier
            End If
        End Set
    End Property

    ''' <summary>
    ''' MemberwiseClone copies the EntityRef structure, so the clone refers to the same Atelier
    ''' instance and shares the PropertyChanged subscribers.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Clone = MemberwiseClone()
    End Function
End Class
End Namespace
