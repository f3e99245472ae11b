' Drives the dialog for sending a business product either by e-mail to selected technicians or by
' writing it to a chosen folder. The constructor takes the product, an optional pieceJointe value
' and a copy-to-technician flag, defaults to folder mode and loads the regional technician list.
' The paired SupportChoisi and EmailChoisi flags pick the mode, and the folder is chosen through
' ParcoursirCommand. On validate, EnvoyerFichier fills a PrepareEnvoieProduit with the message,
' the product and the mode's settings and sends it, and Valider is raised only when the send
' reports success.
Imports System.Reflection.MethodBase
Imports LansaTro.Produits.Model

Namespace Produits.ViewModel

    Public Class EnvoieProduitViewModel
        Inherits MyBaseViewModel

        Private ReadOnly _produit As ProduitMetier
        Private ReadOnly _pieceJointe As String
        ''' <summary>
        ''' _destination stays empty unless the constructor sees a non-empty pieceJointe together
        ''' with the Icownic flag; it is passed on only in e-mail mode.
        ''' </summary>
        Private ReadOnly _destination As String = ""
        Private ReadOnly _envoieCopieATechnicien As Boolean = False
        Private _path As String = REP_APPLI

        Sub New(ByVal produit As ProduitMetier, ByVal Optional pieceJointe As String = "", ByVal Optional envoieCopieATechnicien As Boolean = False)
            _produit = produit
            _path = REP_APPLI
            ' Setting SupportChoisi through the property also clears EmailChoisi, so each new
            ' dialog starts in folder mode.
            SupportChoisi = True
            _pieceJointe = pieceJointe
            _envoieCopieATechnicien = envoieCopieATechnicien
            ' Same condition as AfficheChoixTechniciens: when it holds, a fixed recipient is set
            ' and that property returns False.
            If _pieceJointe <> "" AndAlso GestionInterfaces.ApplicationJalveLio.Icownic Then
                _destination = "commandes@destinataire.example"
            End If
            ChargerListeTechniciens()
        End Sub

        Private _listeTehniciens As List(Of TechniciensViewModel)
        Property Path As String
            Get
                Return _path
            End Get
            Set(value As String)
                _path = value
                OnPropertyChanged(GetCurrentMethod)
            End Set
        End Property

        Overloads Property ListeTechniciens As List(Of TechniciensViewModel)
            Get
                Return _listeTehniciens
            End Get
            Set(value As List(Of TechniciensViewModel))
                _listeTehniciens = value
                OnPropertyChanged(GetCurrentMethod)
            End Set
        End Property


        Private _supportChoisi As Boolean
        Property SupportChoisi As Boolean
            Get
                Return _supportChoisi
            End Get
            Set(value As Boolean)
                ' Writing the backing field of the opposite flag keeps the two opposite after each
                ' property write, e.g. SupportChoisi = False makes EmailChoisi True.
                _supportChoisi = value
                _emailChoisi = Not _supportChoisi
                OnPropertyChanged(GetCurrentMethod)
            End Set
        End Property

        Private _emailChoisi As Boolean
        Property EmailChoisi As Boolean
            Get
                Return _emailChoisi
            End Get
            Set(value As Boolean)
                _emailChoisi = value
                _supportChoisi = Not _emailChoisi
                OnPropertyChanged(GetCurrentMethod)
            End Set
        End Property


        Private _commentaire As String
        Property Commentaire As String
            Get
                Return _commentaire
            End Get
            Set(value As String)
                _commentaire = value
                OnPropertyChanged(GetCurrentMethod)

            End Set
        End Property

        Public Event Valider()
        Public Event Fermer()

        Private WithEvents _boutonViewModel As New ValiderFermerButtonsView
        Public Property BoutonViewModel As ValiderFermerButtonsView
            Get
                Return _boutonViewModel
            End Get
            Set(value As ValiderFermerButtonsView)
                _boutonViewModel = value
            End Set
        End Property

        ReadOnly Property Titre As String
            Get

                ' The product name from GetNom is appended to a translated prefix that ends with a
                ' space.
                Return Traduire("Envoi produit ") & _produit.GetNom

            End Get
        End Property

        ReadOnly Property AfficheChoixTechniciens As Boolean
            Get
                If _pieceJointe <> "" AndAlso GestionInterfaces.ApplicationJalveLio.Icownic Then
                    Return False
                Else
                    Return True
                End If
            End Get

        End Property


        Private _envoieEnCours As Boolean
        Property EnvoieEnCours As Boolean
            Get
                Return _envoieEnCours
            End Get
            Set(value As Boolean)
                _envoieEnCours = value

                OnPropertyChanged(GetCurrentMethod)
            End Set

        End Property
