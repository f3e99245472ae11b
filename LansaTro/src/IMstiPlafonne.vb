''' <summary>Caps the total dry matter intake (MSTI) of a need calculation, or not.</summary>
Public Interface IMstiPlafonne
    Function Plafonne(ByVal mstiValeur As Single) As Single
End Interface
