' Transfers an Evremex import into the national product table as a fixed sequence of repository
' steps. LancerTransfer keeps the file lines, loads the ModeEmploi and Formule lists once, then
' runs the steps in ValiderProduits. Each later step reads the database as the earlier steps left
' it. The two lists feed the formula apply and create steps, and the file lines feed the Gescom
' code and nutrient transfers. An exception from a repository step reaches the caller, except in
' the archiving step, which shows the error and lets the sequence continue.
Imports Caltalin
Imports LansaTro.Evremex.Repository
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient

Namespace Evremex.Model
    Public Class TransfertEvremexVersProduitsNationaux

        Private _listeLignesFichier As List(Of EvremexLigne)
        Private _repository As IEvremexRepository
        Private _listeModes As List(Of ModeEmploi)
        Private _listeFormules As List(Of Formule)

        Public Sub New(repository As IEvremexRepository)
            _repository = repository
        End Sub

        ''' <summary>
        ''' ChargerListes must run before ValiderProduits because the apply and create steps read
        ''' _listeModes and _listeFormules. True is returned whenever no exception escapes.
        ''' </summary>
        Friend Function LancerTransfer(ListeLignesFichier As List(Of EvremexLigne)) As Boolean

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            _listeLignesFichier = ListeLignesFichier

            ChargerListes()
            ValiderProduits()

            Return True
        End Function
        Private Sub ChargerListes()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            _listeModes = _repository.FormuleRepository.ChargerListeModesEmploi
            _listeFormules = _repository.FormuleRepository.ChargerListeFormules
        End Sub
        ''' <summary>
        ''' Archiving runs after marking and formula application and before creation. It therefore
        ''' judges Code_evremex_formule as those two steps left it, and products created afterwards
        ''' are not archived by this run.
        ''' </summary>
        Private Sub ValiderProduits()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            MarqueProduitsCommeEvremex()
            AppliquerFormuleEvremex()
            ArchiverProduitsPasExistans()
            CreerProduitsEvremex()
            TransfererCodesGescom()
            TransfererNutriments()
            TransfertVersProduitsEleveur()
        End Sub


        Private Sub MarqueProduitsCommeEvremex()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            _repository.ProduitRepository.MarqueProduitsCommeEvremex()
        End Sub

        Private Sub ArchiverProduitsPasExistans()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try

                Using dc = New Basesandeasy


                    ' The Using block still disposes the context on this early exit.
                    If Declarations.CODE_PAYS_BASE <> 1 Then
                        Exit Sub
                    End If

                    ' Every product with Mineral_carte set and no Code_evremex_formule value is
                    ' flagged obsolete, and one SubmitChanges saves them together.
                    Dim listeProduits = (From source In dc.ProduitNational Where source.Mineral_carte = True And Not (source.Code_evremex_formule.HasValue) Select source).ToList
                    For Each produit In listeProduits
                        produit.Obsolete = True
                    Next produit
                    dc.SubmitChanges()

                End Using

            Catch ex As Exception
                ' Errors are shown to the user and not rethrown, so the remaining steps still run.
                FunctionsApplication.MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            End Try

        End Sub

        Private Sub AppliquerFormuleEvremex()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            _repository.ProduitRepository.AppliquerFormuleEvremex(_listeModes, _listeFormules)
        End Sub
        Private Sub CreerProduitsEvremex()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            _repository.ProduitRepository.CreerProduitsEvremex(_listeModes, _listeFormules)
        End Sub

        Private Sub TransfererCodesGescom()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            _repository.ProduitRepository.TransfererCodesGescom(_listeLignesFichier)
        End Sub
        Private Sub TransfererNutriments()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

            _repository.ProduitRepository.TransfererNutriments(_listeLignesFichier)
        End Sub

        Private Sub TransfertVersProduitsEleveur()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        End Sub

    End Class
End Namespace
