''' <summary>
''' One criterion of a farmer's production in the criteria grids: its reference value and limits,
''' the farmer's value (Valeur, with the value it had when loaded) and the kind of field that
''' edits it (box, list with its index, or tick).
''' </summary>
Public Class TableauCriteresProduction
    Implements INotifyPropertyChanged
    Implements ICloneable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property Code_critere As Integer
    Public Property Code_production As Integer
    Public Property Code_race As Integer
    Public Property Code_niveau As Integer
    Public Property Code_phase As Integer
    Public Property Code_type_ration As Integer
    Public Property NomTraduction As String
    Public Property Unite As String
    Public Property Valeur_ref As Nullable(Of Single)
    Public Property Valeur_min As Nullable(Of Single)
    Public Property Valeur_max As Nullable(Of Single)
    Public Property ValeurPrecedent As Nullable(Of Single)
    Public Property EstTextBox As Boolean
    Public Property EstComboBox As Boolean
    Public Property EstCheckBox As Boolean
    Public Property IndexComboBox As Integer
    Public Property IndexComboBoxReference As Integer
    Public Property IsEnabled As Boolean
    Public Property Etat As New Etat

    Private _valeur As Nullable(Of Single)
    Public Property Valeur As Nullable(Of Single)
        Get
            Return _valeur
        End Get
        Set(ByVal value As Nullable(Of Single))
            _valeur = value
            OnPropertyChanged("Valeur")
        End Set
    End Property

    ''' <summary>Same criterion with the same farmer's value (two missing values are equal).</summary>
    Public Function EstEgal(ByVal autre As TableauCriteresProduction) As Boolean
        If IsNothing(autre) Then Return False
        If autre.Code_critere <> Code_critere Then Return False
        If autre.Valeur.HasValue <> Valeur.HasValue Then Return False
        Return Not Valeur.HasValue OrElse autre.Valeur.Value = Valeur.Value
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copie As TableauCriteresProduction = CType(MemberwiseClone(), TableauCriteresProduction)
        copie.Etat = CType(Etat.Clone(), Etat)
        Return copie
    End Function
End Class
