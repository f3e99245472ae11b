' Maps one EVREMEX_BASE row for LINQ to SQL and exposes it to data binding through
' INotifyPropertyChanged. Code_evremex_base and Code_application_jalvelio together form the
' composite primary key. Each mapped setter except Statut writes its field only when IsEquals
' reports a difference, then raises PropertyChanged with the property name. NomTraduction is
' unmapped and caches a RenvoieNom lookup keyed on Code_evremex_base.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
Imports LansaTro.Evremex.Repository

Namespace Evremex.DAO
    <Table(Name:="EVREMEX_BASE")> _
    Public Class EvremexBase
        Implements INotifyPropertyChanged, ICloneable

#Region "VARIABLES"

        Private _Code_evremex_base As Integer
        Private _Code_application_jalvelio As Integer
        Private _Nom As String
        Private _Ordre_affichage As Integer
        ''' <summary>
        ''' Starts as the empty string, which NomTraduction treats as its not-yet-loaded marker.
        ''' Clone copies whatever value is cached at the time.
        ''' </summary>
        Private _NomTraduction As String = ""
        Private _Statut As System.Nullable(Of Byte)

#End Region

#Region "EVENTS"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "METHODS"

        ''' <summary>
        ''' Called only after a setter has stored the new value, so handlers reading the property
        ''' see the updated value.
        ''' </summary>
        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

#Region "PROPRIETES"

        ''' <summary>
        ''' LINQ to SQL fills _Code_evremex_base through Storage when it materializes rows, so
        ''' loading from the database raises no PropertyChanged. Only later assignments through the
        ''' property do.
        ''' </summary>
        <Column(Storage:="_Code_evremex_base", IsPrimaryKey:=True)> _
        Public Property Code_evremex_base() As Integer

            Get
                Return Me._Code_evremex_base
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Code_evremex_base, value) = False Then
                    Me._Code_evremex_base = value
                    Me.OnPropertyChanged("Code_evremex_base")
                End If
            End Set

        End Property

        <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
        Public Property Code_application_jalvelio() As Integer

            Get
                Return Me._Code_application_jalvelio
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Code_application_jalvelio, value) = False Then
                    Me._Code_application_jalvelio = value
                    OnPropertyChanged("Code_application_jalvelio")
                End If
            End Set

        End Property

        <Column(Storage:="_Nom")> _
        Public Property Nom() As String

            Get
                Return Me._Nom
            End Get
            Set(ByVal value As String)
                If IsEquals(Me._Nom, value) = False Then
                    Me._Nom = value
                    Me.OnPropertyChanged("Nom")
                End If
            End Set

        End Property

        ''' <summary>
        ''' CanBeNull:=False declares the column non-nullable. An instance whose order was never set
        ''' carries the Integer default of 0.
        ''' </summary>
        <Column(Storage:="_Ordre_affichage", CanBeNull:=False)> _
        Public Property Ordre_affichage() As Integer

            Get
                Return Me._Ordre_affichage
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Ordre_affichage, value) = False Then
                    Me._Ordre_affichage = value
                    Me.OnPropertyChanged("Ordre_affichage")
                End If

            End Set

        End Property

        Public ReadOnly Property NomTraduction() As String
            Get
                ' The empty string marks "not yet looked up". A lookup that returns "" is repeated
                ' on every read, and a cached name is not refreshed if Code_evremex_base
                ' changes later.
                If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_evremex_base, "EVREMEX_BASE")
                Return _NomTraduction
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other mapped properties, Statut assigns unconditionally and raises no
        ''' PropertyChanged, so bound views are not told of changes. Nothing is an accepted value.
        ''' </summary>
        <Column(Storage:="_Statut")> _
        Public Property Statut() As System.Nullable(Of Byte)
            Get
                Return Me._Statut
            End Get
            Set(ByVal value As System.Nullable(Of Byte))
                Me._Statut = value
            End Set
        End Property

#End Region

#Region "FUNCTIONS"

        ''' <summary>
        ''' MemberwiseClone makes a shallow copy that includes the cached _NomTraduction. The
        ''' PropertyChanged backing delegate is copied too, so handlers attached to the original
        ''' also receive the clone's notifications.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone
        End Function

#End Region

    End Class
End Namespace
