''' <summary>
''' One line of the supplementation tables: the level (or the robot level with its days) and the
''' quantity of each of the three products at that level. Lines above the ration's maximum level
''' are hidden.
''' </summary>
Public Class TableauComplementation
    Public Property NiveauEnCours As NiveauCI
    Public Property NiveauRobotEnCours As NiveauCIRobotCalcul
    Public Property Quantite1 As Nullable(Of Single)
    Public Property Quantite2 As Nullable(Of Single)
    Public Property Quantite3 As Nullable(Of Single)
    Public Property Visible As Visibility = Visibility.Visible
End Class
