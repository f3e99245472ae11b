Imports Microsoft.Win32
Imports System.Deployment.Application
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.text.xml
Imports System.Data.Linq
Imports WinSCP
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class Accueil
    Inherits Window

    Friend WithEvents window As Accueil


    ''' <summary>
    ''' Each field must keep the same name as its Name attribute in Accueil.xaml for Handles clauses
    ''' to reach the menu item.
    ''' </summary>
    Friend WithEvents MNU_Ouvrir As MenuItem
    Friend WithEvents MNU_Enregistrer As MenuItem
    Friend WithEvents MNU_Envoyer As MenuItem
    Friend WithEvents MNU_Sauvegarder As MenuItem
    Friend WithEvents MNU_SauvegarderInet As MenuItem
    Friend WithEvents MNU_Restaurer As MenuItem
    Friend WithEvents MNU_TransfertBase As MenuItem
    Friend WithEvents MNU_Compactage As MenuItem
    Friend WithEvents MNU_Creer As MenuItem
    Friend WithEvents MNU_Centralisation As MenuItem
    Friend WithEvents MNU_CentralisationTout As MenuItem
    Friend WithEvents MNU_Synchronisation As MenuItem
    Friend WithEvents MNU_Region As MenuItem
    Friend WithEvents MNU_Evremex As MenuItem
    Friend WithEvents MNU_Equations As MenuItem
    Friend WithEvents MNU_Linearisation As MenuItem
    Friend WithEvents MNU_Eleveur As MenuItem
    Friend WithEvents MNU_Espece As MenuItem
    Friend WithEvents MNU_Famille As MenuItem
    Friend WithEvents MNU_illustration As MenuItem
    Friend WithEvents MNU_Indicateur As MenuItem
    Friend WithEvents MNU_Langues As MenuItem
    Friend WithEvents MNU_Lettres As MenuItem
    Friend WithEvents MNU_Monnaies As MenuItem
    Friend WithEvents MNU_ITK As MenuItem
    Friend WithEvents MNU_ProduitsEolia As MenuItem
    Friend WithEvents MNU_Nutriment As MenuItem
    Friend WithEvents MNU_Parametres As MenuItem
    Friend WithEvents MNU_Pays As MenuItem
    ''' <summary>
    ''' Menu_ items are submenu headers, and the MNU_ item under each is the entry itself.
    ''' </summary>
    Friend WithEvents Menu_Production As MenuItem
    Friend WithEvents MNU_Production As MenuItem
    Friend WithEvents Menu_Criteres As MenuItem
    Friend WithEvents MNU_Criteres As MenuItem
    Friend WithEvents MNU_CriteresValeurs As MenuItem
    Friend WithEvents MNU_CriteresExtraction As MenuItem
    Friend WithEvents Menu_Criteres_economiques As MenuItem
    Friend WithEvents MNU_CriteresEconomiques As MenuItem
    Friend WithEvents MNU_CriteresEconomiquesValeurs As MenuItem
    Friend WithEvents MNU_CriteresEconomiquesExtraction As MenuItem
    Friend WithEvents Menu_Criteres_elevage As MenuItem
    Friend WithEvents MNU_CriteresElevage As MenuItem
    Friend WithEvents MNU_CriteresElevageValeurs As MenuItem
    Friend WithEvents MNU_CriteresElevageExtraction As MenuItem
    Friend WithEvents MNU_Niveaux As MenuItem
    Friend WithEvents MNU_Contraintes As MenuItem
    Friend WithEvents MNU_Categories As MenuItem
    Friend WithEvents MNU_Ordre_affichage As MenuItem
    Friend WithEvents MNU_ProduitsMondiaux As MenuItem
    Friend WithEvents MNU_ProduitsNationaux As MenuItem
    Friend WithEvents MNU_ProduitsRegionaux As MenuItem
    Friend WithEvents MNU_ProduitsTechnicien As MenuItem
    ''' <summary>
    ''' A Separator has its own Visibility, so hiding MNU_prix does not hide it.
    ''' </summary>
    Friend WithEvents SEP_prix As Separator
    Friend WithEvents MNU_prix As MenuItem
    Friend WithEvents MNU_type_prix As MenuItem
    Friend WithEvents MNU_prix_produit As MenuItem
    Friend WithEvents MNU_Races As MenuItem
    Friend WithEvents MNU_SystemeElevage As MenuItem
    Friend WithEvents MNU_Techniciens As MenuItem
    Friend WithEvents MNU_Unites As MenuItem
    Friend WithEvents MNU_Usines As MenuItem
    Friend WithEvents MNU_Calcul As MenuItem
    Friend WithEvents MNU_SupprimerCalcul As MenuItem
    Friend WithEvents MNU_RoadBook As MenuItem
    Friend WithEvents MNU_Epuisette As MenuItem
    Friend WithEvents MNU_Evremexes As MenuItem
    Friend WithEvents MNU_Herakles As MenuItem
    Friend WithEvents MNU_MAJTechniciens As MenuItem
    Friend WithEvents MNU_MAJMondial As MenuItem
    Friend WithEvents MNU_MAJProduitMondial As MenuItem
    Friend WithEvents MNU_MAJNational As MenuItem
    Friend WithEvents MNU_MAJRegion As MenuItem
    Friend WithEvents MNU_MAJRegionTechnicien As MenuItem
    Friend WithEvents MNU_Appuis As MenuItem
    Friend WithEvents MNU_Arbrorescence As MenuItem
    Friend WithEvents MNU_MAJAppuis As MenuItem
    Friend WithEvents MNU_Transfert As MenuItem
    Friend WithEvents MNU_SuppressionProduit As MenuItem
    Friend WithEvents MNU_Extraction As MenuItem
    Friend WithEvents MNU_ProchainMotDePasse As MenuItem
    ''' <summary>
    ''' Collapsing this item also hides all its children, from the centralisation request to forcing
    ''' an update.
    ''' </summary>
    Friend WithEvents MNU_MotDePasse As MenuItem
    Friend WithEvents MNU_EtatVersions As MenuItem
    Friend WithEvents MNU_DemandeCentralisation As MenuItem
    Friend WithEvents MNU_ArchivageAutomatique As MenuItem
    Friend WithEvents MNU_RecupererBase As MenuItem
    Friend WithEvents MNU_bascule_en_prod As MenuItem
    Friend WithEvents MNU_ChangerMode As MenuItem
    Friend WithEvents MNU_ForcerMAJ As MenuItem
    Friend WithEvents MNU_ImporterFichier As MenuItem
    Friend WithEvents MNU_Quitter As MenuItem
    Friend WithEvents MNU_Question As MenuItem
    Friend WithEvents MNU_Assistance As MenuItem
    Friend WithEvents MNU_Nouveautes As MenuItem
    Friend WithEvents MNU_APropos As MenuItem
    Friend WithEvents AppVersion As MenuItem

    ''' <summary>
    ''' The frame inside has MinWidth 751 while the window's MinWidth is 750, so at the smallest
    ''' size the frame is wider than this viewport and a horizontal scrollbar appears instead of
    ''' squeezing the page.
    ''' </summary>
    Friend WithEvents scrollViewer As ScrollViewer
    ''' <summary>
    ''' It starts out holding the waiting panel with lblPatience. Navigating the frame to a page
    ''' replaces that content, so the message goes away after the first navigation. With
    ''' NavigationUIVisibility set to Hidden, there is no back or forward bar.
    ''' </summary>
    Friend WithEvents fraCadreCentral As Frame
    Friend WithEvents lblPatience As TextBlock


End Class
