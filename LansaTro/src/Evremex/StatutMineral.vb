Namespace Evremex

Public Enum StatutMineral
    ''' <summary>
    ''' Rien is 0, so any StatutMineral that is never set reads as Rien.
    ''' </summary>
    Rien = 0
    ''' <summary>
    ''' Le m?lange doit ?tre sauvegard?
    ''' </summary>
    ''' <remarks></remarks>
    MineralASauvegarder = 1
    ''' <summary>
    ''' Le m?lange doit ?tre supprim?
    ''' </summary>
    ''' <remarks></remarks>
    MineralASupprimer = 2
End Enum

End Namespace
