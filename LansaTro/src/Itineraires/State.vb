' Three states, Creation, Modification and Clone, valued 0, 1 and 2 by declaration order.
Namespace Itineraires
Public Enum State
    Creation
    Modification
    Clone
End Enum
End Namespace