#Region "Fonctions"

        Private Sub _boutonViewModel_BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles _boutonViewModel.BtnValiderClick
            Logger.EcritFunctionName(GetCurrentMethod)

            ' Valider is raised only when EnvoyerFichier returns True; on False no event is
            ' raised.
            If EnvoyerFichier() Then
                RaiseEvent Valider()
            End If
        End Sub

        Private Sub _boutonViewModel_BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles _boutonViewModel.BtnFermerClick
            Logger.EcritFunctionName(GetCurrentMethod)
            RaiseEvent Fermer()

        End Sub

        Private Sub ChargerListeTechniciens()
            Logger.EcritFunctionName(GetCurrentMethod)
            ' Boucle pour remplir la listBox
            ListeTechniciens = TechniciensViewModel.ChargeTechinciensRegion()

        End Sub


        Private Sub Parcoursir()
            Logger.EcritFunctionName(GetCurrentMethod)
            Using dialog As New System.Windows.Forms.FolderBrowserDialog()

                dialog.Description = Traduire("Selectionner le répertoire temporaire")
                ' Opens the folder browser on the current Path when it is non-empty; only an OK
                ' result replaces Path, which notifies the view.
                If Path <> "" Then dialog.SelectedPath = Path

                Dim result As System.Windows.Forms.DialogResult = dialog.ShowDialog()
                If result = Windows.Forms.DialogResult.OK Then
                    Path = dialog.SelectedPath
                End If
            End Using
        End Sub

        Private Function EnvoyerFichier() As Boolean
            Logger.EcritFunctionName(GetCurrentMethod)
            ' The technician found by CODE_TECHNICIEN_INI supplies the first and last name quoted
            ' in the message used when there is no pieceJointe.
            Dim Techn As Technicien = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_INI)
            ' EnvoieEnCours is set True before preparation and back to False after Envoyer
            ' returns, bracketing the send for anything bound to it.
            EnvoieEnCours = True
            Dim prepare As New PrepareEnvoieProduit

            ' With a pieceJointe the text uses the Icownic translation; otherwise it names the
            ' sending technician and tells the recipient where the file will be picked up. In both
            ' cases the user's Commentaire is appended after a line break.
            If _pieceJointe <> "" Then
                prepare.Commetaire = Traduire("Bonjour,") & vbCrLf &
                GestionTraduction.TraduireIcownic("un produit pour Minéral à la carte vous a été envoyé") & vbCrLf &
                Commentaire
            Else
                prepare.Commetaire = Traduire("Bonjour,") & vbCrLf &
                Traduire("un produit vous a été envoyé par un autre technicien") & " (" & Techn.Prenom & " " & Techn.Nom & "), " &
                Traduire("détachez le fichier joint sur votre bureau pour le récupérer dans ") & GestionInterfaces.ApplicationJalveLio.Nom_application & Traduire(" au prochain démarrage") & vbCrLf &
                Commentaire
            End If

            prepare.ProduitMetier = _produit
            prepare.PieceJointe = _pieceJointe
            ' E-mail mode needs recipients, built from the bound TechniciensViewModel list, plus
            ' the fixed destination and the copy flag; folder mode needs only the directory from
            ' Path.
            If EmailChoisi Then
                prepare.ModeEnvoie = New EnvoieProduitMail
                prepare.ListeTechniciens = TechniciensViewModel.RenvoieListeTechniciens(ListeTechniciens)
                prepare.Destination = _destination
                prepare.EnvoieCopieATechnicien = _envoieCopieATechnicien
            Else
                prepare.ModeEnvoie = New EnvoieProduitSupport
                prepare.RepSupport = Path
            End If

            ' The boolean result of Envoyer is returned unchanged and decides whether the validate
            ' handler raises Valider.
            Dim ret = prepare.Envoyer()

            EnvoieEnCours = False
            Return ret


        End Function

        Private _Parcoursir As System.Windows.Input.ICommand
        ReadOnly Property ParcoursirCommand() As System.Windows.Input.ICommand
            Get
                ' The RelayCommand is created on first read, and the same instance is returned
                ' afterwards.
                If IsNothing(_Parcoursir) Then
                    _Parcoursir = New RelayCommand(AddressOf Parcoursir)
                End If
                Return _Parcoursir
            End Get
        End Property

#End Region

    End Class


End Namespace
