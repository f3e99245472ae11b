' Maps a row of the Presentation table for LINQ to SQL as a SelectableItem whose Code is
' Code_presentation. Every column setter except Statut stores the value and calls
' OnPropertyChanged only when IsEquals returns False. Clone makes a shallow copy that holds its
' own Etat.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
''' <summary>
''' The key is Code_presentation alone. Code_application_jalvelio is a plain column, so several
''' presentations may share one application.
''' </summary>
<Table(Name:="Presentation")> _
Public Class Presentation
    Inherits SelectableItem
    Public Sub New()

    End Sub

    Private _Code_presentation As Integer
    <Column(Storage:="_Code_presentation", IsPrimaryKey:=True)> _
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

    ''' <summary>
    ''' Exposes the key through the base Code property, so code that handles any SelectableItem
    ''' receives Code_presentation.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_presentation
        End Get
    End Property

    Private _Nom As String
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
    ''' This is a stored column with no association, so nothing here keeps it in step with
    ''' Code_application_jalvelio.
    ''' </summary>
    Private _Nom_application As String
    <Column(Storage:="_Nom_application")> _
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

    Private _Code_application_jalvelio As Integer
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=False)> _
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
    ''' <summary>
    ''' Assigned directly, with no equality check and no change notification.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)
    <Column(Storage:="_Statut")> _
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property
    ''' <summary>
    ''' MemberwiseClone shares reference fields with the original. Etat is then replaced with the
    ''' result of Etat.Clone, so that field is not shared.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim newItem = CType(MemberwiseClone(), Presentation)
        newItem.Etat = CType(Etat.Clone, Etat)
        Return newItem
    End Function
End Class
