' Reads and writes the Evremex parameter tables (formulas, mixes, usage modes, regional tariffs
' and plants) through one short-lived Basesandeasy context per call, disposed by its Using block.
' Every query is restricted to the application code from GestionInterfaces.ApplicationJalveLio, so
' rows of other applications never come back. Each method first passes its MethodInfo to
' EcritFunctionName. On any exception it hands the exception to ErrorMessage and swallows it,
' returning a fallback (Nothing, 0 or an empty string) where it has a result, so callers must test
' what they get.
Imports System.Reflection
Imports LansaTro.Evremex.DAO

Namespace Evremex
Public Class EvremexParametresRepository

#Region "Formules"

    ''' <summary>
    ''' Returns the application's non-obsolete formulas in database order: an empty list when none
    ''' match, Nothing on failure.
    ''' </summary>
    Public Shared Function GetListeFormules() As List(Of EvremexFormule)
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Using dbSandEasy As New Basesandeasy
                ' ToList runs the query while the context is still open; a bare query returned
                ' from here would execute only after the Using block had disposed the context.
                Return (From cp In dbSandEasy.EvremexFormule Where cp.Obsolete = False And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select cp).ToList
            End Using
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Uses the same filter as the parameterless overload, further restricted to the given codes
    ''' through an SQL IN list. Codes that match no active row are dropped, and a code repeated in
    ''' the input still yields its row once.
    ''' </summary>
    Public Shared Function GetListeFormules(ByVal listeCodes As List(Of Integer)) As List(Of EvremexFormule)
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Using dbSandEasy As New Basesandeasy
                Return (From cp In dbSandEasy.EvremexFormule Where cp.Obsolete = False And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And listeCodes.Contains(cp.Code_evremex_formule) Select cp).ToList
            End Using
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up a formula code by its exact text and, unlike the list overloads, includes obsolete
    ''' rows. If two rows of the application share the text, SingleOrDefault throws, and the Catch
    ''' turns that into Nothing.
    ''' </summary>
    Public Shared Function GetListeFormules(ByVal formule As String) As Integer?
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Using dbSandEasy As New Basesandeasy
                Return (From cp In dbSandEasy.EvremexFormule Where cp.Formule = formule And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select cp.Code_evremex_formule).SingleOrDefault
            End Using
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserts a new active formula (Statut 1) and returns its code, or 0 when the insert failed.
    ''' The key comes from GestionDonnees.NewCode for EVREMEX_FORMULE rather than from the database,
    ''' so it is known before SubmitChanges.
    ''' </summary>
    Public Shared Function AjouterFormule(ByVal formule As String) As Integer
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim codeRet As Integer = 0

        Try

            Using dbSandEasy As New Basesandeasy
                Dim nouvelleFormule As New EvremexFormule
                nouvelleFormule.Formule = formule
                nouvelleFormule.Code_evremex_formule = GestionDonnees.NewCode("EVREMEX_FORMULE")
                nouvelleFormule.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application

                ' Captured before the insert so the caller receives the key; the Catch resets it
                ' to 0 so that no code is returned for a row that was never written.
                codeRet = nouvelleFormule.Code_evremex_formule

                nouvelleFormule.Statut = 1
                dbSandEasy.EvremexFormule.InsertOnSubmit(nouvelleFormule)

                ' Nothing reaches the database until this call, and an exception raised here lands
                ' in the Catch.
                dbSandEasy.SubmitChanges()
            End Using

        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            codeRet = 0
        End Try

        Return codeRet
    End Function

#End Region

#Region "Mix"

    ''' <summary>
    ''' Fetches one mix by code within the application. It returns Nothing when the row is absent
    ''' and also on failure, because leMix keeps its initial Nothing and the error is only reported.
    ''' </summary>
    Public Shared Function GetMix(ByVal codeMix As Integer) As EvremexMix
        EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim leMix As EvremexMix = Nothing

        Try
            Using dbSandEasy As New Basesandeasy
                leMix = (From cm In dbSandEasy.EvremexMix Where cm.Code_evremex_mix = codeMix _
                         And cm.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application).SingleOrDefault()
            End Using
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try

        Return leMix
    End Function

    ''' <summary>
    ''' Returns all mixes of the application, unordered and without any obsolete filter.
    ''' </summary>
    Friend Shared Function ChargerListeMixes() As List(Of EvremexMix)
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeMixes As New List(Of EvremexMix)

            Using dbSandEasy As New Basesandeasy
                listeMixes = (From cm In dbSandEasy.EvremexMix Where cm.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select cm).ToList()
            End Using

            Return listeMixes

        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Formule"

    ''' <summary>
    ''' Returns the usage mode for one atelier, base and formula triple, or Nothing when no row
    ''' exists. Several rows for the same triple make SingleOrDefault throw, which is reported and
    ''' also yields Nothing.
    ''' </summary>
    Friend Shared Function GetModesEmploi(ByVal codeAtelier As Integer, ByVal codeBase As Integer, ByVal codeFormule As Integer) As EvremexModeEmploi
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim monModEmploi As New EvremexModeEmploi

            Using dbSandEasy As New Basesandeasy
                monModEmploi = (From meBase In dbSandEasy.EvremexModeEmploi Where meBase.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                And meBase.Code_atelier = codeAtelier And meBase.Code_evremex_base = codeBase And meBase.Code_evremex_formule = codeFormule).SingleOrDefault

            End Using
            Return monModEmploi
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the application's active formulas sorted by their text; it differs from the public
    ''' GetListeFormules only by the Order By.
    ''' </summary>
    Friend Shared Function GetListeFomules() As List(Of EvremexFormule)
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeFormules As New List(Of EvremexFormule)()

            Using dbSandEasy As New Basesandeasy

                listeFormules = (From cp In dbSandEasy.EvremexFormule Where cp.Obsolete = False And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select cp Order By cp.Formule).ToList

            End Using

            Return listeFormules
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the formulas used by an atelier. The double From with equality conditions is an inner
    ''' join of formulas to usage modes on formula code and application, and only modes whose Valeur
    ''' is set count. A formula with modes for two bases in the same atelier, say bases 3 and 7,
    ''' joins twice, and Distinct reduces it to one entry.
    ''' </summary>
    Friend Shared Function GetListeFomules(ByVal codeAtelier As Integer) As List(Of EvremexFormule)
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeFormules As New List(Of EvremexFormule)()

            Using dbSandEasy As New Basesandeasy

                listeFormules = (From cp In dbSandEasy.EvremexFormule, leModEmploi In dbSandEasy.EvremexModeEmploi _
                                 Where cp.Code_evremex_formule = leModEmploi.Code_evremex_formule _
                                 And leModEmploi.Code_atelier = codeAtelier And cp.Obsolete = False _
                                 And leModEmploi.Valeur.HasValue _
                                 And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                 And cp.Code_application_jalvelio = leModEmploi.Code_application_jalvelio _
                                 Select cp Distinct).ToList
            End Using

            Return listeFormules
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

#Region "formule privées"

#End Region

    ''' <summary>
    ''' Returns the active formulas whose codes appear in the list, as the public list-taking
    ''' overload of GetListeFormules does.
    ''' </summary>
    Friend Shared Function GetListeFomules(ByVal listeCodesFormule As List(Of Integer)) As List(Of EvremexFormule)
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeFormules As New List(Of EvremexFormule)()

            Using dbSandEasy As New Basesandeasy

                listeFormules = (From cp In dbSandEasy.EvremexFormule Where cp.Obsolete = False And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And listeCodesFormule.Contains(cp.Code_evremex_formule)).Distinct.ToList

            End Using

            Return listeFormules
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns a formula code by exact text, obsolete rows included. The Catch's Return Nothing
    ''' becomes 0 in an Integer function, so a failure, including duplicate texts that make
    ''' SingleOrDefault throw, returns 0.
    ''' </summary>
    Friend Shared Function GetCodeFomule(ByVal formule As String) As Integer
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try

            Using dbSandEasy As New Basesandeasy
                Return (From cp In dbSandEasy.EvremexFormule Where cp.Formule = formule And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select cp.Code_evremex_formule).SingleOrDefault
            End Using

        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the formula text for a code, obsolete rows included. FirstOrDefault gives Nothing
    ''' for an unknown code, while a failure returns an empty string, so callers can meet two
    ''' different empty values.
    ''' </summary>
    Friend Shared Function GetNomFomule(ByVal codeFormule As Integer) As String
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Using dbSandEasy As New Basesandeasy
                Return (From cp In dbSandEasy.EvremexFormule Where cp.Code_evremex_formule = codeFormule And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select cp.Formule).FirstOrDefault
            End Using

        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the whole formula row for a code regardless of Obsolete; Nothing if the code is
    ''' unknown or on failure.
    ''' </summary>
    Friend Shared Function GetFormuleByCode(ByVal codeFormule As Integer) As EvremexFormule
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Using dbSandEasy As New Basesandeasy
                Return (From cp In dbSandEasy.EvremexFormule Where cp.Code_evremex_formule = codeFormule And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application).FirstOrDefault
            End Using

        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the usage modes, across all ateliers and bases, of every listed formula within the
    ''' application; Distinct keeps each row once.
    ''' </summary>
    Friend Shared Function GetListeModesEmploieByCodeFormule(ByVal codesFormule As List(Of Integer)) As List(Of EvremexModeEmploi)
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeModesEmploiAtelier As New List(Of EvremexModeEmploi)()

            Using dbSandEasy As New Basesandeasy

                listeModesEmploiAtelier = (From meAtelier In dbSandEasy.EvremexModeEmploi Where meAtelier.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And codesFormule.Contains(meAtelier.Code_evremex_formule) Distinct).ToList

            End Using

            Return listeModesEmploiAtelier
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Tarifs régionaux"

    ''' <summary>
    ''' Returns the base-region tariffs (Declarations.CODE_REGION_BASE) for one base and
    ''' presentation, ordered by formula code so the rows line up per formula.
    ''' </summary>
    Public Shared Function GetListeTarifsRegionaux(ByVal codeBase As Integer, ByVal codePresentation As Integer) As List(Of EvremexTarifRegional)
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeTarifRegional As New List(Of EvremexTarifRegional)()

            Using dbSandEasy As New Basesandeasy

                listeTarifRegional = (From cp In dbSandEasy.EvremexTarifRegional Where cp.Code_evremex_base = codeBase And cp.Code_evremex_presentation = codePresentation _
                                      And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And cp.Code_region = Declarations.CODE_REGION_BASE Order By cp.Code_evremex_formule).ToList
            End Using

            Return listeTarifRegional
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes exactly the rows GetListeTarifsRegionaux returns for the same arguments. On success
    ''' it returns a new empty list, not the deleted rows; on failure it returns Nothing, which is
    ''' how a caller tells the two cases apart.
    ''' </summary>
    Public Shared Function SupprimerTarifsRegionaux(ByVal codeBase As Integer, ByVal codePresentation As Integer) As List(Of EvremexTarifRegional)
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeTarifRegional As New List(Of EvremexTarifRegional)()
            Using dbSandEasy As New Basesandeasy
                ' DeleteAllOnSubmit only marks the queried rows; they are loaded and removed when
                ' SubmitChanges runs.
                dbSandEasy.EvremexTarifRegional.DeleteAllOnSubmit((From cp In dbSandEasy.EvremexTarifRegional Where cp.Code_evremex_base = codeBase And cp.Code_evremex_presentation = codePresentation _
                                      And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And cp.Code_region = Declarations.CODE_REGION_BASE))
                dbSandEasy.SubmitChanges()
            End Using
            Return listeTarifRegional
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a copy of each given tariff, taking only base, presentation, formula and amount from
    ''' it. Region, application and Statut 1 are forced, so inputs from another region are rewritten
    ''' to the base region. Existing rows are not checked, so replacing a set means calling
    ''' SupprimerTarifsRegionaux first; the two calls run in separate contexts and do not form one
    ''' transaction.
    ''' </summary>
    Public Shared Sub AjouterTarifsRegionaux(ByVal listeTarifs As List(Of EvremexTarifRegional))
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeTarifsRegional As New List(Of EvremexTarifRegional)
            Using dbSandEasy As New Basesandeasy
                For Each tarif As EvremexTarifRegional In listeTarifs
                    ' A fresh entity is built instead of inserting tarif itself, so the caller's
                    ' objects are never attached to this context.
                    Dim unTarifRegionnal As New EvremexTarifRegional
                    unTarifRegionnal.Code_evremex_base = tarif.Code_evremex_base
                    unTarifRegionnal.Code_evremex_presentation = tarif.Code_evremex_presentation
                    unTarifRegionnal.Code_evremex_formule = tarif.Code_evremex_formule
                    unTarifRegionnal.Code_region = Declarations.CODE_REGION_BASE
                    unTarifRegionnal.Tarif = tarif.Tarif
                    unTarifRegionnal.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                    unTarifRegionnal.Statut = 1
                    dbSandEasy.EvremexTarifRegional.InsertOnSubmit(unTarifRegionnal)
                Next
                ' One SubmitChanges covers the whole loop, and LINQ to SQL wraps it in a
                ' transaction. A failing row therefore leaves none of the list inserted, and the
                ' error is only reported.
                dbSandEasy.SubmitChanges()
            End Using
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try
    End Sub

#End Region

#Region "Usine"

    ''' <summary>
    ''' Returns the application's plants sorted by name; Nothing on failure.
    ''' </summary>
    Public Shared Function GetListeUsine() As List(Of EvremexUsine)
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim listeUsine As List(Of EvremexUsine)
            Using dbSandEasy As New Basesandeasy
                listeUsine = (From cp In dbSandEasy.EvremexUsine Where cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Order By cp.Nom Select cp).ToList
            End Using

            Return listeUsine
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns one plant by code; Nothing if it is absent, duplicated within the application, or on
    ''' failure.
    ''' </summary>
    Public Shared Function GetUsine(ByVal codeUsine As Integer) As EvremexUsine
        EcritFunctionName(MethodInfo.GetCurrentMethod())

        Try
            Dim uneUsine As EvremexUsine

            Using dbSandEasy As New Basesandeasy
                uneUsine = (From cp In dbSandEasy.EvremexUsine Where cp.Code_evremex_usine = codeUsine And cp.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application).SingleOrDefault
            End Using

            Return uneUsine
        Catch ex As Exception
            ErrorMessage(ex, MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

#End Region

End Class
End Namespace
