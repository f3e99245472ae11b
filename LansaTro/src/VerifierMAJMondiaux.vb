' Runs the world-level data update. ForcerMaj deletes the update-state rows of every table of type
' 1 and resets the stored update date. SauvegarderEtatMAJ records DateMajASauvegarder once an
' update is done. The name methods derive the date file and archive names from the ITypeMAJ passed
' in.
Imports System.Reflection

''' <summary>
''' GetPrepareMAJ pairs this checker with PrepareMajMondial; the base date comes from
''' BaseViewModel's element.
''' </summary>
Public Class VerifierMAJMondiaux
    Inherits IVerifierMAJDonnees
    Public Overrides Property DateMajASauvegarder As Date?

    Public Overrides Sub ForcerMaj()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' Only table names of type 1 are collected, and only their rows for
            ' CODE_TECHNICIEN_BASE and CODE_REGION_BASE are removed below.
            Dim exceptNom = (From source In db.TableDefinition
                             Where source.Type_table = 1
                             Select source.Nom).ToList

            For Each arg In exceptNom
                ' Copying the loop variable gives each query its own table name instead of sharing
                ' the loop variable.
                Dim t = arg
                db.EtatMAJ.DeleteAllOnSubmit(From ar In db.EtatMAJ
                                             Where ar.Nom_table = t And ar.Code_user = CODE_TECHNICIEN_BASE And
                                                   ar.Code_region_user = CODE_REGION_BASE)
            Next

            ' The deletions are only queued until this call. If it or an earlier step throws, the
            ' error is logged and the date reset below is skipped.
            db.SubmitChanges()
            BaseViewModel.ReinitialiserAJourDateMAJ()
        Catch ex As Exception

            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Public Overrides Sub SauvegarderEtatMAJ()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        BaseViewModel.MettreAJourDateMAJ(DateMajASauvegarder)
        NutrimentModel.RafraichitOrdreAffichageNutriments()
    End Sub

    Public Overrides Function GetNomFichierDate(ByVal typeMaj As ITypeMAJ) As Object

        Dim nomFichier = typeMaj.RenvoieNomFichierDateReference()
        Return nomFichier
    End Function

    Public Overrides Function GetNomArchive(ByVal typeMaj As ITypeMAJ) As Object
        Dim nomFichier = typeMaj.RenvoieNomFichierMAJ()

        ' Only production archives get "_v2": "maj_donnees" becomes "maj_donnees_v2", while the
        ' test name "maj_donnees_test" is used as is.
        If TypeOf typeMaj Is TypeMAJProduction Then
            nomFichier += "_v2"

        End If

        Return nomFichier
    End Function

    Public Overrides Function RenvoieDateMajBase() As Date?
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim base = BaseViewModel.GetElement()
        Return base.Date_maj_txt
    End Function

    Public Overrides Function GetPrepareMAJ() As PreparationMaj
        Return New PrepareMajMondial()
    End Function
End Class
