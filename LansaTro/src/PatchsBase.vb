Imports System.Windows
Imports System.Data.Linq.SqlClient
#Region "patch 25"
''' <summary>
''' Patch 25 marks national products whose name matches a world product as coming from that world
''' product, and marks all other national products as national.
''' </summary>
Public Class Patch25
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 25
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Remplissage du champ Origine de la table PRODUIT_NATIONAL"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            Dim requete As String
            ' Every row is first reset to 'N', so any national product that no world product
            ' matches by name below keeps the national origin.
            requete = "update Produit_national set Origine = 'N'"
            myBaseConnector.LanceRequete(requete)
            requete = "update Nutriment_produit_national set Gere_par = 'N'"
            myBaseConnector.LanceRequete(requete)
            ' Takes distinct name and code pairs. A name that appears under two world codes yields
            ' two pairs, so national products with that name are updated twice and the pair
            ' processed last sets Code_produit_orig.
            Dim listeProduitsMondiaux = (From source In db.ProduitMondial Select New With {Key .nomProduit = source.Nom, Key .codeProduit = source.Code_produit_mondial}).Distinct.ToList
            ' All national products are loaded once. The name match inside the loop then runs over
            ' this in-memory list instead of querying the database for each world product.
            Dim listeProduitsNationaux As List(Of ProduitNational) = (From source In db.ProduitNational Select source).ToList
            For Each produit In listeProduitsMondiaux
                Dim listePn As List(Of ProduitNational) = (From source In listeProduitsNationaux Where source.Nom = produit.nomProduit).ToList
                If listePn.Count() <> 0 Then
                    For Each pn As ProduitNational In listePn
                        ' A match is recorded as origin 'M' with the world product code, and
                        ' Code_entite_orig is cleared. The row is targeted by the product code and
                        ' country pair, because each national product is identified by both.
                        requete = "update Produit_national set Origine = 'M', Code_produit_orig = " & produit.codeProduit & ", Code_entite_orig = Null where Code_produit_national = " & pn.Code_produit_national & " and Code_pays = " & pn.Code_pays
                        myBaseConnector.LanceRequete(requete)
                        ' The nutrient rows of the same product and country get Gere_par 'M',
                        ' matching the origin just set on the product.
                        requete = "update Nutriment_produit_national set Gere_par = 'M' where Code_produit_national = " & pn.Code_produit_national & " and Code_pays = " & pn.Code_pays
                        myBaseConnector.LanceRequete(requete)
                    Next
                End If
            Next
            ' This call runs only when every update above has succeeded.
            OpenBaseSandifeed(False)
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' After a failure, the schema check runs only if PRODUIT_NATIONAL has no Origine
            ' column. The patch still returns False.
            If Not ExisteChampDansTable("PRODUIT_NATIONAL", "Origine") Then
                VerifierSchema(True)
            End If
            Return False
        End Try
    End Function
