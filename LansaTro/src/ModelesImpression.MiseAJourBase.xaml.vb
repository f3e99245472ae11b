' Saves edits to the page's current print template, using the breeder (ELEVEUR), regional or
' national tables according to EcranModeleEnCours. One routine deletes the template's button
' characteristics in a single SubmitChanges and returns a Boolean for success. The other replaces
' the template's production links inside a transaction begun through GestionBase. Both cast
' ModeleEnCours to the entity type for the current level. On an exception, both log it and call
' GestionBase.DiscardInsertsAndDeletes.
Imports System.Reflection
Imports Declarations
Imports System.Data.Linq.SqlClient
Imports System.Data.Linq
Imports System.Data.SqlServerCe
Partial Public Class ModelesImpression
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' SauvegarderProductions reads this list; for regional and national templates, only entries
    ''' whose Etat.EstSelectionne is true become link rows.
    ''' </summary>
    Private ProductionEnCours As List(Of Production)

#Region "updatedb"

    ''' <summary>
    ''' Queues deletion of every characteristic row whose template code matches ModeleEnCours, then
    ''' submits. If EcranModeleEnCours matches no case, nothing is queued, but SubmitChanges still
    ''' runs and True is returned. False means an exception was logged.
    ''' </summary>
    Private Function SupprimerCaracteristiques() As Boolean
        Call Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            Select Case EcranModeleEnCours
                Case Declarations.Location.ELEVEUR
                    db.CaracteristiqueModeleBouton.DeleteAllOnSubmit(From ar In db.CaracteristiqueModeleBouton Where ar.Code_modele = DirectCast(ModeleEnCours, Modele).Code_modele)
                Case Declarations.Location.REGIONAL
                    db.CaracteristiqueModeleRegionalBouton.DeleteAllOnSubmit(From ar In db.CaracteristiqueModeleRegionalBouton Where ar.Code_modele_regional = DirectCast(ModeleEnCours, ModeleRegional).Code_modele_regional)
                Case Declarations.Location.NATIONAL
                    db.CaracteristiqueModeleNationalBouton.DeleteAllOnSubmit(From ar In db.CaracteristiqueModeleNationalBouton Where ar.Code_modele_national = DirectCast(ModeleEnCours, ModeleNational).Code_modele_national)
            End Select
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            ' Runs after a failed submit, while the delete requests queued above may still be
            ' pending on the shared db context.
            Call GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the template's production links. Old rows are deleted first, then only the
    ''' selected productions are inserted, both within one transaction.
    ''' </summary>
    Private Sub SauvegarderProductions()
        Call Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim connexionOuverteIci As Boolean = False
        Try
            ' The returned flag is kept so that FinirTransaction in Finally receives it on both
            ' success and failure.
            connexionOuverteIci = GestionBase.DebuterTransaction()
            Select Case EcranModeleEnCours
                Case Declarations.Location.ELEVEUR
                    ' Breeder links are removed by the repository, keyed on template code, user
                    ' code and user region code, not by a LINQ query here.
                    Call ModeleProductionRepository.SupprimerByCodeModele(DirectCast(ModeleEnCours, Modele).Code_modele, DirectCast(ModeleEnCours, Modele).Code_user, DirectCast(ModeleEnCours, Modele).Code_region_user)
                Case Declarations.Location.REGIONAL
                    ' Only rows under CODE_REGION_BASE are deleted, the same region code given to
                    ' the rows inserted below. The national branch scopes the same way by
                    ' CODE_PAYS_BASE.
                    db.ModeleRegionalProduction.DeleteAllOnSubmit(From np As ModeleRegionalProduction In db.ModeleRegionalProduction Where np.Code_modele_regional = DirectCast(ModeleEnCours, ModeleRegional).Code_modele_regional And np.Code_region = CODE_REGION_BASE)
                Case Declarations.Location.NATIONAL
                    db.ModeleNationalProduction.DeleteAllOnSubmit(From np As ModeleNationalProduction In db.ModeleNationalProduction Where np.Code_modele_national = DirectCast(ModeleEnCours, ModeleNational).Code_modele_national And np.Code_pays = CODE_PAYS_BASE)
            End Select
            ' Deletions are submitted here on their own, before any new row is queued. The inserts
            ' below go in a separate SubmitChanges, in the same transaction.
            db.SubmitChanges()

            Select Case EcranModeleEnCours
                Case Declarations.Location.ELEVEUR
                    ' The whole list is passed as is, whereas the regional and national branches
                    ' filter on Etat.EstSelectionne themselves.
                    Call ModeleProductionRepository.AjouerElement(ProductionEnCours, CInt(ModeleEnCours.Code_modele))
                Case Declarations.Location.REGIONAL
                    For Each Production As Production In ProductionEnCours
                        ' Unselected productions produce no row, so with nothing selected the
                        ' template is left with no links under the base code.
                        If Production.Etat.EstSelectionne Then
                            Dim ProductionARegional As New ModeleRegionalProduction
                            ProductionARegional.Code_modele_regional = CInt(ModeleEnCours.Code_modele_regional)
                            ProductionARegional.Code_production = Production.Code_production
                            ProductionARegional.Code_region = CODE_REGION_BASE
                            ProductionARegional.Statut = 1
                            db.ModeleRegionalProduction.InsertOnSubmit(ProductionARegional)
                        End If
                    Next
                Case Declarations.Location.NATIONAL
                    For Each Production As Production In ProductionEnCours
                        If Production.Etat.EstSelectionne Then
                            Dim ProductionANational As New ModeleNationalProduction
                            ProductionANational.Code_modele_national = CInt(ModeleEnCours.Code_modele_national)
                            ProductionANational.Code_production = Production.Code_production
                            ProductionANational.Code_pays = CODE_PAYS_BASE
                            ProductionANational.Statut = 1
                            db.ModeleNationalProduction.InsertOnSubmit(ProductionANational)
                        End If
                    Next
            End Select
            db.SubmitChanges()
            ' Commit happens only after both submits succeed; if either throws, the Catch rolls
            ' back the deletions and inserts together.
            db.Transaction.Commit()
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
            ' Rollback is guarded because the exception may occur before db.Transaction exists.
            ' The exception is logged and not rethrown.
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            Call GestionBase.DiscardInsertsAndDeletes()
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try
    End Sub
#End Region
End Class
