' Maps one ATELIER_MODULE_REGIONAL row for LINQ to SQL, linking a workshop code, a regional module
' code and an application code. All three integer columns are flagged as primary key, so a row is
' identified only by the full triple. The class holds no other data and raises no change
' notifications.
Imports System.Data.Linq.Mapping

Namespace Evremex.DAO
    <Table(Name:="ATELIER_MODULE_REGIONAL")> _
    Public Class AtelierModuleRegional

        Public Sub New()
        End Sub

#Region "VARIABLES"

        Private _Code_atelier As Integer
        Private _Code_module_regional As Integer
        Private _Code_application_jalvelio As Integer

#End Region

#Region "PROPRIETES"

        ''' <summary>
        ''' Storage names the private field, so LINQ to SQL reads and writes _Code_atelier directly
        ''' when loading rows and bypasses this setter.
        ''' </summary>
        <Column(Storage:="_Code_atelier", IsPrimaryKey:=True)> _
        Public Property Code_atelier() As Integer
            Get
                Return _Code_atelier
            End Get
            Set(ByVal value As Integer)
                ' Nothing follows the assignment, so when IsEquals reports a match the only effect
                ' is that no write happens. The other two setters follow the same pattern.
                If Not IsEquals(_Code_atelier, value) Then

                    _Code_atelier = value

                End If
            End Set
        End Property

        <Column(Storage:="_Code_module_regional", IsPrimaryKey:=True)> _
        Public Property Code_module_regional() As Integer
            Get
                Return Me._Code_module_regional
            End Get
            Set(ByVal value As Integer)
                If Not IsEquals(_Code_module_regional, value) Then

                    Me._Code_module_regional = value

                End If
            End Set
        End Property

        <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
        Public Property Code_application_jalvelio() As Integer
            Get
                Return Me._Code_application_jalvelio
            End Get
            Set(ByVal value As Integer)
                If Not IsEquals(_Code_application_jalvelio, value) Then

                    Me._Code_application_jalvelio = value

                End If
            End Set
        End Property

#End Region

    End Class
End Namespace
