' Six change kinds numbered 0 to 5; Atelier is the unassigned value.
Namespace Evremex.Model
Public Enum TypeChangement
    Atelier = 0
    Base = 1
    Volume = 2
    Mix1 = 3
    Mix2 = 4
    Mix3 = 5

End Enum
End Namespace
