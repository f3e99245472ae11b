''' <summary>
''' One line of the rationing table: a name and one value per weight column (Valeur1 to Valeur5,
''' with a colour each), the quantity in the mix, and the group of lines it belongs to (1 gain and
''' intake, 2 nutrients, 3 products, 4 totals) with the group's open state.
''' </summary>
Public Class BilanRationnement

    Public Const NOMBRE_COLONNES As Integer = 5

    Public Property Groupe As Integer
    Public Property Expanded As Boolean
    Public Property Nom As String
    Public Property QuantiteMelange As Single
    Public Property IsEnabled As Boolean
    Public Property Valeur1 As Nullable(Of Single)
    Public Property Valeur2 As Nullable(Of Single)
    Public Property Valeur3 As Nullable(Of Single)
    Public Property Valeur4 As Nullable(Of Single)
    Public Property Valeur5 As Nullable(Of Single)
    ''' <summary>The colour of each value column, by the column's index.</summary>
    Public Property ListeCouleurs As New List(Of String)(Enumerable.Repeat("Black", NOMBRE_COLONNES))

    Public Sub New()
    End Sub

    Public Sub New(ByVal groupe As Integer, ByVal expanded As Boolean, ByVal nom As String)
        Me.Groupe = groupe
        Me.Expanded = expanded
        Me.Nom = nom
    End Sub
End Class
