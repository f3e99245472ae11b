Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports LansaTro.Declarations
''' <summary>
''' Ecran de paramétrage permettant de paramétrer les libellés des lettres présentes dans 
''' les code à barre dmyriades
''' </summary>
''' <remarks></remarks>
Partial Public Class Param_LettresMyriade

    Inherits Page

    ''' <summary>
    ''' indique l'état de l'écran
    ''' </summary>
    ''' <remarks></remarks>
    Private EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' liste des lettre dans l'état actuel (saisie en cours)
    ''' </summary>
    ''' <remarks></remarks>
    Private LettresEnCours As List(Of LettreCarte)
    ''' <summary>
    ''' liste des lettres dans l'état source (non modifée)
    ''' </summary>
    ''' <remarks></remarks>
    Private LettresSource As List(Of LettreCarte)


    ''' <summary>
    ''' gestion de la fermeture de la page
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents navigation As NavigationService

#Region "Initialisations"

    ''' <summary>
    ''' Crée une instance de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        InitializeComponent()


        'traduction
        Call GestionApplication.TraduireForm(Me)
        'gestion des boutons
        ucBandeauButtons.InitFermer()
        ' Set before loading so the list is not Nothing if ChargerListeLettres fails before
        ' assigning it.
        LettresEnCours = New List(Of LettreCarte)
        'chargement de la liste des catégories
        Call ChargerListeCategorie()
        'chargement de la liste des libellés des lettres
        Call ChargerListeLettres()
    End Sub

    Public Sub ChargerListeCategorie()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try

            cboCategorie.ItemsSource = CategorieViewModel.GetListeElements(False)

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub
    ''' <summary>
    ''' rempli le tableau à remplir dasn le data grid avec les libellés relevés en base
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeLettres()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


        Try
            'le datagrid attend une list of. List(type anonyme) renvoie une erreur. Il faut donc passer par un tableau de strings
            'qui est converti en tableau though c#
            Dim ListeAfficher As List(Of String)

            'on crée la liste des lettres de A à Z
            ListeAfficher = New List(Of String)
            For i As Integer = 1 To 26
                ' Codes 65 to 90 give "A" (i = 1) through "Z" (i = 26).
                ListeAfficher.Add(Chr(i + 64))
            Next


            Dim LettresEnBase As List(Of LettreCarte)
            'on récupère toutes les lettres en base
            LettresEnBase = (From lc In db.LettreCarte Select lc).ToList

            Dim ListeFinale As New List(Of LettreCarte)        'on ajoute les valeurs indexées par les lettres dans le datagrid
            'on crée une liste qui sera insérée dans le datagrid
            For Each l As String In ListeAfficher
                ' The first stored row matching a letter is used and later duplicates are ignored.
                ' Stored rows whose Nom_court is not A to Z are never shown.
                Dim trouve As Boolean = False
                For Each lc As LettreCarte In LettresEnBase
                    If (lc.Nom_court = l) Then
                        'ajout de l'élement trouvé
                        ListeFinale.Add(lc)
                        trouve = True
                        Exit For
                    End If
                Next
                If (trouve = False) Then
                    'ajout d'un nouvel élement
                    Dim newLettre As New LettreCarte
                    newLettre.Nom_court = l
                    ListeFinale.Add(newLettre)
                End If
            Next

            'chargement dans le data grid
            dgLettres.ItemsSource = ListeFinale.ToList

            'stockage de l'état initial et en cours
            LettresSource = New List(Of LettreCarte)
            ' Each snapshot entry is a separate LettreCarte instance, so grid edits to the shown
            ' items are not made on these objects.
            For Each l As LettreCarte In ListeFinale.ToList
                Dim l2 As New LettreCarte
                l2.CopyFrom(l)
                LettresSource.Add(l2)
            Next

            ' This is a new list, but it holds the same objects as the grid, so grid edits show up
            ' here for the comparison.
            LettresEnCours = ListeFinale.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub

#End Region

#Region "Actions"
    ''' <summary>
    ''' Sauvegarde de mes modifications
    ''' </summary>
    ''' <remarks></remarks>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        'sauvegarde
        If Not SauvegarderLettres() Then Return False

        ucBandeauButtons.CacherBtnEnregistrer()
        ' This returns False when SauvegarderLettres hit an error, so callers do not close.
        Return True
    End Function


    ''' <summary>
    ''' enregistre les modifications dans la base
    ''' </summary>
    ''' <remarks></remarks>
    Private Function SauvegarderLettres() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try


            'on remonte les lettres qui ont un libellé et une catégorie affectée
            Dim listeLettresExistantes = (From lc In dgLettres.ItemsSource.Cast(Of Object)()
                                       Select lc2 = CType(lc, LettreCarte)
                                       Where ((lc2.Code_categorie <> 0) AndAlso (lc2.Nom <> "")
                                    )).ToList
            ' The delete is submitted on its own, before any insert, inside one transaction, so a
            ' failed insert rolls the deletion of the stored letters back.
            Dim connexionOuverteIci As Boolean = DebuterTransaction()
            Try
                'suppression de toutes les lettres du datagrid en base
                db.LettreCarte.DeleteAllOnSubmit(db.LettreCarte)
                db.SubmitChanges()


                For Each l As LettreCarte In listeLettresExistantes
                    l.Statut = 1
                    'ajout en base
                    db.LettreCarte.InsertOnSubmit(l)
                Next

                'validation
                db.SubmitChanges()
                db.Transaction.Commit()
            Finally
                FinirTransaction(connexionOuverteIci)
            End Try
            Return True

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' Pending inserts and deletes are discarded and the error is logged. False is
            ' returned.
            Call GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function


    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If EnregistrerModifications() Then
            ' The save button is hidden by now, so closing skips the prompt and navigates to the
            ' empty page.
            BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs)
        End If
    End Sub
    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        'fermer dans tous les cas

        If ucBandeauButtons.btnEnregistrer.Visibility = Visibility.Visible Then
            Dim p = FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing)

            If p = Microsoft.VisualBasic.MsgBoxResult.Yes Then
                If EnregistrerModifications() = False Then
                    Return False
                End If

            ElseIf p = Microsoft.VisualBasic.MsgBoxResult.Cancel Then
                Return False
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
                Me.DataContext = Nothing

            End If
        End If

        ' Only the close button navigates away. When called from Navigating with Me as sender, a
        ' navigation is already under way, so this just returns True.
        If sender.Equals(Me.ucBandeauButtons.btnFermer) Then
            NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)

        Else
            Return True
        End If
        Return True
    End Function

#End Region

#Region "Methodes générales"
    ''' <summary>
    ''' lance l'affichage de la page en mode choix
    ''' </summary>
    ''' <param name="newEcran">indique si l'on commancde ou non une commande</param>
    ''' <remarks></remarks>
    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        EcranEnCours = newEcran

        ucBandeauButtons.MiseAJourAffichageBoutonAction()
    End Sub

