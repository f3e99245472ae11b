' Holds the private per-instance state of a WPF page class, declared here for use by the rest of
' the partial class.
#Region "Imports"

Imports LansaTro.EleveurModel
Imports LansaTro.CalculsStocksModel

#End Region

Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page

#Region "Declarations"

    ''' <summary>
    ''' Uses the same EtatEcran type as ActionUtilisateur, so both hold values from one shared set
    ''' of screen states.
    ''' </summary>
    Dim EcranEnCours As Declarations.EtatEcran


    ''' <summary>
    ''' Action de l'utilisateur, edit ou lecture
    ''' </summary>
    ''' <remarks></remarks>
    Dim ActionUtilisateur As Declarations.EtatEcran

    ''' <summary>
    ''' Typed as Object, so any instance can be stored; using its members needs a cast or late
    ''' binding.
    ''' </summary>
    Dim ParentPage As Object

    Dim typePageAtelier As Declarations.EcranAtelier

    ''' <summary>
    ''' Holds 0 until first assigned, since Visual Basic initialises Integer fields to zero.
    ''' </summary>
    Dim intTypeEpuisetteSelectionne As Integer

#End Region

End Class
