' Declares the CalculRation page's Lornenia-suffixed controls as Friend WithEvents fields, so
' Handles clauses in the class can bind to their events.
Imports System.Windows.Controls
Imports LansaTro.Produit

Partial Public Class CalculRation
    Inherits Page

#Region "Properties"

    ''' <summary>
    ''' Nine fields share the CamembertLornenia type, so events handled on one of them apply to the
    ''' others through the same member names.
    ''' </summary>
    Friend WithEvents ucGLRumLornenia As CamembertLornenia
    Friend WithEvents ucGLPassLornenia As CamembertLornenia
    Friend WithEvents ucLysDiLornenia As CamembertLornenia
    Friend WithEvents ucMetDiLornenia As CamembertLornenia
    Friend WithEvents ucMAFlashLornenia As CamembertLornenia
    Friend WithEvents ucMARumLornenia As CamembertLornenia
    Friend WithEvents ucMAPassLornenia As CamembertLornenia
    Friend WithEvents ucMGRumLornenia As CamembertLornenia
    Friend WithEvents ucMGPassLornenia As CamembertLornenia
    ''' <summary>
    ''' These three use Camembert instead of CamembertLornenia, so their handlers must match
    ''' Camembert's events.
    ''' </summary>
    Friend WithEvents ucSynchroRuminaleLornenia As Camembert
    Friend WithEvents ucRisqueAcidogeneLornenia As Camembert
    Friend WithEvents ucBACALornenia As Camembert
    Friend WithEvents btnDetailRationLornenia As btnDetailRation
    Friend WithEvents btnCristalSystemLornenia As btnCristalSystem
    Friend WithEvents btnRationAlternativeLornenia As btnRationAlternative
    ''' <summary>
    ''' Grid and Image resolve through the System.Windows.Controls import.
    ''' </summary>
    Friend WithEvents grdEtape9Lornenia As Grid
    Friend WithEvents imgBandeauBasLornenia As Image
#End Region

End Class
