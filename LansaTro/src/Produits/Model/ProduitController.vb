' Connects the product screen with its repository: creating a blank product, opening an existing
' one, saving it, and deleting or archiving it after asking the user through an IMessenger.
' Creating and opening also record the screen mode in EtatFiche (add, edit or view only), which
' callers read afterwards. A clone taken by SauvegarderStatutMineral is the baseline that
' ModificationApportee compares against to detect changes. Deletion follows a fixed chain of
' checks and prompts. When a product in use is neither deleted nor archived, the AfficheVerrou
' event lets the view show the calculations that contain it.
Imports LansaTro.Produits.Repository
Imports LansaTro.Services.Messenger
Imports System.Reflection
Imports LansaTro.ParametresApplication.Base

Namespace Produits.Model
    Public Class ProduitController
        Private ReadOnly _repository As IProduitRepository
        Private ReadOnly _messenger As IMessenger
        Private _statutChargement As Boolean = True
        ''' <summary>
        ''' Raised only from DemandeVerrou, after the user agrees to see the calculations containing
        ''' the product.
        ''' </summary>
        Public Event AfficheVerrou(ByVal produit As ProduitSnapshot)

        ''' <summary>
        ''' Copied from the repository at construction and not changed afterwards. It sets the
        ''' Location of new product ids and which choices ChargerListeLocations offers.
        ''' </summary>
        Private _location As EnumsApplication.Location
        ''' <summary>
        ''' Set by CreerProduit and OuvrirProduit; it holds its default value until one of them has
        ''' run.
        ''' </summary>
        Private _etatFiche As EnumsApplication.EtatFiche
        Private _paramDB As ParamDB
        Private _typeMineral As TypeMineral

        'constructor pour l'ouverture par l'ihm
        Public Sub New(repository As IProduitRepository, Optional messenger As IMessenger = Nothing, Optional paramDB As ParamDB = Nothing)
            ' A missing messenger or paramDB falls back to the application messenger or to the
            ' ParamDB from ProduitService, so only the repository is required.
            If IsNothing(messenger) Then messenger = New MessengerApplication()
            _repository = repository
            _messenger = messenger
            _location = repository.Location
            If IsNothing(paramDB) Then
                _paramDB = ProduitService.RenvoieParamDB
            Else
                _paramDB = paramDB
            End If
            _statutChargement = False
            ' The available mineral type is read once here and then exposed unchanged through
            ' TypeMineral.
            _typeMineral = MineralService.RenvoieTypeMineralDisponible
        End Sub

        Public ReadOnly Property Repository As IProduitRepository
            Get
                Return _repository
            End Get
        End Property

        Public ReadOnly Property Location As EnumsApplication.Location
            Get
                Return _location
            End Get
        End Property

        Public ReadOnly Property EtatFiche As EnumsApplication.EtatFiche
            Get
                Return _etatFiche
            End Get
        End Property

        Public ReadOnly Property ParamDB As ParamDB
            Get
                Return _paramDB
            End Get
        End Property

        Public ReadOnly Property TypeMineral As TypeMineral
            Get
                Return _typeMineral
            End Get
        End Property

        ''' <summary>
        ''' Reads the ParamDB from ProduitService on every call rather than using the one stored at
        ''' construction. A new product therefore carries the current user, region and country
        ''' codes.
        ''' </summary>
        Friend Function CreerProduit() As ProduitMetier
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            'On recupère les paramDB actuels
            Dim _paramDbEnCours As ParamDB = ProduitService.RenvoieParamDB()
            Return CreerProduit(_paramDbEnCours)
        End Function

        ''' <summary>
        ''' Switches the controller to add mode. The product is built around an Id made of 0, the
        ''' user, region and country codes from paramDB, and the controller's Location.
        ''' </summary>
        Friend Function CreerProduit(paramDB As ParamDB) As ProduitMetier
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            _etatFiche = EnumsApplication.EtatFiche.Ajouter
            Dim builder As New ProduitBuilder
            Dim id As New Id(0, paramDB.CodeUser, paramDB.CodeRegion, paramDB.CodePays, Location)
            Return builder.AjouterProduit(id)
        End Function

        ''' <summary>
        ''' Obsolete products open in view-only mode and all others in edit mode. The mode is set
        ''' before the repository loads the product, so it changes even if GetProduit throws.
        ''' </summary>
        Friend Function OuvrirProduit(snapshot As ProduitSnapshot) As ProduitMetier
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            If snapshot.Obsolete Then
                _etatFiche = EnumsApplication.EtatFiche.Visualiser
            Else
                _etatFiche = EnumsApplication.EtatFiche.Modifier
            End If
            Return _repository.GetProduit(snapshot)
        End Function

        ''' <summary>
        ''' Returns a copy that serves as the starting state for ModificationApportee; Nothing in
        ''' gives Nothing out.
        ''' </summary>
        Friend Function SauvegarderStatutMineral(_produit As ProduitMetier) As ProduitMetier
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            If IsNothing(_produit) Then
                Return Nothing
            Else
                Return _produit.Clone
            End If
        End Function

        ''' <summary>
        ''' True when the current product no longer matches the saved copy. _produit must not be
        ''' Nothing, because the comparison is called on it.
        ''' </summary>
        Public Function ModificationApportee(_produit As ProduitMetier, _produitInitialState As ProduitMetier) As Boolean
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            Return Not _produit.EstIdentique(_produitInitialState)
        End Function

        ''' <summary>
        ''' Builds the location choices in the order national, breeder, client, world. Breeder is
        ''' left out when the controller itself works at ELEVEUR level, and world is added only for
        ''' administrators, developers or national managers. For example, an administrator at
        ''' ELEVEUR level gets national, client and world. Any exception is logged and yields
        ''' Nothing.
        ''' </summary>
        Friend Function ChargerListeLocations() As List(Of ElementMondial)
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            Try
                Dim NiveauReservationOk As Boolean
                NiveauReservationOk = False
                If _location = EnumsApplication.Location.ELEVEUR Then
                    NiveauReservationOk = True
                End If
                Dim listeLocations = New List(Of ElementMondial)
                listeLocations.Add(New ElementMondial(Location.NATIONAL, GestionTraduction.Traduire("Produit national")))
                If Not NiveauReservationOk Then listeLocations.Add(New ElementMondial(Location.ELEVEUR, GestionTraduction.Traduire("Produit éleveur")))
                listeLocations.Add(New ElementMondial(Location.REGIONAL, GestionTraduction.Traduire("Produit client")))
                If ADMINISTRATEUR Or DEVELOPPEUR Or EST_RESPONSABLE_NATION Then listeLocations.Add(New ElementMondial(Location.MONDIAL, GestionTraduction.Traduire("Produit mondial")))
                Return listeLocations
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
                Return Nothing
            End Try
        End Function

        Friend Function EnregistreProduit(produit As ProduitMetier, sauvegardeRation As Boolean, nomAChange As Boolean) As Boolean
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            ' Returns the repository's result unchanged.
            Return _repository.EnregistreProduit(produit, sauvegardeRation, nomAChange)
        End Function

        ''' <summary>
        ''' Returns True when the product was deleted, archived, or was already obsolete, and False
        ''' when the user declines deletion or archiving. A product that cannot be deleted and is
        ''' not obsolete gets an archive prompt. If that prompt is refused, the user is offered the
        ''' list of calculations using the product.
        ''' </summary>
        Friend Function SupprimerProduit(produitChoisi As ProduitSnapshot) As Boolean 'ajout du besoin historique le 04/11/2016
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            If EstSuppressionPossible(produitChoisi) Then
                If DemandeSuppression(produitChoisi) Then
                    Return SupprimerProduitDefinitivement(produitChoisi)
                Else
                    Return False
                End If
            Else
                If Not produitChoisi.Obsolete Then
                    If DemandeArchivage(produitChoisi) Then
                        Return True
                    Else
                        DemandeVerrou(produitChoisi)
                        Return False
                    End If
                Else
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Only ELEVEUR products are checked against the repository. Every other location counts as
        ''' deletable and goes straight to the confirmation prompt.
        ''' </summary>
        Friend Function EstSuppressionPossible(produitChoisi As ProduitSnapshot) As Boolean
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            If produitChoisi.Location = EnumsApplication.Location.ELEVEUR Then
                Return _repository.EstProduitSupprimable(produitChoisi)
            Else
                Return True
            End If
        End Function

        Private Function DemandeSuppression(produitChoisi As ProduitSnapshot) As Boolean
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            Dim message As String
            ' Standard deletion question, a blank line, then the product name.
            message = StandardMessages.RenvoieMessage(EnumsApplication.TypeMessageValidation.DemandeDeSuppression) + ControlChars.NewLine + ControlChars.NewLine + produitChoisi.Nom
            If _messenger.Demander(message, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Function SupprimerProduitDefinitivement(produitChoisi As ProduitSnapshot) As Boolean
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            Return _repository.SupprimerProduit(produitChoisi.CodeProduit)
        End Function

        Private Function DemandeArchivage(produitChoisi As ProduitSnapshot) As Boolean
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            Dim message As String
            message = produitChoisi.Nom + " : " + GestionTraduction.Traduire("Ce produit est présent dans au moins un calcul, impossible de le supprimer !") + ControlChars.NewLine + ControlChars.NewLine + GestionTraduction.Traduire("Voulez-vous l'archiver ?")
            If _messenger.Demander(message, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' Archiving happens only in the Yes branch, so declining leaves the product
                ' untouched.
                _repository.ArchiverProduit(produitChoisi)
                Return True
            Else
                Return False
            End If
        End Function

        Private Sub DemandeVerrou(produitChoisi As ProduitSnapshot)
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            If _messenger.Demander(GestionTraduction.Traduire("Voulez-vous voir la liste des calculs dans lesquels figure ce produit ?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' Subscribers receive the snapshot and decide how to show the calculations.
                RaiseEvent AfficheVerrou(produitChoisi)
            End If
        End Sub

        Friend Sub ExtraireProduitVersExcel(produitChoisi As ProduitSnapshot)
            Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
            Try
                ' Goes through OuvrirProduit, so exporting also switches EtatFiche to edit or view
                ' mode. Any failure is logged and not reported to the caller.
                Dim produit = OuvrirProduit(produitChoisi)
                produit.ExporterMineralVersExcel()
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
            End Try
        End Sub

    End Class
End Namespace
