Namespace Itineraires
Partial Public Class GenisseDElevage
    Inherits System.Windows.Controls.Page
    
    '''<summary>
    '''Window control.
    '''</summary>
    Friend WithEvents Window As Global.LansaTro.Itineraires.GenisseDElevage
    
    '''<summary>
    '''UnenabledBorder control.
    '''</summary>
    Friend WithEvents UnenabledBorder As Global.System.Windows.Controls.Border
    
    '''<summary>
    '''LayoutRootParametrage control.
    '''</summary>
    Friend WithEvents LayoutRootParametrage As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''lblLactMilieu control.
    '''</summary>
    Friend WithEvents lblLactMilieu As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''cbRation6MoisDebut control.
    '''</summary>
    Friend WithEvents cbRation6MoisDebut As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''stkCacheLact control.
    '''</summary>
    Friend WithEvents stkCacheLact As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''btnMilToDeb control.
    '''</summary>
    Friend WithEvents btnMilToDeb As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnDebToMil control.
    '''</summary>
    Friend WithEvents btnDebToMil As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''cbRation6MoisFin control.
    '''</summary>
    Friend WithEvents cbRation6MoisFin As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''imgCristalLact control.
    '''</summary>
    Friend WithEvents imgCristalLact As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''imgSaphirLact control.
    '''</summary>
    Friend WithEvents imgSaphirLact As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''lvEolia6Mois control.
    '''</summary>
    Friend WithEvents lvEolia6Mois As Global.System.Windows.Controls.ListView
    
    '''<summary>
    '''grpTariePar control.
    '''</summary>
    Friend WithEvents grpTariePar As Global.System.Windows.Controls.GroupBox
    
    '''<summary>
    '''lblTarieFin control.
    '''</summary>
    Friend WithEvents lblTarieFin As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''cbRationVelageDebut control.
    '''</summary>
    Friend WithEvents cbRationVelageDebut As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''stkCacheRationTarie control.
    '''</summary>
    Friend WithEvents stkCacheRationTarie As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''btnFinToDeb control.
    '''</summary>
    Friend WithEvents btnFinToDeb As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnDebToFin control.
    '''</summary>
    Friend WithEvents btnDebToFin As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''cbRationVelageFin control.
    '''</summary>
    Friend WithEvents cbRationVelageFin As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''cbPasDeProgression1 control.
    '''</summary>
    Friend WithEvents cbPasDeProgression1 As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''cbPasDeProgression2 control.
    '''</summary>
    Friend WithEvents cbPasDeProgression2 As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''cbAgeDeReferance1 control.
    '''</summary>
    Friend WithEvents cbAgeDeReferance1 As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''cbAgeDeReferance2 control.
    '''</summary>
    Friend WithEvents cbAgeDeReferance2 As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''imgCristalTarie control.
    '''</summary>
    Friend WithEvents imgCristalTarie As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''imgSaphirTarie control.
    '''</summary>
    Friend WithEvents imgSaphirTarie As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''lvEoliaVelage control.
    '''</summary>
    Friend WithEvents lvEoliaVelage As Global.System.Windows.Controls.ListView
    
    '''<summary>
    '''LayoutRootResultats control.
    '''</summary>
    Friend WithEvents LayoutRootResultats As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''lblNom control.
    '''</summary>
    Friend WithEvents lblNom As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''imgCarreSyvatro control.
    '''</summary>
    Friend WithEvents imgCarreSyvatro As Global.System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''imgBandeau control.
    '''</summary>
    Friend WithEvents imgBandeau As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''txt0_2MoisCommentaire control.
    '''</summary>
    Friend WithEvents txt0_2MoisCommentaire As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''dg6MoisFin control.
    '''</summary>
    Friend WithEvents dg6MoisFin As Global.System.Windows.Controls.DataGrid
    
    '''<summary>
    '''Produit control.
    '''</summary>
    Friend WithEvents Produit As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''Mois2_4 control.
    '''</summary>
    Friend WithEvents Mois2_4 As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''Mois4_6 control.
    '''</summary>
    Friend WithEvents Mois4_6 As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''opt6MoisEfficaciteRes control.
    '''</summary>
    Friend WithEvents opt6MoisEfficaciteRes As Global.LansaTro.Efficacite
    
    '''<summary>
    '''txt6MoisCommentaire control.
    '''</summary>
    Friend WithEvents txt6MoisCommentaire As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''grpTarieRes control.
    '''</summary>
    Friend WithEvents grpTarieRes As Global.System.Windows.Controls.GroupBox
    
    '''<summary>
    '''dgVelage control.
    '''</summary>
    Friend WithEvents dgVelage As Global.System.Windows.Controls.DataGrid
    
    '''<summary>
    '''Quantite1 control.
    '''</summary>
    Friend WithEvents Quantite1 As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''Quantite2 control.
    '''</summary>
    Friend WithEvents Quantite2 As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''Quantite3 control.
    '''</summary>
    Friend WithEvents Quantite3 As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''Quantite4 control.
    '''</summary>
    Friend WithEvents Quantite4 As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''Quantite5 control.
    '''</summary>
    Friend WithEvents Quantite5 As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''dgVelage2 control.
    '''</summary>
    Friend WithEvents dgVelage2 As Global.System.Windows.Controls.DataGrid
    
    '''<summary>
    '''Quantite1Vel control.
    '''</summary>
    Friend WithEvents Quantite1Vel As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''Quantite2Vel control.
    '''</summary>
    Friend WithEvents Quantite2Vel As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''Quantite3Vel control.
    '''</summary>
    Friend WithEvents Quantite3Vel As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''Quantite4Vel control.
    '''</summary>
    Friend WithEvents Quantite4Vel As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''Quantite5Vel control.
    '''</summary>
    Friend WithEvents Quantite5Vel As Global.System.Windows.Controls.DataGridTextColumn
    
    '''<summary>
    '''optVelageEfficaciteRes control.
    '''</summary>
    Friend WithEvents optVelageEfficaciteRes As Global.LansaTro.Efficacite
    
    '''<summary>
    '''txtVelageCommentaire control.
    '''</summary>
    Friend WithEvents txtVelageCommentaire As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''imgCynobex control.
    '''</summary>
    Friend WithEvents imgCynobex As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''imgIdeal control.
    '''</summary>
    Friend WithEvents imgIdeal As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''ucBandeauButtons control.
    '''</summary>
    Friend WithEvents ucBandeauButtons As Global.LansaTro.BandeauButtons
    
    '''<summary>
    '''ucListeProduits control.
    '''</summary>
    Friend WithEvents ucListeProduits As Global.LansaTro.ListeAjouter
    
    '''<summary>
    '''ucChoixProduitEolia control.
    '''</summary>
    Friend WithEvents ucChoixProduitEolia As Global.LansaTro.ChoixProduitsEolia
    
    '''<summary>
    '''ucSaisieNom control.
    '''</summary>
    Friend WithEvents ucSaisieNom As Global.LansaTro.SaisieNom
    
    '''<summary>
    '''optListeProduits control.
    '''</summary>
    Friend WithEvents optListeProduits As Global.LansaTro.ListeAjouter
End Class
End Namespace
