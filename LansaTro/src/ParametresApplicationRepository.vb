Imports System.Data.Linq.SqlClient
Imports System.Linq.Expressions

''' <summary>
''' Reads and writes rows of the Param table through LINQ to SQL, with each method opening its own
''' Baseminenix context and disposing it before returning. Rows are matched on technician, region
''' and country codes. One method updates the row for the current base codes, one inserts a row for
''' the INI technician, and two read one row or all rows. Each method logs its entry, catches any
''' exception and logs it, then returns False, Nothing or an empty list instead of throwing.
''' </summary>
Public Class ParametresApplicationRepository

    ''' <summary>
    ''' Sauvegarde les paramètres de l'application en cours
    ''' </summary>
    ''' <param name="parametresApplication">paramètres en cours</param>
    Friend Function SauvegarderDonneesEnCours(parametresApplication As ParametresApplication.Base.ParamApplication) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Using db As New Baseminenix

                ' Only the first row matching all three base codes is updated, even if several
                ' match.
                Dim parametre = (From source In db.Param Where source.Code_technicien = CODE_TECHNICIEN_BASE _
                                     And source.Code_region = CODE_REGION_BASE And source.Code_pays = CODE_PAYS_BASE).FirstOrDefault


                ' When no row matches, nothing is written, yet the method still returns True.
                If Not IsNothing(parametre) Then
                    parametre.Code_presentation = parametresApplication.Code_presentation
                    parametre.Logo = parametresApplication.Logo
                    parametre.Centralisation = parametresApplication.Centralisation
                    parametre.Date_envoi_centralisation = parametresApplication.DateEnvoieCentralisation
                    parametre.Utilisateur_unique = parametresApplication.UtilisateurUnique

                    db.SubmitChanges()
                End If

            End Using

        Catch ex As Exception

            ' Any failure in the query or the submit ends here, so False means the save cannot be
            ' relied on.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False

        End Try

        Return True
    End Function

    ''' <summary>
    ''' création des paramètres par défaut pour le technicien représentation INI
    ''' </summary>
    Friend Sub CreerParamParDefaut()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Using db As New Baseminenix

                Dim parametre As New Param

                parametre.Code_technicien = CODE_TECHNICIEN_INI

                Dim listeRegionsByTechnicien = TechnicienRepository.GetListeRegionsByTechnicien(CODE_TECHNICIEN_INI)
                ' On an empty region list, FirstOrDefault yields Nothing, so reading Code_region
                ' throws; the catch below logs it and no row is inserted.
                parametre.Code_region = listeRegionsByTechnicien.FirstOrDefault().Code_region

                ' The country is the first one listed for that first region, and an empty list
                ' ends the same way.
                Dim codePaysBase = RegionRepository.GetListePaysByRegion(parametre.Code_region).FirstOrDefault().Code_pays
                parametre.Code_pays = codePaysBase

                'code présentation
                parametre.Code_presentation = GestionInterfaces.ApplicationJalveLio.Code_presentation

                parametre.Nom = NOM_TECHNICIEN_INI

                parametre.Centralisation = False
                parametre.Date_envoi_centralisation = Nothing

                db.Param.InsertOnSubmit(parametre)
                ' A failed insert is only logged, so the caller cannot tell whether the row
                ' exists.
                db.SubmitChanges()

            End Using

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

    End Sub


    ''' <summary>
    ''' récupère un paramètres par son Code
    ''' </summary>
    ''' <returns>Param</returns>
    Friend Function GetElement(codeTechnicienBase As Integer, codeRegionBase As Integer, codePaysBase As Integer) As Param

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Using db As New Baseminenix
                ' FirstOrDefault runs the query before Using disposes the context, so the returned
                ' entity is no longer attached to it.
                Return (From source In db.Param Where source.Code_technicien = codeTechnicienBase _
                        And source.Code_region = codeRegionBase And source.Code_pays = codePaysBase).FirstOrDefault()
            End Using

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

        ' Reached only after an exception; when no row matches, Nothing comes from the query
        ' instead.
        Return Nothing

    End Function

    ''' <summary>
    ''' récupérer tous les paramètres
    ''' </summary>
    ''' <returns>liste de paramètres</returns>
    Friend Function GetAllElements() As List(Of Param)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try

            Using db As New Baseminenix
                ' ToList materialises every row while the context is still open, because a
                ' deferred query could not run after disposal.
                Return (From source In db.Param).ToList

            End Using

        Catch ex As Exception

            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

        ' Reached only after an exception, so callers get an empty list rather than Nothing.
        Return New List(Of Param)

    End Function


End Class
