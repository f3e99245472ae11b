' Maps rows of the LOGICIEL table to objects through LINQ to SQL, with one property per column: an
' integer key, a name and an optional byte status. Each setter stores the new value and raises
' PropertyChanged only when the value actually differs, so bound views and change tracking see
' real edits only.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports System.Data.Linq.SqlClient

<Global.System.Data.Linq.Mapping.TableAttribute(Name:="LOGICIEL")> _
Public Class Logiciel
    Implements Global.System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' The Storage field lets LINQ to SQL fill the private field directly when loading rows,
    ''' bypassing this setter and its notification.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Code_logiciel", IsPrimaryKey:=True)> _
    Public Property Code_logiciel() As Integer
        Get
            Return Me._Code_logiciel
        End Get
        Set(ByVal value As Integer)
            ' No event fires if FunctionsApplication.IsEquals reports the values as equal.
            If Not FunctionsApplication.IsEquals(Me._Code_logiciel, value) Then Me._Code_logiciel = value : Me.OnPropertyChanged("Code_logiciel")
        End Set
    End Property
    Private _Code_logiciel As Integer

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Nom")> _
    Public Property Nom() As String
        Get
            Return Me._Nom
        End Get
        Set(ByVal value As String)
            If Not FunctionsApplication.IsEquals(Me._Nom, value) Then Me._Nom = value : Me.OnPropertyChanged("Nom")
        End Set
    End Property
    Private _Nom As String

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Statut")> _
    Public Property Statut() As Global.System.Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Global.System.Nullable(Of Byte))
            ' Nullable.Equals treats two Nothing values as equal, so clearing an already empty
            ' status raises nothing.
            If Not Global.System.Nullable.Equals(Me._Statut, value) Then Me._Statut = value : Me.OnPropertyChanged("Statut")
        End Set
    End Property
    Private _Statut As Global.System.Nullable(Of Byte)

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed must match the property name exactly, or listeners will not match the
    ''' change.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
