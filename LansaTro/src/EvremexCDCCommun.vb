''' <summary>
''' What the specifications (CDC) of every level share: their key, name and flags, their nutrient
''' limits, productions and chosen raw materials, and their check before saving. Valide asks for a name, then the level's own checks.
''' </summary>
Public MustInherit Class EvremexCDCCommun
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event ElementChanged()

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Sub OnElementChanged()
        RaiseEvent ElementChanged()
    End Sub

    Public MustOverride Property Code_evremex_CDC() As Integer
    Public MustOverride Property Nom() As String
    Public MustOverride Property CDC_ration() As Boolean
    Public MustOverride Property Affiche() As Boolean
    Public MustOverride Property Statut() As Nullable(Of Byte)
    Friend MustOverride ReadOnly Property GetNomTableBase() As String

    Public Property ListeNutriments As List(Of EvremexCDCNutrimentCommun)
    Public Property ListeProductions As List(Of Production)
    Public Property ListeProduitChoisi As List(Of EvremexCDCRegionalProduitRegional)
    Public Property ListeAllProduits As List(Of EvremexCDCRegionalProduitRegional)

    ''' <summary>An element that already has its code is saved as a modification.</summary>
    Public ReadOnly Property IsModification() As Boolean
        Get
            Return Code_evremex_CDC <> 0
        End Get
    End Property

    ''' <summary>Gives a new element the next code of its table.</summary>
    Public Sub SetCodeCDC()
        Code_evremex_CDC = CInt(GestionDonnees.NewCode(GetNomTableBase))
    End Sub

    Friend Function Valide(ByVal horsration As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(Nom) Then
            MsgBox(Traduire("Vous devez indiquer le nom de ce cahier des charges !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If
        Return ValideCommun(horsration) AndAlso ValideParEntity(horsration)
    End Function

    Friend Overridable Function ValideCommun(ByVal horsration As Boolean) As Boolean
        Return True
    End Function

    Friend Overridable Function ValideParEntity(ByVal horsration As Boolean) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' No nutrient may have its minimum above its maximum; the first one that does is named to the
    ''' user. A missing limit sets none.
    ''' </summary>
    Protected Function ValiderListes() As Boolean
        If IsNothing(ListeNutriments) Then Return True
        For Each n In ListeNutriments
            If n.Mini > n.Maxi Then
                MsgBox(n.NutrimentX.Nom & " : " & Traduire("La valeur mini ne peut être supérieur à valeur maxi !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        Next
        Return True
    End Function
End Class
