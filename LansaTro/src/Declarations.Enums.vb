''' <summary>
''' Statuses, switches and the mineral module of Declarations that its callers name as Declarations members. The
''' status values are the ones the tables store: 1 created or to be sent, 2 modified, 3 deleted.
''' </summary>
Partial Public Module Declarations

    ''' <summary>False on a user's machine, so mail goes to its real address and backups run.</summary>
    Public Const POSTE_DEVELOPPEUR As Boolean = False

    Public Const STATUT_LOCAL_SUPPRIME As Byte = 3

    ''' <summary>A reference row written by a start-up check is stored as created, like any new row.</summary>
    Public Const STATUT_STANDARD As Byte = STATUT_CREATION

    ''' <summary>
    ''' The mineral module in use, set by CDCMineralHelper.SetModuleRegional: 1 Evremex, 7 mineral
    ''' to order, 8 options stacking.
    ''' </summary>
    Public CODE_MODULE_MINERAL As Integer

    ''' <summary>When set, the site is written and read over HTTPS rather than FTP.</summary>
    Public Ecriture_HTTP As Boolean

    Public Enum StatutEnregistrement As Byte
        Ajoute = 1
        ATransferer = 1
        AModifier = 2
        Supprime = 3
    End Enum

    Public Enum StatutDB As Byte
        CreateOnClient = 1
        ModifyOnClient = 2
        DeleteOnClient = 3
    End Enum


    ''' <summary>Publication of the 2022 EvreMex specification (see CDCEvremex.Disponible).</summary>
    Public PUBLICATION_CDC_EVREMEX_2022 As CDCEvremex = New CDCEvremex()

    ''' <summary>Publication of the options stacking specification (see CDCEmpilementOptions.Disponible).</summary>
    Public PUBLICATION_CDC_Empilement As CDCEmpilementOptions = New CDCEmpilementOptions()

End Module
