'-----------------------------------------------------
' Interface qui permet de simuler le comportement
' de la fonction de plafonnement
'-----------------------------------------------------
Interface IUflPlafonne
    ''' <summary>
    ''' Input and result are both Single, so capping works in single precision.
    ''' </summary>
    Function Plafonne(mstiValeur As Single) As Single
End Interface
