Imports System.Windows.Controls.Primitives
Imports System.Data.Linq.SqlClient
Public Class Param_Prix


    '@nom : SetEcranEnCours
    '@role : La variable EcranEnCours est private, et SetEcranEnCours est l'accesseur en écriture (Set : écriture)
    Private EcranEnCours As Declarations.EtatEcran
    Private TarifsEnCours
    Private TarifsSource
    Private TypesPrix As List(Of TypePrix)
    Private Produits
    Private ProduitEleveur As Boolean
    Private Ajout As Boolean
    Private DateAjout As Boolean

    Private TableTarifsEleveur As List(Of TypePrixProduit)
    Private TableTarifsRegional As List(Of TypePrixProduitRegional)

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        '@nom : TraduireForm(Page)
        '@role : Traduire les objets de la page
        GestionApplication.TraduireForm(Me)
        Me.ucBandeauButtons.InitFermer()

        ' The price grid stays hidden until Afficher loads it.
        Me.grdPrix.Visibility = Windows.Visibility.Collapsed
        Me.optModifier.IsChecked = True
        Me.optProduit.IsChecked = True

        ' Setting IsChecked from code does not raise Click, so the handlers are called directly to
        ' bring Ajout, ProduitEleveur and the date panel in line with the default choices.
        Me.OptAjouterClick(Me, New RoutedEventArgs)
        Me.OptProduitClick(Me, New RoutedEventArgs)
        '@nom : AfficherEcran
        '@role : Affichage de l'écran
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)

    End Sub

    Public Sub ChargerListeTypesPrix()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' Sorting by Nom fixes the order of the price columns. On failure the error is logged
            ' and TypesPrix keeps its previous value.
            TypesPrix = (From tp As TypePrix In Declarations.db.TypePrix
                        Select tp
                        Order By tp.Nom).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    Public Sub ChargerListeProduits()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' ProduitEleveur is set by OptProduitClick and selects which product table is read.
            If ProduitEleveur Then
                Produits = New List(Of Produit)
                ' This query is not run here; it executes when ChargerListeTarifs enumerates
                ' Produits, so database errors from it are raised there, not caught by this Try.
                Produits = (From prod As Produit In Declarations.db.Produit
                           Where (prod.Code_user = Declarations.CODE_TECHNICIEN_BASE) And (prod.Myriade = True) And (prod.Statut <> 3))
            Else
                Produits = New List(Of ProduitRegional)
                Produits = (From prod As ProduitRegional In Declarations.db.ProduitRegional
                           Where (prod.Code_region = Declarations.CODE_REGION_BASE) And (prod.Myriade = False))
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub

    Public Sub ChargerListeTarifs()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' One column per price type is appended after the fixed Produit column, in TypesPrix
            ' order, with the short name as header.
            While dgPrix.Columns.Count > 1
                dgPrix.Columns.RemoveAt(dgPrix.Columns.Count - 1)
            End While
            For Each tp As TypePrix In TypesPrix
                Dim nouvelleColonne As New DataGridTextColumn
                nouvelleColonne.Binding = New System.Windows.Data.Binding("Binding ProduitX.Nom")

                nouvelleColonne.Header = tp.Nom_court
                nouvelleColonne.Width = 50
                dgPrix.Columns.Add(nouvelleColonne)
            Next
            dgPrix.UpdateLayout()

            TableTarifsEleveur = New List(Of TypePrixProduit)
            For Each produit As Produit In Produits

                Dim prodeleveur = produit
                Dim TarifsProduitSansTriDate As List(Of TypePrixProduit)
                ' Prices are sorted newest first, so element 0 is the most recent price for this
                ' product and user pair.
                TarifsProduitSansTriDate = (From prix As TypePrixProduit In Declarations.db.TypePrixProduit
                                                Where prix.Code_produit = prodeleveur.Code_produit And prix.Code_user = prodeleveur.Code_user
                                                Select prix Order By prix.Date_prix Descending).ToList
                ' A product with no price gets no row in TableTarifsEleveur.
                For Each groupe In TarifsProduitSansTriDate.GroupBy(Function(p) p.Code_type_prix)
                    TableTarifsEleveur.Add(groupe.First)
                Next

            Next

            For Each prix In TableTarifsEleveur
                For Each tp As TypePrix In TypesPrix
                    If prix.Code_type_prix = tp.Code_type_prix Then
                    Else
                        Exit For
                    End If
                Next
            Next

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub

    ' @nom : EnregistrerModifications
    ' @role : Sauvegarder les modifications du tarif de produit
    '@return : True si les modifications ont bien été enregistrées, False sinon.
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' This always returns True, so BtnEnregistrerClick always goes on to close.
        Me.ucBandeauButtons.CacherBtnEnregistrer()
        Return (True)
    End Function

    '@nom : BtnEnregistrerClick
    '@role : Enregistrement du détail du tarif du produit
    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Closing happens only when saving reports success.
        If EnregistrerModifications() Then
            'Déclenchement de l'action dans btnFermerClick
            '@nom : btnFermerClick
            '@role : Fermeture de la page en cours
            btnFermerClick(Me.ucBandeauButtons.btnFermer, New RoutedEventArgs)
        End If

    End Sub

    '@nom : btnFermerClick
    '@role : Fermer l'écran
    Private Sub btnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

    End Sub

    '@nom : AfficherEcran
    '@role : La variable EcranEnCours est private, et AfficherEcran en est l'accesseur en écriture
    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        EcranEnCours = newEcran

        '@nom : MiseAJourAffichageBoutonAction
        '@role : Activer ou désactiver les boutons d'action en fonction de l'écran en cours
        ' Dans la BandeauButons
        Me.ucBandeauButtons.MiseAJourAffichageBoutonAction()

    End Sub

    '@nom : OptAjouterClick
    '@role : Sélection du choix : Modifier ou Ajouter un prix
    Private Sub OptAjouterClick(sender As Object, e As RoutedEventArgs) Handles optModifier.Click, optAjouter.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' IsChecked is a nullable Boolean; Nothing takes the Else branch, which means modify mode.
        If optAjouter.IsChecked Then
            Ajout = True
            ' The date picker is only shown when adding a price.
            grdDate.Visibility = Windows.Visibility.Visible
        Else
            Ajout = False
            grdDate.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    '@nom : OptProduitClick
    '@role : Sélection du choix : Produit éleveur ou Produit Régional
    Private Sub OptProduitClick(sender As Object, e As RoutedEventArgs) Handles optProduitRegional.Click, optProduit.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Unchecked or Nothing means regional products.
        If optProduit.IsChecked Then
            ProduitEleveur = True
        Else
            ProduitEleveur = False
        End If

    End Sub

    '@nom : BtnAfficherClick
    '@role : Affichage du tableau des prix produit
    Private Sub BtnAfficherClick(sender As Object, e As RoutedEventArgs) Handles btnAfficher.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        grdPrix.Visibility = Windows.Visibility.Visible
        ' Order matters: ChargerListeTarifs iterates both TypesPrix and Produits, so both must be
        ' loaded first.
        ChargerListeTypesPrix()
        ChargerListeProduits()
        ChargerListeTarifs()

    End Sub

End Class
