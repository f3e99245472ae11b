' A LINQ to SQL entity mapped to the ACTION_CALCUL_APPLICATION_JALVELIO table, whose two key
' setters store a value and raise OnPropertyChanged only when IsEquals reports a difference.
' Statut is stored without any check or notification. The ActionCalculX association keeps
' Code_action_calcul in step with the related action whenever a non-null one is assigned.
Option Strict On
Option Explicit On 
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

''' <summary>
''' Link table between calculation actions and Jalvelio applications; the two codes form a composite
''' key, so each pair occurs at most once.
''' </summary>
<Table(Name:="ACTION_CALCUL_APPLICATION_JALVELIO")> _
Public Class ActionCalculApplicationJalvelio
    Inherits BaseModeleParametrage

#Region "Propriétés"
    Private _Code_action_calcul As Integer
    <Column(Storage:="_Code_action_calcul", IsPrimaryKey:=True)> _
    Public Property Code_action_calcul() As Integer
        Get
            Return _Code_action_calcul
        End Get
        Set(ByVal value As Integer)
            ' Assigning the value already held stores nothing and raises no PropertyChanged.
            If Not IsEquals(_Code_action_calcul, value) Then
                _Code_action_calcul = value
                OnPropertyChanged("Code_action_calcul")
            End If
        End Set
    End Property

    Private _Code_application_jalvelio As Integer
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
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

    Private _Statut As Nullable(Of Byte)
    <Column(Storage:="_Statut")> _
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the key setters, there is no change check and no PropertyChanged
            ' notification.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' The EntityRef is resolved through Code_action_calcul, given as ThisKey.
    ''' </summary>
    Private _ActionCalculX As EntityRef(Of ActionCalcul)
    <Association(Storage:="_ActionCalculX", ThisKey:="Code_action_calcul")> _
    Public Property ActionCalculX() As ActionCalcul
        Get
            Return _ActionCalculX.Entity
        End Get
        Set(ByVal value As ActionCalcul)
            ' A non-null action copies its code into the key through the property setter, so a row
            ' with code 3 given an action with code 7 ends up with code 7 and one notification.
            ' Assigning Nothing clears the entity but leaves the code unchanged.
            If Not IsNothing(value) Then
                Code_action_calcul = value.Code_action_calcul
            End If
            _ActionCalculX.Entity = value
        End Set
    End Property
#End Region

End Class
