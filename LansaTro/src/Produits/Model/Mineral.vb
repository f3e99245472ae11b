' Two property bags for mineral settings, with no logic. The first holds availability and display
' flags, decimal count, dosage and incorporation values. The second holds an Evremex flag with
' formula and base codes.
Namespace Produits.Model
Public Class MineralMAC
    Public Property BaseCDC As Boolean
    Public Property MineralCarteMP As Boolean
    Public Property Indisponible As Boolean
    Public Property Contraint As Boolean
    Public Property NbDecimals As Integer
    Public Property Posologie As Single
    Public Property Affiche As Boolean
    Public Property ConseilIncorporation As String
    Public Property MiniIncorporation As Single
End Class

Public Class MineralEvremex1
    Public Property MineralEvremex As Boolean
    Public Property CodeEvremexFormule As Integer
    Public Property CodeEvremexBase As Integer
End Class


End Namespace
