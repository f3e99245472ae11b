''' <summary>
''' Maps the PARAMETRE_EPUISETTE table.
''' </summary>
<Table(Name:="PARAMETRE_EPUISETTE")>
Public Class ParametreEpuisette
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_epuisette As Integer

    <Column(Storage:="_Code_epuisette", IsPrimaryKey:=True)>
    Public Property Code_epuisette() As Integer
        Get
            Return _Code_epuisette
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_epuisette, value) Then
                _Code_epuisette = value
                OnPropertyChanged("Code_epuisette")
            End If
        End Set
    End Property

    Private _Code_parametre As Integer

    ''' <summary>
    ''' One of four primary-key columns, with Code_epuisette, Code_user and Code_region_user. It
    ''' also decides which criterion SetCritere reads.
    ''' </summary>
    <Column(Storage:="_Code_parametre", IsPrimaryKey:=True)>
    Public Property Code_parametre() As Integer
        Get
            Return _Code_parametre
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_parametre, value) Then
                _Code_parametre = value
                OnPropertyChanged("Code_parametre")
            End If
        End Set
    End Property

    Private _Code_user As Integer

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    Private _Valeur As Nullable(Of Single)

    <Column(Storage:="_Valeur", CanBeNull:=True)>
    Public Property Valeur() As Nullable(Of Single)
        Get
            Return _Valeur
        End Get
        Set(ByVal value As Nullable(Of Single))
            ' Notifies only on change, so when SetCritere writes the value already stored, nothing
            ' is raised.
            If Not IsEquals(_Valeur, value) Then
                _Valeur = value
                OnPropertyChanged("Valeur")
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
            ' Stored as given, with no comparison and no PropertyChanged.
            _Statut = value
        End Set
    End Property

    Private _ParametreX As EntityRef(Of Parametre)

    <Association(Storage:="_ParametreX", ThisKey:="Code_parametre")>
    Public Property ParametreX() As Parametre
        Get
            Return _ParametreX.Entity
        End Get
        Set(ByVal value As Parametre)
            _ParametreX.Entity = value
            ' The key is written to the field directly, so it follows the referenced Parametre
            ' without notification. Assigning Nothing keeps the current key.
            If Not IsNothing(value) Then _Code_parametre = value.Code_parametre
        End Set
    End Property

    ''' <summary>
    ''' EstEnabled and ParametreTypeEpuisettes have no Column attribute, so they are not mapped.
    ''' CopyFrom still copies them because they are writable, and it shares the same
    ''' ParametreTypeEpuisette instance.
    ''' </summary>
    Public Property EstEnabled As Boolean

    Public Property ParametreTypeEpuisettes As ParametreTypeEpuisette

    ''' <summary>
    ''' Takes the value of the parameter from the ration's criterion of the same meaning (milk,
    ''' butterfat, protein, daily gain, and the economic ones). A parameter with no such criterion,
    ''' or a ration without it, keeps its value.
    ''' </summary>
    Public Sub SetCritere(ByVal codeCalcul As Integer)
        ' Starts as Nothing so that a Code_parametre matched by no Case leaves Valeur untouched.
        Dim valeurCritere As Single? = Nothing
        ' The first four cases read criteria through CalculCritereRepository and the last five
        ' read economic criteria through CalculCritereEconomiqueRepository. In each case
        ' codeCalcul selects the calculation whose criterion is read.
        Select Case Code_parametre
            Case CodesParametres.LaitBrut
                valeurCritere = CalculCritereRepository.GetValeurCritere(CodesCriteres.ProductionDeLait, codeCalcul)
            Case CodesParametres.TB
                valeurCritere = CalculCritereRepository.GetValeurCritere(CodesCriteres.TB, codeCalcul)
            Case CodesParametres.TP
                valeurCritere = CalculCritereRepository.GetValeurCritere(CodesCriteres.TP, codeCalcul)
            Case CodesParametres.GMQ
                valeurCritere = CalculCritereRepository.GetValeurCritere(CodesCriteres.GMQ, codeCalcul)
            Case CodesParametres.PrixDuLait
                valeurCritere = CalculCritereEconomiqueRepository.GetValeurCritere(CodesCriteresEconomiques.PrixLait, codeCalcul)
            Case CodesParametres.PoidsEntree
                valeurCritere = CalculCritereEconomiqueRepository.GetValeurCritere(CodesCriteresEconomiques.PoidsEntree, codeCalcul)
            Case CodesParametres.RendementCarcasse
                valeurCritere = CalculCritereEconomiqueRepository.GetValeurCritere(CodesCriteresEconomiques.Rendement, codeCalcul)
            Case CodesParametres.PoidsCarcasseObjectif
                valeurCritere = CalculCritereEconomiqueRepository.GetValeurCritere(CodesCriteresEconomiques.PoidsCarcasse, codeCalcul)
            Case CodesParametres.PrixDeVente
                valeurCritere = CalculCritereEconomiqueRepository.GetValeurCritere(CodesCriteresEconomiques.PrixVente, codeCalcul)
        End Select
        ' Only a value that is found replaces Valeur, and it goes through the setter. For TB, a
        ' criterion of 41.2 against a stored 40 sets 41.2 and raises PropertyChanged, while
        ' Nothing from the repository keeps 40.
        If valeurCritere.HasValue Then Valeur = valeurCritere
    End Sub

    ''' <summary>
    ''' Copies every writable property of origin, including the unmapped EstEnabled and
    ''' ParametreTypeEpuisettes. The ParametreX setter also rewrites _Code_parametre when origin
    ''' references a Parametre, a property whose copy throws is skipped, and a null origin changes
    ''' nothing.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As ParametreEpuisette)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

End Class
