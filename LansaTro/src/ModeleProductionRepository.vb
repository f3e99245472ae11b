' Reads and maintains the ModeleProduction link rows between models and productions through the
' shared db context. The lookups return production codes for a model, or the non-obsolete models
' for a production. The deletes and inserts queue their changes on db and commit them with one
' SubmitChanges per call. When a write fails, the error is logged and the queued changes are
' cleared through GestionBase so the shared context holds no pending changes.
Imports System.Reflection
''' <summary>
''' Shared helpers over db.ModeleProduction; queries and inserts are scoped to
''' CODE_TECHNICIEN_BASE and CODE_REGION_BASE unless a user and region code are passed.
''' </summary>
Public Class ModeleProductionRepository

    ''' <summary>
    ''' Any negative user or region code, including the default -1, falls back to the base
    ''' constants. For example, GetListeProductions(5) returns the production codes linked to model
    ''' 5 for the base technician and region. On error it returns Nothing rather than an empty list,
    ''' so callers must test for it.
    ''' </summary>
    Public Shared Function GetListeProductions(codeModele As Integer, Optional codeUser As Integer = -1, Optional codeRegionUser As Integer = -1) As List(Of Integer)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            If (codeUser < 0) Then
                codeUser = Declarations.CODE_TECHNICIEN_BASE
            End If

            If (codeRegionUser < 0) Then
                codeRegionUser = Declarations.CODE_REGION_BASE
            End If
            Return (From prod In db.ModeleProduction
                                Where prod.Code_modele = codeModele And prod.Code_user = codeUser And prod.Code_region_user = codeRegionUser
                                Select prod.Code_production).ToList
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Results are sorted by Nom. On error the exception text is logged and an empty list is
    ''' returned, unlike GetListeProductions.
    ''' </summary>
    Public Shared Function GetListeModeles(codeProduction As Integer, Optional codeModele As Integer = -1) As List(Of Modele)

        Try


            If (codeModele >= 0) Then
                ' Obsolete models are kept out, except the one matching codeModele, so a model
                ' already chosen still appears even if obsolete. A null Obsolete counts as False.
                Return (From impr In db.ModeleProduction
                                 Where impr.Code_production = codeProduction And impr.Code_user = Declarations.CODE_TECHNICIEN_BASE And impr.Code_region_user = Declarations.CODE_REGION_BASE And (impr.ModeleX.Obsolete.GetValueOrDefault = False Or impr.ModeleX.Code_modele = codeModele)
                                 Select impr.ModeleX).OrderBy(Function(ModeleX) ModeleX.Nom).ToList
            Else

                ' With no codeModele given, every obsolete model is excluded.
                Return (From impr In db.ModeleProduction
                                 Where impr.Code_production = codeProduction And impr.Code_user = Declarations.CODE_TECHNICIEN_BASE And impr.Code_region_user = Declarations.CODE_REGION_BASE And impr.ModeleX.Obsolete.GetValueOrDefault = False
                                 Select impr.ModeleX).OrderBy(Function(ModeleX) ModeleX.Nom).ToList
            End If
        Catch ex As Exception

            GestionApplication.EcritLog(ex.ToString)
            Return (New List(Of Modele))

        End Try
    End Function

    ''' <summary>
    ''' Finds base-scope link rows whose model code no longer appears among the base-scope Modele
    ''' rows, and deletes them.
    ''' </summary>
    Public Shared Sub ValiderCoherenceTabe()
        Try

            Dim listeModeleProduction = (From listeCar In db.ModeleProduction
                                        Where listeCar.Code_user = Declarations.CODE_TECHNICIEN_BASE And listeCar.Code_region_user = Declarations.CODE_REGION_BASE Select listeCar.Code_modele).Distinct
            Dim listeCodeCar = (From listeCar In db.Modele Where listeCar.Code_user = Declarations.CODE_TECHNICIEN_BASE And listeCar.Code_region_user = Declarations.CODE_REGION_BASE Select listeCar.Code_modele).Distinct


            ' Cleanup runs only when the two distinct code counts differ. Each Count runs as its
            ' own query.
            If listeModeleProduction.Count <> listeCodeCar.Count Then

                ' Alors contrôle service
                Dim listeModeleAsupprimer = (From cor In db.ModeleProduction
                                            Where Not listeCodeCar.ToList.Contains(cor.Code_modele) _
                                            And cor.Code_user = Declarations.CODE_TECHNICIEN_BASE And cor.Code_region_user = Declarations.CODE_REGION_BASE
                                            Select cor).ToList

                ' All orphan rows are queued first, then removed in a single submit.
                db.ModeleProduction.DeleteAllOnSubmit(listeModeleAsupprimer)
                db.SubmitChanges()


            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)

            ' Drops the changes the failed submit left queued on the shared db, so a later
            ' SubmitChanges does not send them again.
            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every link row for the model within the resolved user and region. Negative codes
    ''' fall back to the base constants. Failures are logged and rolled back, not rethrown.
    ''' </summary>
    Public Shared Sub SupprimerByCodeModele(codeModele As Integer, Optional codeUser As Integer = -1, Optional codeRegionUser As Integer = -1)

        Try
            If (codeUser < 0) Then
                codeUser = Declarations.CODE_TECHNICIEN_BASE
            End If

            If (codeRegionUser < 0) Then
                codeRegionUser = Declarations.CODE_REGION_BASE
            End If
            db.ModeleProduction.DeleteAllOnSubmit(From ar In db.ModeleProduction
                                              Where ar.Code_modele = codeModele And ar.Code_user = codeUser And ar.Code_region_user = codeRegionUser)
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)

            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
        End Try

    End Sub

    ''' <summary>
    ''' For each production whose Etat.EstSelectionne is set, adds a link to codeModele in the base
    ''' scope with Statut 1. Unselected productions are skipped.
    ''' </summary>
    Public Shared Sub AjouerElement(ProductionEnCours As List(Of Production), codeModele As Integer)
        Try

            For Each prod In ProductionEnCours
                If (prod.Etat.EstSelectionne) Then
                    Dim modeleProduction = New ModeleProduction With {.Code_modele = codeModele, .Code_production = prod.Code_production, .Code_user = Declarations.CODE_TECHNICIEN_BASE, .Code_region_user = Declarations.CODE_REGION_BASE, .Statut = 1}
                    db.ModeleProduction.InsertOnSubmit(modeleProduction)
                End If
            Next

            ' One submit covers every insert; on failure all of them are discarded together and the
            ' error goes on to the caller, whose transaction then keeps the old links.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)

            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
            ' A bare Throw rethrows the original exception with its stack trace, after the pending
            ' inserts have been cleared.
            Throw
        End Try

    End Sub

End Class
