''' <summary>
''' Maps the EVREMEX_PRESENTATION_REGIONAL table.
''' </summary>
<Table(Name:="EVREMEX_PRESENTATION_REGIONAL")>
Public Class EvremexPresentationRegional
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Every setter but Statut's raises this through OnPropertyChanged after a real change.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Event ElementChanged()

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        ' The argument-less ElementChanged is raised right after PropertyChanged, for listeners
        ' that only need to know the row was edited.
        RaiseEvent ElementChanged()
    End Sub

    Private _Code_evremex_presentation_regional As Integer

    ''' <summary>
    ''' This code and Code_region are the two IsPrimaryKey columns; Code_module_regional is mapped
    ''' without IsPrimaryKey, so changing it edits the row rather than naming a different one.
    ''' </summary>
    <Column(Storage:="_Code_evremex_presentation_regional", IsPrimaryKey:=True)>
    Public Property Code_evremex_presentation_regional() As Integer
        Get
            Return _Code_evremex_presentation_regional
        End Get
        Set(ByVal value As Integer)
            ' IsEquals guards the write, so setting the current value again neither stores nor
            ' notifies.
            If Not IsEquals(_Code_evremex_presentation_regional, value) Then
                _Code_evremex_presentation_regional = value
                OnPropertyChanged("Code_evremex_presentation_regional")
            End If
        End Set
    End Property

    Private _Code_module_regional As Integer

    <Column(Storage:="_Code_module_regional")>
    Public Property Code_module_regional() As Integer
        Get
            Return _Code_module_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_module_regional, value) Then
                _Code_module_regional = value
                OnPropertyChanged("Code_module_regional")
            End If
        End Set
    End Property

    Private _Code_region As Integer

    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    Private _Affiche As Boolean

    <Column(Storage:="_Affiche")>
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

    Private _Cout As Nullable(Of Single)

    <Column(Storage:="_Cout", CanBeNull:=True)>
    Public Property Cout() As Nullable(Of Single)
        Get
            Return _Cout
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Cout, value) Then
                _Cout = value
                OnPropertyChanged("Cout")
            End If
        End Set
    End Property

    Private _Nom As String

    <Column(Storage:="_Nom")>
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

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' No guard and no notification here: a Statut change is invisible to PropertyChanged
            ' and ElementChanged listeners.
            _Statut = value
        End Set
    End Property

    Public Sub CopyFrom(ByRef origin As EvremexPresentationRegional)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' Properties are read from origin's runtime type and written to Me; the empty
                    ' Catch lets the loop skip any property whose copy throws instead of aborting
                    ' the whole copy.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when every mapped column of obj holds the same value as this row.
    ''' </summary>
    Public Function EstEgal(ByRef obj As EvremexPresentationRegional) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' The comparison covers only ColumnAttribute properties, reading each from obj and Me;
            ' it stops at the first mismatch, and two Nothing values compare as equal.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    Public Sub SetCodePresentation()
        ' NewCode is asked for a code for this table name; the setter then raises the change
        ' events if the code differs from the current one.
        Code_evremex_presentation_regional = NewCode("EVREMEX_PRESENTATION_REGIONAL")
    End Sub

    ''' <summary>
    ''' Code 0 means no code has been assigned yet, see SetCodePresentation.
    ''' </summary>
    Public ReadOnly Property IsModification As Boolean
        Get
            Return Code_evremex_presentation_regional <> 0
        End Get
    End Property

    Public Function Valide() As Boolean
        ' The name is normalised and stored back before validation, so the caller's object keeps
        ' the normalised text even when False is returned.
        Nom = Trim(UCase(SansAccents(Nom)))
        If Nom = "" Then
            MsgBox(Traduire("Vous devez saisir un nom correct !"))
            Return False
        End If
        ' RenvoieCode searches this table for the normalised name; the string it returns is
        ' compared with this row's code as text.
        Dim codeTrouve As String = RenvoieCode(Nom, "EVREMEX_PRESENTATION_REGIONAL")
        ' Both sides of And are evaluated. A found code fails unless IsModification is True and it
        ' equals this row's code; for a new row with code 0, any found code means the name is
        ' taken.
        If codeTrouve <> "" And Not (IsModification And codeTrouve = Code_evremex_presentation_regional.ToString) Then
            MsgBox(Traduire("Ce nom est déjà pris!"))
            Return False
        End If
        Return True
    End Function

End Class
