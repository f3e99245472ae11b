' Describes one presentation entry of EVREMEX_PRESENTATION for an application, with a Nom, a
' display flag and a status. Mapped setters store a value and raise PropertyChanged only on a real
' change, while LINQ to SQL fills the Storage fields directly. NomTraduction is not a column. On
' first read it looks up a name through GestionDonnees.RenvoieNom and caches the result in the
' instance.
Imports System.ComponentModel
Imports System.Data.Linq.Mapping
Imports System.Runtime.CompilerServices

Namespace Evremex.DAO
''' <summary>
''' Mapped to EVREMEX_PRESENTATION with a composite key of Code_evremex_presentation and
''' Code_application_jalvelio, so both must be set before attaching or comparing rows.
''' </summary>
<Table(Name:="EVREMEX_PRESENTATION")> _
Public Class EvremexPresentation
    Implements INotifyPropertyChanged
    Implements ICloneable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_evremex_presentation As Integer
    Private _Code_application_jalvelio As Integer
    Private _Nom As String
    ''' <summary>
    ''' Cache for NomTraduction, where "" means the name has not been looked up yet.
    ''' </summary>
    Dim _NomTraduction As String = ""
    ''' <summary>
    ''' Defaults to False, so a new presentation is hidden until Affiche is set.
    ''' </summary>
    Private _Affiche As Boolean
    Private _Statut As Byte?

    <Column(IsPrimaryKey:=True, Storage:="_Code_evremex_presentation")> _
    Public Property Code_evremex_presentation() As Integer
        Get
            Return _Code_evremex_presentation
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_presentation, value) Then
                _Code_evremex_presentation = value
                OnPropertyChanged("Code_evremex_presentation")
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


    <Column(Storage:="_Nom")> _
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
    ''' The lookup uses the code current at first read. Later changes to Code_evremex_presentation
    ''' do not refresh the cache, and a lookup that returns "" is repeated on every read.
    ''' </summary>
    Public ReadOnly Property NomTraduction() As String
        Get
            If _NomTraduction = "" Then
                _NomTraduction = GestionDonnees.RenvoieNom(Code_evremex_presentation, "EVREMEX_PRESENTATION", "", "", "", False, True, False, "")
            End If
            Return _NomTraduction
        End Get
    End Property

    <Column(Storage:="_Affiche", CanBeNull:=False)> _
    Public Property Affiche() As Boolean
        Get
            Return _Affiche
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Affiche, value) Then
                _Affiche = value
                OnPropertyChanged("Affiche")
            End If
        End Set
    End Property


    <Column(Storage:="_Statut")> _
    Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            ' Like the other setters, this one raises PropertyChanged only when Statut
            ' actually changes, so bound controls are told of the new value.
            If Not IsEquals(_Statut, value) Then
                _Statut = value
                OnPropertyChanged("Statut")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The shallow copy includes _NomTraduction, so a clone keeps the cached name even if its code
    ''' is changed afterwards.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Clone = MemberwiseClone()
    End Function

End Class

End Namespace
