' Saves the product quantities and nutrient contents of the current batch for the local technician
' and region. SauvegarderRation replaces the batch's quantity rows inside a transaction.
' SauvegarderNutriments reads those saved rows back from the database and pairs them with the
' current calculation's nutrient values, so it reflects whatever ration was saved before it runs.
' On any exception, both methods report the error and call GestionBase.DiscardInsertsAndDeletes.
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports LansaTro.Logger
Imports LansaTro.Declarations

Partial Public Class EpuisetteViewModel

#Region "Fonctions"
    Private Sub SauvegarderRation(ration As List(Of QuantiteProduitEpuisette))
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        ' The flag returned by DebuterTransaction goes to FinirTransaction in Finally, so the
        ' transaction is finished on success and on error alike.
        Dim connexionOuverteIci As Boolean = False
        Try
            connexionOuverteIci = DebuterTransaction()
            db.QuantiteProduitEpuisette.DeleteAllOnSubmit((From pe As QuantiteProduitEpuisette In db.QuantiteProduitEpuisette Where pe.Code_epuisette = EpuisetteEnCours.Code_epuisette And pe.Code_user = CODE_TECHNICIEN_BASE And pe.Code_region_user = CODE_REGION_BASE))
            ' Deletes are submitted before any insert, inside one transaction, so a failed insert
            ' rolls the deletes back.
            db.SubmitChanges()
            ' Each entry gets the current batch code and Statut 1, while Code_user and
            ' Code_region_user are left as the caller set them.
            For Each qpe In ration
                qpe.Code_epuisette = EpuisetteEnCours.Code_epuisette
                qpe.Statut = 1
                db.QuantiteProduitEpuisette.InsertOnSubmit(qpe)
            Next
            db.SubmitChanges()
            ' The commit is reached only after both submits succeed.
            db.Transaction.Commit()
        Catch ex As Exception
            ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps with the batch the nutrient contents its calculation gave each product of the saved
    ''' ration, by product name, as the saved batch reads them back. Only the local technician's
    ''' rows are replaced.
    ''' </summary>
    Private Sub SauvegarderNutriments()
        EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        ' Unlike SauvegarderRation, no transaction is started here, so the delete submitted first
        ' is separate from the later insert submit.
        Try
            Dim codeEpuisette = EpuisetteEnCours.Code_epuisette, codeCalcul = CalculEnCours.Code_calcul
            db.NutrimentProduitEpuisette.DeleteAllOnSubmit(From ne In db.NutrimentProduitEpuisette Where ne.Code_epuisette = codeEpuisette And ne.Code_user = CODE_TECHNICIEN_BASE And ne.Code_region_user = CODE_REGION_BASE)
            db.SubmitChanges()
            Dim listeProduits = (From pe In db.QuantiteProduitEpuisette Where pe.Code_epuisette = codeEpuisette And pe.Code_user = CODE_TECHNICIEN_BASE And pe.Code_region_user = CODE_REGION_BASE).ToList
            For Each prod In listeProduits
                Dim codeProduit = prod.Code_produit
                ' For each saved product, every nutrient row of the current calculation with the
                ' same product code is copied: three products with five nutrients each give
                ' fifteen new rows.
                For Each nut In (From cal In db.NutrimentProduitCalcul Where cal.Code_calcul = codeCalcul And cal.Code_produit = codeProduit And cal.Code_user = CODE_TECHNICIEN_BASE And cal.Code_region_user = CODE_REGION_BASE).ToList
                    db.NutrimentProduitEpuisette.InsertOnSubmit(New NutrimentProduitEpuisette With {.Code_epuisette = codeEpuisette, .Nom_produit = prod.Nom_produit, .Code_nutriment = nut.Code_nutriment,
                                                                .Valeur = nut.Valeur, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE})
                Next
            Next
            ' All inserts go to the database in this single submit, after both loops.
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
#End Region

End Class