#End Region

#Region "Evènements"

    Private Sub DgLettresCurrentCellChanged(sender As Object, e As EventArgs) Handles dgLettres.CurrentCellChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        '2 cas : soit au moins une lettre a changé, soit le nombre a changé
        Dim lettreChange As Boolean = True

        ' lettreChange stays True only when every entry equals its snapshot at the same index and
        ' both lists have the same count. True hides the save button, and any difference shows it.
        Dim maxCompteur As Integer = LettresSource.Count
        If (LettresEnCours.Count > maxCompteur) Then
            maxCompteur = LettresEnCours.Count
        End If
        For index As Integer = 0 To maxCompteur - 1
            If Not LettresEnCours(index).EstEgal(LettresSource(index)) Then
                lettreChange = False
            End If
        Next

        If (LettresSource.Count <> LettresEnCours.Count) Then
            lettreChange = False
        End If


        If lettreChange Then
            ucBandeauButtons.CacherBtnEnregistrer()

        Else
            ucBandeauButtons.AfficherBtnEnregistrer()

        End If
    End Sub
    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' A False result (Cancel, or a failed save) cancels the navigation in progress.
        If BtnFermerClick(Me, New RoutedEventArgs) = False Then
            e.Cancel = True
        Else
            ' Clearing this WithEvents field unhooks this handler, so later navigations from the
            ' page no longer prompt.
            navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The page's NavigationService is only available once it is hosted, so it is captured
        ' here. Assigning the WithEvents field hooks NavigationServiceNavigating.
        navigation = NavigationService
    End Sub

#End Region


End Class
