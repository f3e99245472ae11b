' Maps one EVREMEX_CONDITIONNEMENT row for LINQ to SQL and publishes edits through
' INotifyPropertyChanged for data binding. Code_evremex_conditionnement and
' Code_application_jalvelio form the composite primary key. Each mapped setter except Statut
' stores its value only when IsEquals reports a change, then raises PropertyChanged with the
' property name. NomTraduction is unmapped and caches a RenvoieNom lookup keyed on
' Code_evremex_conditionnement.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel

Namespace Evremex.DAO
    <Table(Name:="EVREMEX_CONDITIONNEMENT")> _
    Public Class EvremexConditionnement
        Implements INotifyPropertyChanged, ICloneable

#Region "VARIABLES"

        Private _Code_evremex_conditionnement As Integer
        Private _Code_application_jalvelio As Integer
        Private _Nom As String
        Private _Nom_impression As String
        Private _Volume As String
        ''' <summary>
        ''' Defaults to False, whereas EvremexBaseRegional starts Affiche at True. A newly
        ''' constructed instance here is therefore not displayed until Affiche is set.
        ''' </summary>
        Private _Affiche As Boolean
        Private _NomTraduction As String = ""
        Private _Statut As System.Nullable(Of Byte)

#End Region

#Region "EVENTS"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "METHODES"

        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

#Region "PROPRIETES"

        ''' <summary>
        ''' Loading from the database writes through Storage into the field, so no PropertyChanged
        ''' fires while rows are materialized.
        ''' </summary>
        <Column(Storage:="_Code_evremex_conditionnement", IsPrimaryKey:=True)> _
        Public Property Code_evremex_conditionnement() As Integer

            Get
                Return Me._Code_evremex_conditionnement
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Code_evremex_conditionnement, value) = False Then
                    Me._Code_evremex_conditionnement = value
                    Me.OnPropertyChanged("Code_evremex_conditionnement")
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
                    Me.OnPropertyChanged("Code_application_jalvelio")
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
        ''' Nom_impression is a column separate from Nom. Changing one does not update the other or
        ''' the cached NomTraduction.
        ''' </summary>
        <Column(Storage:="_Nom_impression")> _
        Public Property Nom_impression() As String

            Get
                Return Me._Nom_impression
            End Get
            Set(ByVal value As String)
                If IsEquals(Me._Nom_impression, value) = False Then
                    Me._Nom_impression = value
                    Me.OnPropertyChanged("Nom_impression")
                End If
            End Set

        End Property

        ''' <summary>
        ''' Volume is held as text, so no numeric format or range is enforced here. Any string,
        ''' Nothing included, is stored as given.
        ''' </summary>
        <Column(Storage:="_Volume")> _
        Public Property Volume() As String

            Get
                Return Me._Volume
            End Get
            Set(ByVal value As String)
                If IsEquals(Me._Volume, value) = False Then
                    Me._Volume = value
                    Me.OnPropertyChanged("Volume")
                End If
            End Set

        End Property

        <Column(Storage:="_Affiche", CanBeNull:=False)> _
        Public Property Affiche() As Boolean

            Get
                Return Me._Affiche
            End Get
            Set(ByVal value As Boolean)
                If IsEquals(Me._Affiche, value) = False Then
                    Me._Affiche = value
                    Me.OnPropertyChanged("Affiche")
                End If
            End Set

        End Property

        Public ReadOnly Property NomTraduction() As String
            Get
                ' The empty string marks "not looked up". A lookup returning "" is retried on
                ' every read. Once cached, the name is not refreshed if
                ' Code_evremex_conditionnement changes.
                If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Me.Code_evremex_conditionnement, "EVREMEX_CONDITIONNEMENT")
                Return _NomTraduction
            End Get
        End Property


        <Column(Storage:="_Statut")> _
        Public Property Statut() As System.Nullable(Of Byte)
            Get
                Return Me._Statut
            End Get
            Set(ByVal value As System.Nullable(Of Byte))
                ' Assigns without a change check or PropertyChanged, unlike the other mapped
                ' setters. Nothing is allowed.
                Me._Statut = value
            End Set
        End Property

#End Region

#Region "FUNCTIONS"

        ''' <summary>
        ''' MemberwiseClone gives a shallow copy, so string fields and the cached _NomTraduction
        ''' carry over. The PropertyChanged delegate is copied as well, so handlers on the original
        ''' also hear the clone's changes.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone
        End Function

#End Region

    End Class
End Namespace
