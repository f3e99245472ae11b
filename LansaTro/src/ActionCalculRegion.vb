' Maps one row of the ACTION_CALCUL_REGION table through LINQ to SQL attributes, tying a
' production code, a calculation action code and a region code to an inactive flag and a status
' byte. The Column attributes name private fields as Storage, so loading reads and writes those
' fields directly without going through the setters. The three codes and Inactif raise a change
' notification through OnPropertyChanged only when FunctionsApplication.IsEquals reports a
' different value.
Imports System.Data.Linq.Mapping

<Table(Name:="ACTION_CALCUL_REGION")> _
Public Class ActionCalculRegion
    Inherits BaseModeleParametrage

    Private _Code_production As Integer
    ''' <summary>
    ''' With the next two codes, this marks a composite primary key, so a row is identified only by
    ''' the production, action and region codes together.
    ''' </summary>
    <Column(Storage:="_Code_production", IsPrimaryKey:=True)>
    Public Property Code_production() As Integer
        Get
            Return Me._Code_production
        End Get
        Set(ByVal value As Integer)
            ' Equal values are skipped, so assigning 5 over a stored 5 raises no notification.
            If (Not FunctionsApplication.IsEquals(Me._Code_production, value)) Then
                Me._Code_production = value
                OnPropertyChanged("Code_production")
            End If
        End Set
    End Property

    Private _Code_action_calcul As Integer
    <Column(Storage:="_Code_action_calcul", IsPrimaryKey:=True)>
    Public Property Code_action_calcul() As Integer
        Get
            Return Me._Code_action_calcul
        End Get
        Set(ByVal value As Integer)
            If (Not FunctionsApplication.IsEquals(Me._Code_action_calcul, value)) Then
                Me._Code_action_calcul = value
                OnPropertyChanged("Code_action_calcul")
            End If
        End Set
    End Property

    Private _Code_region As Integer
    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return Me._Code_region
        End Get
        Set(ByVal value As Integer)
            If (Not FunctionsApplication.IsEquals(Me._Code_region, value)) Then
                Me._Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    ''' <summary>
    ''' New instances start as False instead of null; a database row with a null value can still
    ''' leave it null once loaded.
    ''' </summary>
    Private _Inactif As Nullable(Of Boolean) = False
    <Column(Storage:="_Inactif")>
    Public Property Inactif() As Nullable(Of Boolean)
        Get
            Return Me._Inactif
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not FunctionsApplication.IsEquals(Me._Inactif, value) Then
                Me._Inactif = value
                OnPropertyChanged("Inactif")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)
    <Column(Storage:="_Statut")>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(value As Nullable(Of Byte))
            Me._Statut = value
        End Set
    End Property

End Class
