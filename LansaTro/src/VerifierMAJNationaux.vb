' Runs the country-level update for CODE_PAYS_BASE. ForcerMaj removes update-state rows for tables
' of type 2 and resets the country date. SauvegarderEtatMAJ stores DateMajASauvegarder in that
' country's ParamPays row. The name methods adjust the ITypeMAJ names by the Icownic flag.
' Sub-folder names derive from the country: RenvoieSousDossier asks GestionDonnees.RenvoieNom,
' RenvoieSousDossierLocal reads the name held by PaysViewModel.
Imports System.Reflection

Public Class VerifierMAJNationaux
    Inherits IVerifierMAJDonnees
    Public Overrides Property DateMajASauvegarder As Date?

    Public Overrides Function RenvoieSousDossier() As String

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' The country code is passed as text; the remaining arguments select how RenvoieNom builds
        ' the name.
        Return GestionDonnees.RenvoieNom(CStr(CODE_PAYS_BASE), "PAYS", "", "", "", False, True, True, "")
    End Function

    Public Overrides Sub ForcerMaj()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            ' Same clearing as the world level but for tables of type 2. The EtatMAJ rows are
            ' still filtered by the technician and region base codes, not by country.
            Dim exceptNom = (From source In db.TableDefinition
                             Where source.Type_table = 2
                             Select source.Nom).ToList

            For Each arg In exceptNom
                Dim t = arg
                db.EtatMAJ.DeleteAllOnSubmit(From ar In db.EtatMAJ
                                             Where ar.Nom_table = t And ar.Code_user = CODE_TECHNICIEN_BASE And
                                                   ar.Code_region_user = CODE_REGION_BASE)
            Next

            db.SubmitChanges()
            ' Reached only when the deletions were submitted; any failure above goes to the catch
            ' and leaves the country date alone.
            ParamViewModel.ReinitialiserAJourDateMAJPays()
        Catch ex As Exception

            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Public Overrides Function RenvoieDateMajBase() As Date?
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        ' The base date here is the country's, unlike the world level, which reads BaseViewModel.
        Return ParamViewModel.RenvoieDateMajPays()
    End Function

    Public Overrides Function RenvoieSousDossierLocal() As String
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Return PaysViewModel.GetElementByCode(CODE_PAYS_BASE).Nom
    End Function

    Public Overrides Function GetPrepareMAJ() As PreparationMaj
        Return New PrepareMajNational()
    End Function

    Public Overrides Function RenvoieAdditifMAJLocal() As String
        ' Unlike RenvoieSousDossier, this passes "FR" and False as its eighth argument, so the two
        ' names can differ.
        Return GestionDonnees.RenvoieNom(CStr(CODE_PAYS_BASE), "PAYS", "", "FR", "", False, True, False, "")
    End Function

    Public Overrides Function GetNomFichierDate(ByVal typeMaj As ITypeMAJ) As Object
        Dim nomFichier = typeMaj.RenvoieNomFichierDate()
        ' Only the extension is rewritten: "DATE_MAJ.TXT" becomes "DATE_MAJ_ICOWNIC.TXT", and the
        ' test "DATE_MAJ_TEST.TXT" becomes "DATE_MAJ_TEST_ICOWNIC.TXT".
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            nomFichier = Replace(nomFichier, ".TXT", "_ICOWNIC.TXT")
        End If

        Return nomFichier
    End Function

    Public Overrides Function GetNomArchive(ByVal typeMaj As ITypeMAJ) As Object
        Dim nomArchive = typeMaj.RenvoieNomFichierMAJ()
        ' With the flag set, "maj_donnees" becomes "maj_donnees_icownic". Unlike the world level,
        ' no "_v2" suffix is ever added.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            nomArchive += "_icownic"
        End If

        Return nomArchive
    End Function

    Public Overrides Sub SauvegarderEtatMAJ()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            ' SingleOrDefault returns Nothing when the country has no row and throws if it has
            ' several; that exception lands in the catch.
            Dim majEnCours = (From source In db.ParamPays
                              Where source.Code_pays = CODE_PAYS_BASE).SingleOrDefault()
            If Not IsNothing(majEnCours) Then
                ' The stored date only moves forward: it is written when empty or when the new
                ' date is later, so an older DateMajASauvegarder leaves the stored date in place.
                If IsNothing(majEnCours.Date_maj_pays_txt) OrElse DateMajASauvegarder > majEnCours.Date_maj_pays_txt Then
                    majEnCours.Date_maj_pays_txt = DateMajASauvegarder
                End If
            Else
                ' The first save for this country creates its row, carrying the new date directly.
                majEnCours = New ParamPays
                majEnCours.Code_pays = CODE_PAYS_BASE
                majEnCours.Date_maj_pays_txt = DateMajASauvegarder
                db.ParamPays.InsertOnSubmit(majEnCours)
            End If
            db.SubmitChanges()
        Catch ex As Exception
            ' Failures go to EcritLog and are not rethrown.
            EcritLog(ex.ToString)
        End Try

    End Sub
End Class
