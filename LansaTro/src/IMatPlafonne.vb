''' <summary>Caps the total nitrogen matter (MAT) need of a calculation, or not.</summary>
Public Interface IMatPlafonne
    Function Plafonne(ByVal matValeur As Single) As Single
End Interface
