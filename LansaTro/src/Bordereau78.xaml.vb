' Two numbered data patches, both deriving from PatchCommun, that rewrite Calcul rows through one
' Basesandeasy context. Patch78 marks a calcul as archived when any product linked to it through
' ProduitCalcul is a mineral-card Produit. Patch79 copies into each calcul the creation date of
' the recipe reached through its Code_evremex_recette_parametres. Both skip all work when
' ApplicationJalveLio.Icownic is True and still return True. Each AppliquerPatch edits the tracked
' entities in memory and saves them with a single SubmitChanges, so an exception before that call
' saves nothing, is logged, and makes the method return False.
Imports System.Data.Linq

#Region "Patch 78  :: archivage des produits"
''' <summary>
''' patch 78 :: archivage des produits
''' </summary>
Public Class Patch78 : Inherits PatchCommun

    ''' <summary>
    ''' Fixed number of this patch; Patch79 returns the next number.
    ''' </summary>
    Public Overrides Function GetNumeroPatch() As Integer
        Return 78

    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Archivage des produits"

    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try

            ' With Icownic True, nothing is read or written, yet the patch still reports success
            ' below.
            If (GestionInterfaces.ApplicationJalveLio.Icownic = False) Then
                Using basesandeasy As New Basesandeasy
                    Dim listeAllCalculs As List(Of Calcul) = (From source In basesandeasy.Calcul
                                                                   Select source).ToList()
                    ' The mineral-card products are loaded once, before the loop, and every calcul
                    ' is compared against this same in-memory list.
                    Dim listeAllProduitsEvremex As List(Of Produit) = (From source In basesandeasy.Produit
                                                                             Where source.Mineral_carte = True
                                                                             Select source).ToList()
                    For Each cpn As Calcul In listeAllCalculs

                        ' Product rows are matched to the calcul on all three keys: calcul code,
                        ' user code and user region.
                        Dim listeAllProduitsCalculs As List(Of ProduitCalcul) = (From source In basesandeasy.ProduitCalcul
                                                                                    Where source.Code_calcul = cpn.Code_calcul And source.Code_user = cpn.Code_user And source.Code_region_user = cpn.Code_region_user
                                                                                 Select source).ToList()
                        Dim archiveEvremex As Boolean = False
                        For Each lpcn As ProduitCalcul In listeAllProduitsCalculs
                            For Each lpcmn As Produit In listeAllProduitsEvremex
                                ' A product row counts only when code, user and region all equal
                                ' those of a mineral-card product. For example, a calcul with
                                ' three rows, one of which matches, gets archived; with no match,
                                ' Archive and Date_archivage are left unchanged, so the patch
                                ' never un-archives.
                                If (lpcn.Code_produit = lpcmn.CodeProduit And lpcn.Code_user = lpcmn.CodeUser And lpcn.Code_region_user = lpcmn.CodeRegion) Then
                                    archiveEvremex = True
                                End If
                            Next
                        Next
                        If (archiveEvremex = True) Then
                            cpn.Archive = True
                            cpn.Date_archivage = DateTime.Now
                        End If
                    Next

                    ' One save for all calculs; until here the changes exist only in the context.
                    basesandeasy.SubmitChanges()
                End Using
            End If

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return False
        End Try
    End Function


End Class
#End Region


#Region "Patch 79  :: date de calcul des prix pour EVREMEX "
''' <summary>
''' patch 79 :: date de calcul des prix pour EVREMEX
''' </summary>
Public Class Patch79 : Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 79

    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Date de calcul des prix pour EVREMEX"

    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try

            If (GestionInterfaces.ApplicationJalveLio.Icownic = False) Then
                Using basesandeasy As New Basesandeasy
                    Dim listeAllCalculs As List(Of Calcul) = (From source In basesandeasy.Calcul
                                                                Where source.Code_evremex_recette_parametres.HasValue = True
                                                              Select source).ToList()

                    For Each cpn As Calcul In listeAllCalculs
                        ' SingleOrDefault gives Nothing when no row has this code, and throws if
                        ' several do, which ends the whole patch with False and nothing saved.
                        Dim recetteX As Evremex.DAO.EvremexRecetteParametres = (From source In basesandeasy.EvremexRecetteParametres
                                                                                        Where source.Code_evremex_recette_parametres = cpn.Code_evremex_recette_parametres
                                                                                     Select source).SingleOrDefault()
                        ' Calculs whose recipe row is not found keep their current
                        ' Date_calcul_prix_evremex.
                        If Not IsNothing(recetteX) Then
                            cpn.Date_calcul_prix_evremex = recetteX.EvremexRecetteX.Date_creation
                        End If

                    Next

                    basesandeasy.SubmitChanges()
                End Using
            End If

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return False
        End Try
    End Function


End Class

#End Region
