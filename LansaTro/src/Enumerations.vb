''' <summary>
''' Enums the screens and calculations share. Where a value is compared with a code read from the
''' base, it takes that code, written as a number because CodesIndicateurs, CodesRaces, CodesTypesTables
''' and CodesNutriments stand in both Declarations and EnumsApplication.
''' </summary>
Public Enum ActionSuppressionEnum
    Archiver
    Recuperer
    Supprimer
End Enum

''' <summary>Screens of the farmer page; the button bar shows its buttons by screen.</summary>
Public Enum EcranEleveur
    EcranListe
    EcranFicheVide
    EcranFicheEleveur
    EcranFicheProduction
    EcranAtelierParametre
    EcranAtelierCriteres
    EcranAtelierCalcul
    EcranAtelierITK
    EcranAtelierEpuisette
    EcranAtelierEvremex
    EcranCalcul
End Enum

''' <summary>
''' Indicators by their Code_indicateur. Those with no code in CodesIndicateurs take numbers after
''' the last one.
''' </summary>
Public Enum TypeIndicateur
    ProductionPermise = 8
    PuissanceToni = 11
    PerformancePrevueGMQVoCVeau = 13
    Verilait = 15
    ECMMSI = 16
    PotentielColostraux = 18
    BilletDeBanque = 27
    VariationMasseOvocytes = 53
    VariationPoidsPoulardes
    TubercColub
    ComparatifPerformanceLapin
    PerformancePrevuePorcVif
    ReliquatDigestion
End Enum

''' <summary>Codes of the Parcours breeding criterion (1 none, 2 easy, 3 hilly).</summary>
Public Enum TypeParcours
    AuxNiveaux = 1
    Moyen = 2
    Developpe = 3
End Enum

''' <summary>
''' Meat breeds of the growth needs. Limousine and Blonde d'Aquitaine keep their CodesRaces
''' numbers; the others follow the last of CodesRaces.
''' </summary>
Public Enum CodeRace
    LIMOUSINE = 10
    BLONDE_D_AQUITAINE = 15
    BERRICHON_DU_CHER = 36
    GASCONNE
    LANDAISE
    PARTHENAISE
End Enum

Public Class DatabaseEnum
    Public Enum EnumStatutReference As Byte
        Actif = 1
        Inactif = 2
    End Enum
End Class

''' <summary>An archived calculation is a modified row, to be sent again (Declarations.STATUT_MODIFICATION, 2).</summary>
Public Class Enumerations
    Public Enum StatutCalcul As Byte
        Archivé = 2
    End Enum
End Class

Public Class CommonEnum
    Public Enum TypeTableDefinition
        Region = 3
    End Enum
End Class

''' <summary>TABLES_NON_VIDEES holds the farmer's own tables, emptied for every user.</summary>
Public Enum TypeMAJEnum
    TABLES_NON_VIDEES = 4
End Enum

Public Enum BiblioNutrimentsEnum
    Matieres_azotees_totales = 73
    Amidon = 130
    Cellulose = 5
    RDT_Pdig_sur_NDF_cellulase = 132
End Enum
