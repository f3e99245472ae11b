Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports System.Windows.Navigation
Imports System.Windows.Shapes

Partial Public Class Param_Produit
    Inherits System.Windows.Controls.Page
    Implements IDisposable


    Private ParentPage As Object
    Private rationEnCours As Ration
    Private _ecranEnCours As EtatEcran
    Private _visualisation As Boolean



    Private _nomFichierRecuperation As String

    '22/04/2021

    Private ViewModel As ProduitCommunViewModel

    '08/10/2018
    '16/10/2018

    Private disposedValue As Boolean

    ''' <summary>
    ''' The page holds nothing to free; Dispose only records that it ran, for the Using blocks that
    ''' open it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        disposedValue = True
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Event handlers for the page itself go through this WithEvents field, so they attach only
    ''' once the field holds an instance.
    ''' </summary>
    Friend WithEvents Page As Param_Produit
    Friend WithEvents txtbTitre As TextBlock
    Friend WithEvents LigneHaut As Rectangle
    Friend WithEvents LigneBas As Rectangle
    Friend WithEvents grdListe As Grid
    Friend WithEvents txtRecherche As TextBox
    Friend WithEvents chkObsolete As CheckBox
    Friend WithEvents stkObsolete As WrapPanel
    Friend WithEvents optProduitsEnCours As RadioButton
    Friend WithEvents optProduitsArchives As RadioButton
    Friend WithEvents optProduitsMatieres As RadioButton
    Friend WithEvents optProduitsMatieresArchives As RadioButton
    Friend WithEvents txtInconnu As TextBlock
    Friend WithEvents lvProduit As ListView
    Friend WithEvents grdFiche As Grid
    Friend WithEvents grdCopierDepuis As Grid
    Friend WithEvents cboCopieProduit As ComboBox
    Friend WithEvents btnCopierProduit As Button
    Friend WithEvents grdProduit As StackPanel
    Friend WithEvents stkNomProduit As Grid
    Friend WithEvents txtNom As TextBox
    Friend WithEvents lblasterisqueNom As TextBlock
    Friend WithEvents stkRappelNom As Grid
    Friend WithEvents stkNomRation As Grid
    Friend WithEvents txtNomRation As TextBox
    Friend WithEvents chkDesactif As CheckBox
    Friend WithEvents grdEleveur As Grid
    Friend WithEvents cboEleveur As ComboBox
    Friend WithEvents lblasterisqueEleveur As TextBlock
    Friend WithEvents btnAjouterEleveur As Button
    Friend WithEvents btnEleveurCommun As Button
    Friend WithEvents cboCategorie As ComboBox
    Friend WithEvents lblasterisqueCategorie As TextBlock
    Friend WithEvents btnAjouterCategorie As Button
    Friend WithEvents btnParamMineraux As Button
    Friend WithEvents grdMarque As Grid
    Friend WithEvents cboMarque As ComboBox
    Friend WithEvents lblasterisqueCategorie1 As TextBlock
    Friend WithEvents grdPrix As Grid
    Friend WithEvents txtPrix As TextBox
    Friend WithEvents optMS As RadioButton
    Friend WithEvents optMB As RadioButton
    Friend WithEvents grdIngestibilite As Grid
    Friend WithEvents cboIngestibilite As ComboBox
    Friend WithEvents txtCommentaire As TextBox
    Friend WithEvents chkCultivable As CheckBox
    Friend WithEvents grdCodeFormulation As Grid
    Friend WithEvents txtCodeFormulation As TextBox
    Friend WithEvents grdMiniIncorporation As Grid
    Friend WithEvents txtMiniIncorporation As TextBox
    Friend WithEvents grdCompose As Grid
    Friend WithEvents chkMyriade As CheckBox
    Friend WithEvents chkCompose As CheckBox
    Friend WithEvents btnComposition As Button
    Friend WithEvents btnPrix As Button
    Friend WithEvents btnDosages As Button
    Friend WithEvents grdSurtaxe As Grid
    Friend WithEvents txtMarge As TextBox
    Friend WithEvents txtOrigine As TextBox
    Friend WithEvents grdOrigine As StackPanel
    Friend WithEvents lblProduitOrigine As TextBlock
    Friend WithEvents btnDetacher As Button
    Friend WithEvents grdCodeGescom As Grid
    Friend WithEvents txtCodeGescom As TextBox
    Friend WithEvents grdMelange As Grid
    Friend WithEvents chkMineralCarte As CheckBox
    Friend WithEvents chkIndisponible As CheckBox
    Friend WithEvents grdMineral As Grid
    Friend WithEvents txtPosologie As TextBox
    Friend WithEvents grdCopierProduit As Grid
    Friend WithEvents btnCopierProduitEleveur As Button
    Friend WithEvents dgNutriments As DataGrid
    Friend WithEvents txtNutriment As DataGridTextColumn
    Friend WithEvents ColMS As DataGridTemplateColumn
    Friend WithEvents txtValeur As DataGridTextColumn
    Friend WithEvents txtUnite As DataGridTextColumn
    ''' <summary>
    ''' Three separate BandeauButtons instances exist (main, recovery, lock). A Handles clause must
    ''' name the right field, or the handler reacts to the wrong banner.
    ''' </summary>
    Friend WithEvents ucBandeauButtons As BandeauButtons
    Friend WithEvents UnenabledBorder As Border
    Friend WithEvents optCopieProduitExistant As CopieProduitExistant
    Friend WithEvents BorderRecuperation As Border
    Friend WithEvents lvRecuperation As ListView
    Friend WithEvents ucBandeauButtonsRecuperation As BandeauButtons
    Friend WithEvents BorderVerrou As Border
    Friend WithEvents ucBandeauButtonsVerrou As BandeauButtons
    Friend WithEvents tabcrtlVerrou As TabControl
    Friend WithEvents tabCalculs As TabItem
    Friend WithEvents grdFiche1 As Grid
    Friend WithEvents dgCalculs As DataGrid
    Friend WithEvents tabITK As TabItem
    Friend WithEvents grdFiche1_Copy As Grid
    Friend WithEvents dgITK As DataGrid
    Friend WithEvents tabEpuisettes As TabItem
    Friend WithEvents grdFiche1_Copy1 As Grid
    Friend WithEvents dgEpuisette As DataGrid
    Friend WithEvents BorderEnvoieProduit As Border
    Friend WithEvents optEnvoieProduit As EnvoieProduit
    Friend WithEvents BorderParametresMineraux As Border
    Friend WithEvents ucParametresMineraux As ParametresMineraux

End Class
