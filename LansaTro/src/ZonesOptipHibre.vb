''' <summary>
''' Numbering starts at 1, giving zoneRouge=1, zoneOrange=2, zoneVerte=3; zero matches no member.
''' </summary>
Public Enum ZonesOptipHibre
    zoneRouge = 1
    zoneOrange
    zoneVerte
End Enum
