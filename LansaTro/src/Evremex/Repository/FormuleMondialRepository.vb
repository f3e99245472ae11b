' Reads and writes formulas, mixes and ModeEmploi rows through EvremexDataContext, with every
' query scoped to the current application code from GestionInterfaces.ApplicationJalveLio. Read
' methods open a short-lived context and materialise rows with ToList, FirstOrDefault or
' SingleOrDefault before it is disposed. They then map the DAO rows to model objects through the
' DbContextToModel overloads further down. Formula conversion matches the three mix code columns
' against a mix list loaded first by GetListMixes, and can also attach a ModeEmploi value and a
' regional product code from lists the caller supplies. The two import methods rewrite tables:
' EnregistreListeProduits updates or retires existing formulas and then inserts new ones, while
' EnregistrerModesEmploie replaces the application's ModeEmploi rows inside one transaction.
' Failures are logged and returned as Nothing or False rather than thrown.
Imports LansaTro.Evremex.Model

Namespace Evremex.Repository
''' <summary>
''' Implements iFormuleRepository against the database and declares no fields, so no state is kept
''' from one call to the next.
''' </summary>
Public Class FormuleMondialRepository
    Implements iFormuleRepository

#Region "evremex"
    ''' <summary>
    ''' Returns every formula of the application, obsolete ones included, with its mixes resolved
    ''' but no ModeEmploi value or product code. The mode and product arguments are empty lists
    ''' rather than Nothing because the conversion runs For Each over both, which would throw on
    ''' Nothing and end in the Catch.
    ''' </summary>
    Public Function ChargerListeFormules() As List(Of Formule) Implements iFormuleRepository.ChargerListeFormules
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeDaoFormule As New List(Of DAO.EvremexFormule)
            ' Mixes are loaded in their own context before the formulas, because the conversion
            ' matches each formula's mix codes against this list in memory.
            Dim listeMixes As List(Of Mix) = GetListMixes()

            Using ctx As New EvremexDataContext()
                listeDaoFormule = (From source In ctx.EvremexFormule
                                   Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                   Select source).ToList
            End Using

            Return DbContextToModel(listeMixes, listeDaoFormule, New List(Of DAO.EvremexModeEmploi), New List(Of ProduitRegional))

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the non-obsolete formulas of the given base that have a ModeEmploi value for the
    ''' given atelier, sorted by name, each with its mixes, that value and its regional product
    ''' code.
    ''' </summary>
    Public Function GetListeFormules(ByVal base As Model.Base, ByVal atelier As Atelier) As List(Of Formule) Implements iFormuleRepository.GetListeFormules
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            'il faut carrement tous les charger et les mettre dans la liste (sinon ca ne marche plus)
            Try
                Dim listeFormule As List(Of DAO.EvremexFormule)
                Dim listeMix As List(Of Mix) = GetListMixes()
                Dim listeMode As List(Of DAO.EvremexModeEmploi)
                Dim listeProduit As List(Of ProduitRegional)
                Using ctx As New EvremexDataContext()
                    ' These mode rows are already limited to the atelier and base, which is what
                    ' lets the conversion match a formula to its value by formula code alone; rows
                    ' without a Valeur are kept here, unlike in the formula query below.
                    listeMode = (From source In ctx.EvremexModeEmploi
                                 Where source.Code_atelier = atelier.Code_atelier _
                                     And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                     And source.Code_evremex_base = base.Code
                                 Select source).ToList()

                    ' The cross join with the mode table yields one formula row per qualifying
                    ' mode row, and Distinct collapses these, so a formula with two qualifying
                    ' mode rows still appears once. OrderBy uses the Formule column, which the
                    ' conversion copies into Nom.
                    listeFormule = (From source In ctx.EvremexFormule
                                    From sourceMode In ctx.EvremexModeEmploi
                                    Where source.Obsolete = False _
                                        And source.Code_evremex_formule = sourceMode.Code_evremex_formule _
                                        And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                        And sourceMode.Code_application_jalvelio = source.Code_application_jalvelio _
                                        And sourceMode.Code_atelier = atelier.Code_atelier _
                                        And sourceMode.Code_evremex_base = base.Code _
                                        And source.Code_evremex_base = sourceMode.Code_evremex_base _
                                        And sourceMode.Valeur.HasValue
                                     Select source).Distinct.OrderBy(Function(source) source.Formule).ToList
                    ' The product list is fetched with the base region code. The conversion looks
                    ' up each formula's product in it by base code and formula code.
                    listeProduit = LansaTro.ProduitRegionalRepository.GetListeElementsParam(False, Declarations.CODE_REGION_BASE, True, True)
                End Using

                Return DbContextToModel(listeMix, listeFormule, listeMode, listeProduit)
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' All mixes of the application, in database order. Returns Nothing if the query fails, and the
    ''' loaders in this class pass this result straight into formula conversion, which iterates it
    ''' whenever a formula has a mix code.
    ''' </summary>
    Public Function GetListMixes() As List(Of Mix) Implements iFormuleRepository.GetListMixes
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeDaoMix As List(Of DAO.EvremexMix)
            Using ctx As New EvremexDataContext()
                listeDaoMix = (From source In ctx.EvremexMix
                               Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                               Select source).ToList
            End Using

            Return DbContextToModel(listeDaoMix)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one mix by code. SingleOrDefault gives Nothing when no row matches and throws when
    ''' several rows match; the Catch turns that second case into Nothing as well, so a caller
    ''' cannot tell the two cases apart.
    ''' </summary>
    Public Function GetMixByCode(ByVal codeMix As Integer?) As Mix Implements iFormuleRepository.GetMixByCode
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim mix As DAO.EvremexMix
            Using ctx As New EvremexDataContext()
                mix = (From source In ctx.EvremexMix
                       Where (source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application) And source.Code_evremex_mix = codeMix
                       Select source).SingleOrDefault
            End Using

            Return DbContextToModel(mix)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A mix may be deleted only when no formula of the application, obsolete ones included,
    ''' references it in any of its three mix columns. FirstOrDefault stops at the first referencing
    ''' row. A query failure returns False, so an error keeps the mix rather than allowing its
    ''' deletion.
    ''' </summary>
    Public Function IsMixSupprimable(ByVal codeMix As Integer) As Boolean Implements iFormuleRepository.IsMixSupprimable
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim formule As DAO.EvremexFormule
            Using ctx As New EvremexDataContext()
                formule = (From source In ctx.EvremexFormule
                           Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And
                           (source.Code_evremex_mix_1 = codeMix Or
                            source.Code_evremex_mix_2 = codeMix Or
                            source.Code_evremex_mix_3 = codeMix)
                           Select source).FirstOrDefault
            End Using
            If IsNothing(formule) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every ModeEmploi row of the application, including rows whose Valeur is empty;
    ''' GetModeEmploi, by contrast, only considers rows that have a Valeur.
    ''' </summary>
    Public Function ChargerListeModesEmploi() As List(Of ModeEmploi) Implements iFormuleRepository.ChargerListeModesEmploi
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeDaoModeEmploi As New List(Of DAO.EvremexModeEmploi)

            Using ctx As New EvremexDataContext()
                listeDaoModeEmploi = (From source In ctx.EvremexModeEmploi
                                      Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                      Select source).ToList
            End Using
            Return DbContextToModel(listeDaoModeEmploi)

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Synchronises the formula table with an imported file in two steps: stored rows are updated
    ''' from matching lines or retired, then the supplied new formulas are inserted. The two
    ''' SubmitChanges calls run without an explicit transaction, so if the insert step fails, the
    ''' updates from the first step are already saved and the method returns False.
    ''' </summary>
    Friend Function EnregistreListeProduits(ByVal listeLignesFichier As List(Of EvremexLigne), ByVal listeFormulesAAjouter As List(Of Formule)) As Boolean Implements iFormuleRepository.EnregistreListeProduits
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            'mis à jour des formules
            'je prends toutes les lignes que je dois réaliser
            Using ctx As New EvremexDataContext
                Dim listeAModifier As List(Of DAO.EvremexFormule)
                ' Every formula of the application is loaded and tracked by this context, so the
                ' property changes below are written by the first SubmitChanges.
                listeAModifier = (From source In ctx.EvremexFormule
                                  Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                  Select source).ToList
                ' Each stored row is matched against the file lines by formula code and base code
                ' with a linear scan. Exit For makes the first matching line win.
                For Each ligne In listeAModifier
                    Dim _isfind As Boolean = False
                    For Each ligneSource In listeLignesFichier
                        If ligneSource.Formule.CodeFormule = ligne.Code_evremex_formule And ligneSource.Base.Code = ligne.Code_evremex_base Then
                            ' The obsolete flag and presentation come from the line's Formule, but
                            ' the stored name comes from the line's own Nom.
                            ligne.Obsolete = ligneSource.Formule.Obsolete
                            ligne.Code_evremex_presentation = ligneSource.Formule.CodePresentation
                            ligne.Formule = ligneSource.Nom
                            _isfind = True
                            Exit For
                        End If
                    Next
                    ' Rows that are missing from the file are flagged obsolete rather than
                    ' deleted. IsMixSupprimable therefore still sees their mix references, and the
                    ' Obsolete filter in GetListeFormules hides them.
                    If _isfind = False Then
                        ligne.Obsolete = True
                    End If
                Next
                ctx.SubmitChanges()
                'je rajoute toutes les formules
                If Not IsNothing(listeFormulesAAjouter) Then
                    For Each formule In listeFormulesAAjouter
                        ' Each new formula is stored with the current application code and Statut
                        ' 1. When listeFormulesAAjouter is Nothing, the insert step and its
                        ' SubmitChanges are skipped.
                        Dim formuleAAjouter As New DAO.EvremexFormule With {.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application, _
                                                                               .Code_evremex_base = formule.CodeBase, _
                                                                               .Code_evremex_formule = formule.CodeFormule, _
                                                                               .Formule = formule.Nom, _
                                                                               .Obsolete = formule.Obsolete, _
                                                                               .Statut = 1}
                        ' ListeMixes positions 0 to 2 fill mix columns 1 to 3, and further mixes
                        ' are not stored. Because conversion skips empty columns, a formula read
                        ' with mix_1 = 7, mix_2 empty and mix_3 = 3 comes back as ListeMixes [7,
                        ' 3], and would be written here as mix_1 = 7, mix_2 = 3. A ListeMixes of
                        ' Nothing throws on Count and returns False after the updates are saved.
                        If formule.ListeMixes.Count > 0 Then
                            formuleAAjouter.Code_evremex_mix_1 = formule.ListeMixes.Item(0).Code
                        End If
                        If formule.ListeMixes.Count > 1 Then
                            formuleAAjouter.Code_evremex_mix_2 = formule.ListeMixes.Item(1).Code
                        End If
                        If formule.ListeMixes.Count > 2 Then
                            formuleAAjouter.Code_evremex_mix_3 = formule.ListeMixes.Item(2).Code
                        End If
                        ctx.EvremexFormule.InsertOnSubmit(formuleAAjouter)
                    Next
                    ctx.SubmitChanges()
                End If

            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the formula identified by base code and formula code, or Nothing. It uses the
    ''' mapping that takes no mix list, so ListeMixes, ModeEmploi and CodeProduit are not filled;
    ''' GetListMixesFormule provides the mixes separately.
    ''' </summary>
    Public Function GetFormule(ByVal codeBase As Integer, ByVal codeFormule As Integer) As Formule Implements iFormuleRepository.GetFormule
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim formule As DAO.EvremexFormule
            Using ctx As New EvremexDataContext()
                formule = (From source In ctx.EvremexFormule
                           Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                           And source.Code_evremex_base = codeBase _
                           And source.Code_evremex_formule = codeFormule
                           Select source).FirstOrDefault()
            End Using
            Return DbContextToModel(formule)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Joins the formula with the mix table and keeps each mix whose code equals one of the three
    ''' mix columns. Each mix row is tested once, so a code repeated in two columns yields that mix
    ''' once, whereas the in-memory conversion adds it once per column. The result keeps whatever
    ''' order the database returns.
    ''' </summary>
    Public Function GetListMixesFormule(ByVal codeBase As Integer, ByVal codeFormule As Integer) As List(Of Mix) Implements iFormuleRepository.GetListMixesFormule
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeMix As List(Of DAO.EvremexMix)
            Using ctx As New EvremexDataContext()
                listeMix = (From source In ctx.EvremexFormule
                            From sourceNom In ctx.EvremexMix
                            Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                            And source.Code_evremex_base = codeBase _
                            And source.Code_evremex_formule = codeFormule _
                            And sourceNom.Code_application_jalvelio = source.Code_application_jalvelio _
                             And (sourceNom.Code_evremex_mix = source.Code_evremex_mix_1 _
                             Or sourceNom.Code_evremex_mix = source.Code_evremex_mix_2 _
                             Or sourceNom.Code_evremex_mix = source.Code_evremex_mix_3)
                            Select sourceNom).ToList()
            End Using

            Return DbContextToModel(listeMix)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the application's ModeEmploi rows with those built from the imported lines. All
    ''' existing rows are deleted and the new ones inserted before a single commit.
    ''' </summary>
    Friend Function EnregistrerModesEmploie(ByVal listeLignesFichier As List(Of EvremexLigne)) As Boolean Implements iFormuleRepository.EnregistrerModesEmploie
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Using ctx As New EvremexDataContext
                Dim listeFormuleSuppr As List(Of DAO.EvremexModeEmploi)
                ' The rows to delete are read before the connection is opened and the transaction
                ' begins.
                listeFormuleSuppr = (From source In ctx.EvremexModeEmploi
                                     Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                     Select source).ToList
                ' The whole table for this application is emptied before any new row is queued,
                ' in the same transaction as the inserts, so a failed insert keeps the old rows.
                ctx.Connection.Open()
                ' Assigning the context's Transaction makes both SubmitChanges calls below run
                ' inside this one transaction.
                ctx.Transaction = ctx.Connection.BeginTransaction()
                ctx.EvremexModeEmploi.DeleteAllOnSubmit(listeFormuleSuppr)
                ctx.SubmitChanges()

                'ensuite je rajoute tout
                For Each ligne In listeLignesFichier
                    ' Each line contributes one row for each mode that is not Nothing and has a
                    ' Valeur, keyed by the line's base code, its formula code and the mode's
                    ' atelier. Modes without a Valeur produce no row, so after the import they
                    ' have no stored value at all.
                    For Each mode In ligne.ListeModeEmploie
                        If Not IsNothing(mode) AndAlso Not IsNothing(mode.Valeur) Then
                            Dim laDaoModeEmploi As New DAO.EvremexModeEmploi With {.Code_evremex_base = ligne.Base.Code, _
                                                             .Code_evremex_formule = ligne.Formule.CodeFormule, _
                                                             .Code_atelier = mode.CodeAtelier, _
                                                             .Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application, _
                                                             .Valeur = mode.Valeur}
                            ctx.EvremexModeEmploi.InsertOnSubmit(laDaoModeEmploi)
                        End If
                    Next
                Next
                ctx.SubmitChanges()
                ' Reached only when both submits have succeeded; an exception anywhere earlier
                ' goes to the Catch and returns False without a commit.
                ctx.Transaction.Commit()
            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the EvremexFormuleNutriment rows of one formula in one base. Its parameters come as
    ''' formula code then base code, the reverse of GetFormule and GetListMixesFormule. ToList runs
    ''' the query before the context is disposed, and failures are logged through
    ''' ErrorWithoutMessage before Nothing is returned.
    ''' </summary>
    Private Function GetListeNutriments(ByVal codeFormule As Integer, ByVal codeBase As Integer) As List(Of DAO.EvremexFormuleNutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Using dbcontext As New EvremexDataContext()
                Return (From source In dbcontext.EvremexFormuleNutriment
                        Where source.Code_evremex_formule = codeFormule _
                        And source.Code_evremex_base = codeBase _
                        And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                        Select source).ToList()
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first row with a Valeur for the atelier, base and formula, or Nothing when none
    ''' has one. FirstOrDefault means duplicate rows are not detected.
    ''' </summary>
    Public Function GetModeEmploi(ByVal code_atelier As Integer, ByVal code_evremex_base As Integer, ByVal codeFormule As Integer) As ModeEmploi Implements iFormuleRepository.GetModeEmploi
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim modeEmploi As DAO.EvremexModeEmploi
            Using ctx As New EvremexDataContext()
                modeEmploi = (From source In ctx.EvremexModeEmploi
                              Where source.Code_atelier = code_atelier _
                              And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                              And source.Code_evremex_base = code_evremex_base _
                              And source.Code_evremex_formule = codeFormule _
                              And source.Valeur.HasValue
                              Select source).FirstOrDefault
            End Using
            Return DbContextToModel(modeEmploi)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function
#End Region

#Region "db"
    ''' <summary>
    ''' The mix mapping keeps only the code and the name. A Nothing row maps to Nothing, which is
    ''' how GetMixByCode reports an unknown code.
    ''' </summary>
    Private Function DbContextToModel(ByVal dbContext As DAO.EvremexMix) As Model.Mix
        If Not IsNothing(dbContext) Then
            Return New Model.Mix With {.Code = dbContext.Code_evremex_mix, _
                                       .Nom = dbContext.Nom}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The list overloads map element by element in source order, and return Nothing rather than an
    ''' empty list when given Nothing.
    ''' </summary>
    Private Function DbContextToModel(ByVal dbcontext As List(Of DAO.EvremexMix)) As List(Of Model.Mix)
        If Not IsNothing(dbcontext) Then
            Dim listFormule As New List(Of Model.Mix)
            For Each formule In dbcontext
                listFormule.Add(DbContextToModel(formule))
            Next
            Return listFormule
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a formula and resolves its mix columns against listeMixes in column order, skipping
    ''' empty columns. Each column adds every list entry that IsEquals matches, so a code repeated
    ''' in two columns adds its match twice, and a code missing from the list adds nothing.
    ''' listeMixes may be Nothing only when all three columns are empty.
    ''' </summary>
    Private Function DbContextToModel(ByVal listeMixes As List(Of Model.Mix), ByVal dbContext As DAO.EvremexFormule) As Formule
        If Not IsNothing(dbContext) Then
            Dim formule As New Formule With {.CodeFormule = dbContext.Code_evremex_formule, _
                                             .CodeFormuleAvant = dbContext.Code_evremex_formule_avant, _
                                             .CodeBase = dbContext.Code_evremex_base, _
                                             .Obsolete = dbContext.Obsolete, _
                                             .CodePresentation = dbContext.Code_evremex_presentation, _
                                             .Nom = dbContext.Formule}
            'rechercher les mixes par des codes de mixe
            formule.ListeMixes = New List(Of Model.Mix)
            'je rajoute les mixes à la formule
            For Each codeMix In ({dbContext.Code_evremex_mix_1, dbContext.Code_evremex_mix_2, dbContext.Code_evremex_mix_3})
                If Not IsNothing(codeMix) Then
                    For Each mixe In listeMixes
                        If IsEquals(codeMix, mixe.Code) Then
                            formule.ListeMixes.Add(mixe)
                        End If
                    Next
                End If
            Next
            Return formule
        End If
        Return Nothing
    End Function

    Private Function DbContextToModel(ByVal listeMixes As List(Of Mix), ByVal dbcontext As List(Of DAO.EvremexFormule)) As List(Of Formule)
        If Not IsNothing(dbcontext) Then
            Dim listFormule As New List(Of Formule)
            For Each formule In dbcontext
                listFormule.Add(DbContextToModel(listeMixes, formule))
            Next
            Return listFormule
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Plain mapping without mixes, ModeEmploi value or product code; ListeMixes is not assigned
    ''' here.
    ''' </summary>
    Private Function DbContextToModel(ByVal dbContext As DAO.EvremexFormule) As Formule
        If Not IsNothing(dbContext) Then
            Dim formule As New Formule With {.CodeFormule = dbContext.Code_evremex_formule, _
                                             .CodeFormuleAvant = dbContext.Code_evremex_formule_avant, _
                                             .CodeBase = dbContext.Code_evremex_base, _
                                             .Obsolete = dbContext.Obsolete, _
                                             .CodePresentation = dbContext.Code_evremex_presentation, _
                                             .Nom = dbContext.Formule}
            Return formule
        End If
        Return Nothing
    End Function

    Private Function DbContextToModel(ByVal dbcontext As List(Of DAO.EvremexFormule)) As List(Of Formule)
        If Not IsNothing(dbcontext) Then
            Dim listFormule As New List(Of Formule)
            For Each formule In dbcontext
                listFormule.Add(DbContextToModel(formule))
            Next
            Return listFormule
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the three key columns and Valeur as they are, so a row with no value gives a
    ''' ModeEmploi whose Valeur has none.
    ''' </summary>
    Private Function DbContextToModel(ByVal dbContext As DAO.EvremexModeEmploi) As ModeEmploi
        If Not IsNothing(dbContext) Then
            Return New ModeEmploi With {.CodeAtelier = dbContext.Code_atelier, _
                                        .CodeBase = dbContext.Code_evremex_base, _
                                        .CodeFormule = dbContext.Code_evremex_formule, _
                                        .Valeur = dbContext.Valeur}
        End If
        Return Nothing
    End Function

    Private Function DbContextToModel(ByVal dbcontext As List(Of DAO.EvremexModeEmploi)) As List(Of ModeEmploi)
        If Not IsNothing(dbcontext) Then
            Dim listModeFormule As New List(Of ModeEmploi)
            For Each formule In dbcontext
                listModeFormule.Add(DbContextToModel(formule))
            Next
            Return listModeFormule
        End If
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Returns a new empty list on every call without reading the database.
    ''' </summary>
    Public Function RenvoieListeImage() As List(Of String) Implements iFormuleRepository.RenvoieListeImage
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' Answers False for any code without querying, so no presentation is ever reported as
    ''' deletable.
    ''' </summary>
    Public Function IsPresentationSupprimable(ByVal code_evremex_presentation_regional As Integer) As Boolean Implements iFormuleRepository.IsPresentationSupprimable
        Return False
    End Function

    ''' <summary>
    ''' Full mapping used by the list loaders. Mixes are resolved as in the two-argument overload;
    ''' then the first listeModes row with the same formula code supplies ModeEmploi, and the first
    ''' product matching both base code and formula code supplies CodeProduit. The mode lookup
    ''' ignores base and atelier, so listeModes must already be limited to one of each, as
    ''' GetListeFormules does. Both lists are iterated unconditionally and must not be Nothing. With
    ''' no match, the two properties stay unassigned.
    ''' </summary>
    Private Function DbContextToModel(ByVal listeMixes As List(Of Mix), ByVal dbContext As DAO.EvremexFormule, ByVal listeModes As List(Of DAO.EvremexModeEmploi), ByVal listeProduits As List(Of ProduitRegional)) As Formule
        If Not IsNothing(dbContext) Then
            Dim formule As New Formule With {.CodeFormule = dbContext.Code_evremex_formule, _
                                             .CodeFormuleAvant = dbContext.Code_evremex_formule_avant, _
                                             .CodeBase = dbContext.Code_evremex_base, _
                                             .Obsolete = dbContext.Obsolete, _
                                             .Nom = dbContext.Formule, _
                                             .CodePresentation = dbContext.Code_evremex_presentation}
            'rechercher les mixes par des codes de mixe
            formule.ListeMixes = New List(Of Mix)
            'je rajoute les mixes à la formule
            For Each codeMix In ({dbContext.Code_evremex_mix_1, dbContext.Code_evremex_mix_2, dbContext.Code_evremex_mix_3})
                If Not IsNothing(codeMix) Then
                    For Each mixe In listeMixes
                        If IsEquals(codeMix, mixe.Code) Then
                            formule.ListeMixes.Add(mixe)
                        End If
                    Next
                End If
            Next
            'cherhcer les modes empliement
            For Each modeEmploi In listeModes
                If modeEmploi.Code_evremex_formule = dbContext.Code_evremex_formule Then
                    formule.ModeEmploi = modeEmploi.Valeur
                    Exit For
                End If
            Next

            For Each evremexProduit In listeProduits
                If IsEquals(evremexProduit.Code_evremex_base, dbContext.Code_evremex_base) AndAlso _
                    IsEquals(evremexProduit.Code_evremex_formule, dbContext.Code_evremex_formule) Then
                    formule.CodeProduit = evremexProduit.Code_produit_empliement
                    Exit For
                End If
            Next

            Return formule
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps each formula with the same four inputs. The mix, mode and product lists are scanned
    ''' again for every formula, so the cost grows with the number of formulas times the list sizes.
    ''' </summary>
    Private Function DbContextToModel(ByVal listeMixes As List(Of Mix), ByVal dbcontext As List(Of DAO.EvremexFormule), ByVal listeModes As List(Of DAO.EvremexModeEmploi), ByVal listeProduits As List(Of ProduitRegional)) As List(Of Formule)
        If Not IsNothing(dbcontext) Then
            Dim listFormule As New List(Of Formule)
            For Each formule In dbcontext
                listFormule.Add(DbContextToModel(listeMixes, formule, listeModes, listeProduits))
            Next
            Return listFormule
        End If
        Return Nothing
    End Function
End Class
End Namespace
