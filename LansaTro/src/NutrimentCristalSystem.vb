''' <summary>
''' A nutrient of the ration's Cristal System curves (Ration.ListeNutrimentsCristalSystem).
''' </summary>
Public Class NutrimentCristalSystem
    Implements ICloneable

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class
