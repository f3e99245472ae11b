''' <summary>
''' Four values numbered 0 to 3, so an unset value reads PDINPDIE.
''' </summary>
Public Enum SystemeProteique
    PDINPDIE
    PMS
    MAT
    MAEff
End Enum
