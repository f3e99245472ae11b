' Maps rows of the ACTION_CALCUL_PRODUCTION table through LINQ to SQL, linking a calculation
' action to a production by a two-column primary key. The key setters raise change notification
' only when the value actually differs. The association setters copy the related entity's key into
' the matching key column before storing the entity reference.
Imports System.Data.Linq.Mapping
Imports System.Data.Linq

<Table(Name:="ACTION_CALCUL_PRODUCTION")> _
Public Class ActionCalculProduction
    Inherits BaseModeleParametrage

    Dim _Code_action_calcul As Integer
    <Column(Storage:="_Code_action_calcul", IsPrimaryKey:=True)> _
    Public Property Code_action_calcul() As Integer
        Get
            Return Me._Code_action_calcul
        End Get
        Set(value As Integer)
            ' The equality check means assigning the current value raises no Code_action_calcul
            ' notification.
            If Not (FunctionsApplication.IsEquals(Me._Code_action_calcul, value)) Then
                Me._Code_action_calcul = value
                Me.OnPropertyChanged("Code_action_calcul")
            End If
        End Set
    End Property


    Dim _Code_production As Integer
    <Column(Storage:="_Code_production", IsPrimaryKey:=True)> _
    Public Property Code_production() As Integer
        Get
            Return Me._Code_production
        End Get
        Set(value As Integer)
            If Not (FunctionsApplication.IsEquals(Me._Code_production, value)) Then
                Me._Code_production = value
                Me.OnPropertyChanged("Code_production")

            End If
        End Set
    End Property

    Dim _Statut As Nullable(Of Byte)
    <Column(Storage:="_Statut")> _
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(value As Nullable(Of Byte))
            ' Assigning Statut neither compares values nor raises a notification.
            Me._Statut = value
        End Set
    End Property

    Private _ActionCalculX As EntityRef(Of ActionCalcul)
    <Association(Storage:="_ActionCalculX", ThisKey:="Code_action_calcul")> _
    Public Property ActionCalculX() As ActionCalcul
        Get
            Return Me._ActionCalculX.Entity
        End Get
        Set(value As ActionCalcul)
            ' Assigning Nothing clears the reference but leaves Code_action_calcul unchanged; a
            ' non-null value goes through the property, so a differing key raises notification.
            If Not (IsNothing(value)) Then
                Code_action_calcul = value.Code_action_calcul
            End If
            Me._ActionCalculX.Entity = value
        End Set
    End Property

    Private _ProductionX As EntityRef(Of Production)
    <Association(Storage:="_ProductionX", ThisKey:="Code_production")> _
    Public Property ProductionX() As Production
        Get
            Return Me._ProductionX.Entity
        End Get
        Set(value As Production)
            If Not (IsNothing(value)) Then
                ' Writes the field directly, so unlike ActionCalculX no Code_production
                ' notification is raised.
                _Code_production = value.Code_production
            End If
            Me._ProductionX.Entity = value
        End Set
    End Property

    ''' <summary>
    ''' Etat has no Column attribute, so it is not mapped; each instance starts with a new Etat.
    ''' </summary>
    Private _etat As New Etat()

    Public Property Etat As Etat
        Get
            Return Me._etat
        End Get
        Set(ByVal value As Etat)
            Me._etat = value
        End Set
    End Property
End Class
