' Maps a row of the PHASE table for LINQ to SQL as a SelectableItem whose Code is Code_phase. A
' translated name is fetched lazily through GestionDonnees.RenvoieNom and cached until Nom
' changes. CopyFrom copies properties by reflection, and Clone gives the copy its own Etat.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
<Table(Name:="PHASE")> _
Public Class Phase
    Inherits SelectableItem
    Public Sub New()

    End Sub
    Private _Code_phase As Integer
    <Column(Storage:="_Code_phase", IsPrimaryKey:=True)> _
    Public Property Code_phase() As Integer
        Get
            Return _Code_phase
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_phase, value) Then
                _Code_phase = value
                OnPropertyChanged("Code_phase")
            End If
        End Set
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
                ' Clearing the cache makes the next read of NomTraduction fetch the name again.
                _NomTraduction = ""
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property
    ''' <summary>
    ''' An empty string means the name has not been fetched yet. If RenvoieNom itself returns an
    ''' empty string, every read calls it again.
    ''' </summary>
    Private _NomTraduction As String = ""
    Public ReadOnly Property NomTraduction As String
        Get
            ' The lookup uses Code_phase together with the runtime type name in upper case.
            If _NomTraduction = "" Then _NomTraduction = GestionDonnees.RenvoieNom(Code_phase, UCase(Me.GetType.Name), "", "", "", False, True, False, "")
            Return _NomTraduction
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 for code 0 and 1 for any other code; for example, a Code_phase of 7 gives 1.
    ''' </summary>
    Public ReadOnly Property PhaseGenerique As Integer
        Get
            If _Code_phase = 0 Then
                Return 0
            Else : Return 1
            End If
        End Get
    End Property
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
    
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_phase
        End Get
    End Property
    Public Overloads Sub CopyFrom(ByRef origin As Phase)
        If Not IsNothing(origin) Then
            ' The loop walks the properties of the origin's runtime type, and each writable one
            ' goes through its setter, so copying Nom also resets the cached translation. Any
            ' property whose get or set throws is skipped silently.
            For Each prop In origin.GetType.GetProperties
                Try
                    If prop.CanWrite Then
                        prop.SetValue(Me, prop.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    Public Overrides Function Clone() As Object
        ' The copy gets the result of Etat.Clone rather than the original's Etat reference.
        Dim newItem = CType(MemberwiseClone(), Phase)
        newItem.Etat = CType(Etat.Clone, Etat)
        Return newItem
    End Function
End Class
