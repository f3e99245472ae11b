Option Strict On

''' <summary>
''' Values are implicit, so Galderex is 0 and the default, and Dospf is 1. Inserting a member above
''' Dospf changes its value.
''' </summary>
Public Enum TypeExport
    Galderex 'pour les exports EDE standards
    Dospf ' pour les exports EDE en dospf
    InGraind
End Enum
