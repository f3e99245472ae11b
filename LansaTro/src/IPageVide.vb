''' <summary>
''' The start page shown inside Accueil: each press on its banner is raised as one of these events.
''' </summary>
Public Interface IPageVide
    Event BtnEleveurClick()
    Event BtnProduitClick()
    Event BtnRationClick()
    Event BtnRoadBookClick()
    Event BtnEpuisetteClick()
    Event BtnEvremexClick()
    Event BtnExitClick()
    Event BtnGestionRationsClick()
    Event BtnChargementMelangeuseClick()
    Event BtnHistoriquesClick()
    Event BtnRationVideClick()
    Event BtnTransfertProduitClick()
    Event BtnProduitVideClick()
    Event BtnProduitRegionalClick()
    Event BtnProduitNationalClick()
    Event BtnProduitMondialClick()
    Event BtnMineralALaCarteClick()
End Interface
