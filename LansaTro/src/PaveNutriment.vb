''' <summary>
''' Maps the PAVE_NUTRIMENT table.
''' </summary>
<Table(Name:="PAVE_NUTRIMENT")>
Public Class PaveNutriment
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Listeners receive PropertyChanged from the key and display-order setters below, with the
    ''' changed property's name as the argument.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Code_nutriment and Code_pave together form the primary key, so each nutrient appears at most
    ''' once per pave.
    ''' </summary>
    Private _Code_nutriment As Integer

    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
    Public Property Code_nutriment() As Integer
        Get
            Return _Code_nutriment
        End Get
        Set(ByVal value As Integer)
            ' The event fires only when IsEquals reports a different value, so assigning the value
            ' already held raises nothing.
            If Not IsEquals(_Code_nutriment, value) Then
                _Code_nutriment = value
                OnPropertyChanged("Code_nutriment")
            End If
        End Set
    End Property

    Private _Code_pave As Integer

    <Column(Storage:="_Code_pave", IsPrimaryKey:=True)>
    Public Property Code_pave() As Integer
        Get
            Return _Code_pave
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_pave, value) Then
                _Code_pave = value
                OnPropertyChanged("Code_pave")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Ordre_affichage is a plain Integer, unlike the nullable order in ParametresNutriment, so a
    ''' row always has an order and an unset one reads 0.
    ''' </summary>
    Private _Ordre_affichage As Integer

    <Column(Storage:="_Ordre_affichage")>
    Public Property Ordre_affichage() As Integer
        Get
            Return _Ordre_affichage
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Ordre_affichage, value) Then
                _Ordre_affichage = value
                OnPropertyChanged("Ordre_affichage")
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
            ' Statut is stored with no equality check and without raising PropertyChanged.
            _Statut = value
        End Set
    End Property

End Class