End Class
#End Region
#Region "patch 26"
Public Class Patch26
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 26
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Contrôle que l'éleveur 0 est bien 'COMMUN' et existe"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            Dim ret As Boolean = False
            ' A breeder that is both 'COMMUN' and code 0 means the patch has nothing to do, and it
            ' returns True.
            Dim listeElt As List(Of Eleveur) = (From source In db.Eleveur Where source.Nom_exploitation = "COMMUN" And source.Code_eleveur = 0 Select source).ToList()
            If listeElt.Count = 0 Then
                ' Otherwise it looks for 'COMMUN' under any code. An empty result means breeder 0
                ' must be created from scratch.
                listeElt = (From source In db.Eleveur Where source.Nom_exploitation = "COMMUN" Select source).ToList()
                If listeElt.Count = 0 Then
                    Dim requete As String
                    ' Creates breeder 0 using the base technician, region and country codes, with
                    ' Statut 1.
                    requete = "Insert into ELEVEUR(Code_eleveur,Nom,Code_user,Code_region_user,Code_technicien,Code_region,Code_pays,Statut) values(0,'COMMUN'," & CODE_TECHNICIEN_BASE
                    requete &= "," & CODE_REGION_BASE & "," & CODE_TECHNICIEN_BASE & "," & CODE_REGION_BASE & "," & CODE_PAYS_BASE & ",1)"
                    myBaseConnector.LanceRequete(requete)
                    ' Attaches breeder 0 to each breeding system, one row per system.
                    Dim listeObjets As List(Of SystemeElevage) = SystemeElevageViewModel.GetListeElements
                    For Each objet As SystemeElevage In listeObjets
                        requete = "Insert into SYSTEME_ELEVAGE_ELEVEUR(Code_systeme_elevage,Code_eleveur,Code_user,Code_region_user,Statut) values(" & objet.Code_systeme_elevage & ",0,"
                        requete &= CODE_TECHNICIEN_BASE & "," & CODE_REGION_BASE & ",1)"
                        myBaseConnector.LanceRequete(requete)
                    Next
                    ' One ATELIER_ELEVEUR row is added per race of each workshop, so a workshop
                    ' with no races in RaceAtelier gets no row.
                    For Each objet In AtelierViewModel.GetListeElements
                        Dim codeAtelier As Integer = objet.Code_atelier
                        Dim listeRaces As List(Of RaceAtelier) = (From source In db.RaceAtelier Where source.Code_atelier = codeAtelier Select source).ToList
                        For Each race As RaceAtelier In listeRaces
                            requete = "Insert into ATELIER_ELEVEUR(Code_atelier,Code_eleveur,Code_race,Code_user,Code_region_user,Statut) values(" & objet.Code_atelier & ",0,"
                            requete &= race.Code_race & "," & CODE_TECHNICIEN_BASE & "," & CODE_REGION_BASE & ",1)"
                            myBaseConnector.LanceRequete(requete)
                        Next
                    Next
                    Dim listePr As List(Of Production) = ProductionViewModel.GetListeElements()
                    For Each objet In listePr
                        requete = "Insert into PRODUCTION_ELEVEUR(Code_production,Code_eleveur,Code_user,Code_region_user,Statut) values(" & objet.Code_production & ",0,"
                        requete &= CODE_TECHNICIEN_BASE & "," & CODE_REGION_BASE & ",1)"
                        myBaseConnector.LanceRequete(requete)
                    Next
                    ret = True
                Else
                    ' Each 'COMMUN' breeder found under a non-zero code is handled in turn.
                    For Each elev As Eleveur In listeElt
                        Dim ancienCode As Integer = elev.Code_eleveur
                        ' This query runs again on each pass, so it sees code 0 once an earlier
                        ' pass has moved a breeder there. Example: with 'COMMUN' at codes 5 and 7,
                        ' the first pass moves 5 to 0 and sets ret. The second pass finds code 0
                        ' taken and a count of 2, so it shows the message, and ret stays True.
                        Dim listeElv As List(Of Eleveur) = (From source In db.Eleveur Where source.Code_eleveur = 0 Select source).ToList
                        If listeElv.Count = 0 Then
                            ' Foreign keys are dropped so Code_eleveur can be rewritten table by
                            ' table without constraint errors. The Finally block restores them
                            ' even when an update throws.
                            SupprimerForeignKeys("", False)
                            Try
                            ' Tables are taken in their Ordre sequence. Only tables that have a
                            ' CODE_ELEVEUR column have the rows of the old code moved to 0 with
                            ' statut 2.
                            Dim listeTables As List(Of TableDefinition) = (From source In db.TableDefinition Order By source.Ordre Select source).ToList
                            For Each table As TableDefinition In listeTables
                                If ExisteChampDansTable(table.Nom, "CODE_ELEVEUR") Then
                                    Dim requete As String = "update " & table.Nom & " set Code_eleveur = '0', statut = 2 where Code_eleveur = " & ancienCode
                                    myBaseConnector.LanceRequete(requete)
                                End If
                            Next
                            Finally
                                AjouterForeignKeys("")
                            End Try
                            ret = True
                        Else
                            ' If code 0 already exists and there is a single 'COMMUN' row, breeder
                            ' 0 is renamed 'COMMUN' with statut 2. The row under the other code is
                            ' left unchanged.
                            If listeElt.Count = 1 Then
                                Dim requete As String = "update ELEVEUR set Nom = 'COMMUN', statut = 2 where Code_eleveur = 0"
                                myBaseConnector.LanceRequete(requete)
                                ret = True
                            Else
                                ' With code 0 taken and several 'COMMUN' rows, nothing is changed
                                ' on this pass. The user is told to contact support, and ret is
                                ' not set here.
                                MsgBox(TraitementChaines.Traduire("La base contient deux éleveurs 'COMMUN', vous devez impérativement contacter HELPDESK !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                            End If
                        End If
                    Next
                End If
            Else
                ret = True
            End If
            Return ret
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' As in the other steps, an exception here returns False.
            Return False
        End Try
    End Function
End Class
#End Region
#Region "patch 27"
Public Class Patch27
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 27
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Reapplication de patch 23"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' SingleOrDefault throws when more than one record has code 23. The exception is
            ' caught below and the patch returns False.
            Dim patchTrouve As Patch = (From pt In db.Patch Where pt.Code_patch = 23 Select pt).SingleOrDefault()
            If Not IsNothing(patchTrouve) Then
                ' Deleting the stored record for patch 23 removes the trace of its application.
                ' When no record exists, nothing is deleted and the patch returns True.
                db.Patch.DeleteOnSubmit(patchTrouve)
                db.SubmitChanges()
            End If

            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try
    End Function
End Class
#End Region
#Region "patch 28"
Public Class Patch28
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 28
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Suppression des produit composes"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' The compose flag is cleared in both product tables, and then both composition tables
            ' are emptied, so no product remains composite.
            myBaseConnector.LanceRequete("Update Produit set compose = 0 where compose = 1")
            myBaseConnector.LanceRequete("Update Produit_regional set compose = 0 where compose = 1")
            myBaseConnector.LanceRequete("Delete from Composition_produit")
            myBaseConnector.LanceRequete("Delete from Composition_produit_regional")
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try
    End Function
End Class
#End Region
#Region "patch 29"
Public Class Patch29
    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 29
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Suppression des ration alternatives"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Alternative rations are the calculations whose name contains "~PREC".
            Dim listeRations As List(Of Calcul) = (From source In db.Calcul Where source.Nom.Contains("~PREC") Select source).ToList
            For Each ration As Calcul In listeRations
                ' A calculation that points back to this one through Code_calcul_prec, for the
                ' same user and region, means the ration is still in a chain. In that case it is
                ' left untouched.
                Dim calculSuivant = (From source In db.Calcul Where source.Code_calcul_prec = ration.Code_calcul And source.Code_user = ration.Code_user And source.Code_region_user = ration.Code_region_user Select source).FirstOrDefault()
                If IsNothing(calculSuivant) Then
                    ' A ration that can be removed is deleted through the view model. Otherwise it
                    ' is kept and renamed.
                    If CalculViewModel.CalculSupprimable(ration.Code_calcul, ration.Code_user, ration.Code_region_user) Then
                        CalculViewModel.SupprimerCalcul(ration.Code_calcul, ration.Code_user, ration.Code_region_user)
                    Else
                        ' Replace changes every "~PREC" in the name, so "Ration~PREC" becomes
                        ' "Ration1".
                        ration.Nom = Replace(ration.Nom, "~PREC", "1")
                        ' Each rename is saved at once, one SubmitChanges per kept ration.
                        db.SubmitChanges()
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try
    End Function
End Class
#End Region
