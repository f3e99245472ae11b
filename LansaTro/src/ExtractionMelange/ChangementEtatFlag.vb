' A two-state flag; PasDeChangement is 0, so it is the unassigned value.
Namespace ExtractionMelangeVue
Public Enum ChangementEtatFlag
    ChangementEnCours = 1
    PasDeChangement = 0
End Enum
End Namespace
