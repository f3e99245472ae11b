' Integer-backed languages numbered from francais=0 up to turc=4 by declaration order.
Namespace Services
Public Enum Langue As Integer
    francais
    anglais
    espagnol
    italien
    turc
End Enum
End Namespace
