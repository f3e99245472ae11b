' Reads and writes the regional formula, mix and dosage rows through LINQ to SQL, and almost every
' query is limited to the current application code and CODE_REGION_BASE. Each method opens its own
' EvremexDataContext and loads rows with ToList or FirstOrDefault before the context is disposed.
' The DbContextToModel overloads then turn those rows into model objects. The full formula
' conversion joins mix links, displayed mixes, dosages and products that were loaded separately,
' matching them in memory on base and formula codes. Every method except the converters logs its
' name through EcritFunctionName, passes any exception to ErrorMessage, and returns Nothing or
' False instead of throwing.
Imports System.Data.Linq.SqlClient
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Model
Namespace Evremex.Repository
    Partial Public Class FormuleRegionalRepository
        Implements iFormuleRepository

        ''' <summary>
        ''' Loads every formula of the application and base region, obsolete ones included, together
        ''' with its mixes. It passes empty dosage and product lists, so ModeEmploi and CodeProduit
        ''' are never filled on the returned formulas.
        ''' </summary>
        Function ChargerListeFormules() As System.Collections.Generic.List(Of Formule) Implements iFormuleRepository.ChargerListeFormules
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Dim ListeFormulesContenu As New List(Of EvremexFormuleRegional)
                Dim listeContenuFormule As List(Of EvremexFormuleMixRegional)

                ' GetListMixes opens its own context before this one and returns only mixes
                ' flagged Affiche. A link to a hidden mix therefore adds nothing to a formula's
                ' ListeMixes.
                Dim ListeMixes = GetListMixes()
                Using ctx As New EvremexDataContext
                    ' All mix links of the application and region are loaded at once, and the
                    ' converter later picks each formula's own links by formula and base code.
                    listeContenuFormule = (From source In ctx.EvremexFormuleMixRegional
                                     Where source.Code_region = CODE_REGION_BASE And
                                     source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                     Select source).ToList()


                    ListeFormulesContenu = (From source In ctx.EvremexFormuleRegional
                           Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_region = CODE_REGION_BASE
                           Select source).ToList()
                End Using

                ' The list overload builds one Formule per row, in the order the rows were read,
                ' and matches each row against the same link and mix lists.
                Return DbContextToModel(listeContenuFormule, ListeMixes, ListeFormulesContenu, New List(Of EvremexModeEmploiRegional), New List(Of ProduitRegional))


            Catch ex As Exception
                ' The converters never return Nothing for a list that was loaded, so Nothing from
                ' this method means a failure, while an empty list means no rows.
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns the formulas of one base that can be used in one workshop: only rows that are
        ''' not obsolete and that have at least one dosage row with a value for that workshop and
        ''' base, sorted by name, each with its mixes, dosage and product code.
        ''' </summary>
        Function GetListeFormules(ByVal base As Model.Base, ByVal atelier As Atelier) As List(Of Formule) Implements iFormuleRepository.GetListeFormules

            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try

                Dim listeFormulesContenu As List(Of EvremexFormuleRegional)
                Dim listeContenuFormule As List(Of EvremexFormuleMixRegional)
                Dim ListeMixes = GetListMixes()
                Dim listeModes As List(Of EvremexModeEmploiRegional)
                Dim listeProduits As List(Of ProduitRegional)
                Using ctx As New EvremexDataContext

                    listeContenuFormule = (From source In ctx.EvremexFormuleMixRegional
                                           Where source.Code_evremex_base_regional = base.Code And
                                           source.Code_region = CODE_REGION_BASE And
                                           source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                           Select source).ToList()
                    ' These dosages are already limited to this workshop and base, and that is
                    ' what lets the converter match a dosage on the formula code alone.
                    listeModes = (From source In ctx.EvremexModeEmploiRegional
                                         Where source.Code_atelier = atelier.Code_atelier And
                                         source.Code_region = CODE_REGION_BASE And
                                         source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And
                                         source.Code_evremex_base_regional = base.Code
                                         Select source).ToList()

                    ' The cross join with the dosage table keeps a formula only when a matching
                    ' dosage row exists. Distinct removes the copies that appear when several
                    ' dosage rows match, so a formula with two such rows is listed once. The list
                    ' is then sorted by the Formule name.
                    listeFormulesContenu = (From source In ctx.EvremexFormuleRegional
                                 From sourceMode In ctx.EvremexModeEmploiRegional
                                 Where source.Obsolete = False And
                                 source.Code_evremex_formule_regional = sourceMode.Code_evremex_formule_regional And
                                     source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And
                                     sourceMode.Code_application_jalvelio = source.Code_application_jalvelio And
                                     sourceMode.Code_atelier = atelier.Code_atelier And
                                     sourceMode.Code_evremex_base_regional = base.Code And
                                     source.Code_evremex_base_regional = sourceMode.Code_evremex_base_regional And
                                     sourceMode.Valeur.HasValue And
                                     source.Code_region = CODE_REGION_BASE And
                                     sourceMode.Code_region = source.Code_region
                                 Select source).Distinct.OrderBy(Function(f) f.Formule).ToList

                    ' Products come from ProduitRegionalRepository and are used only to fill
                    ' CodeProduit when base and formula codes match.
                    listeProduits = LansaTro.ProduitRegionalRepository.GetListeElementsParam(False, CODE_REGION_BASE, True, True)

                End Using


                Return DbContextToModel(listeContenuFormule, ListeMixes, listeFormulesContenu, listeModes, listeProduits)

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the displayed mixes (Affiche = True) of the application and base region,
        ''' converted to Mix models. It returns Nothing if the query fails.
        ''' </summary>
        Public Function GetListMixes() As List(Of Mix) Implements iFormuleRepository.GetListMixes
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim ListeMixes As List(Of EvremexMixRegional)

                Using ctx As New EvremexDataContext()
                    ListeMixes = (From source In ctx.EvremexMixRegional
                              Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_region = CODE_REGION_BASE And source.Affiche = True
                              Select source).ToList
                End Using
                ' Conversion runs after the context is disposed, which works because ToList has
                ' already loaded the rows.
                Return DbContextToModel(ListeMixes)
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Finds one mix by code, whether or not it is displayed. SingleOrDefault returns Nothing
        ''' when no row matches, and throws when more than one matches; that exception is caught
        ''' here and also gives Nothing.
        ''' </summary>
        Function GetMixByCode(ByVal codeMix As Integer?) As Model.Mix Implements iFormuleRepository.GetMixByCode

            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim mixContenu As EvremexMixRegional
                Using ctx As New EvremexDataContext()
                    mixContenu = (From source In ctx.EvremexMixRegional
                                 Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And
                                 source.Code_evremex_mix_regional = codeMix And
                                  source.Code_region = CODE_REGION_BASE
                             Select source).SingleOrDefault()
                End Using

                Return DbContextToModel(mixContenu)
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Copies code, name and illustration path into a new Mix, and returns Nothing for a
        ''' Nothing row.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbContext As EvremexMixRegional) As Model.Mix
            If (Not IsNothing(dbContext)) Then
                Dim nouveauMix As New Mix With {.Code = dbContext.Code_evremex_mix_regional,
                                         .Nom = dbContext.Nom,
                                         .CheminIllustration = dbContext.Chemin_illustration}
                Return nouveauMix
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Converts each row in order, so the result has the same count and order as the query; a
        ''' Nothing list gives Nothing.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbcontext As List(Of EvremexMixRegional)) As List(Of Model.Mix)
            If (Not IsNothing(dbcontext)) Then
                Dim listeMixes As New List(Of Mix)

                For Each item In dbcontext
                    listeMixes.Add(DbContextToModel(item))
                Next

                Return listeMixes
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the mixes linked to one formula of one base, hidden mixes included because
        ''' Affiche is not checked. A mix is returned once for each link row that points to it.
        ''' </summary>
        Function GetListMixesFormule(ByVal codeBase As Integer, ByVal codeFormule As Integer) As List(Of Mix) Implements iFormuleRepository.GetListMixesFormule
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim listeMix As List(Of EvremexMixRegional)
                Using ctx As New EvremexDataContext()
                    ' The mixes linked to this formula of the base through EvremexFormuleMixRegional.
                    listeMix = (From source In ctx.EvremexFormuleMixRegional
                                From sourceNom In ctx.EvremexMixRegional
                                Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_region = CODE_REGION_BASE _
                                And source.Code_evremex_base_regional = codeBase And source.Code_evremex_formule_regional = codeFormule _
                                And sourceNom.Code_application_jalvelio = source.Code_application_jalvelio And sourceNom.Code_region = source.Code_region _
                                And sourceNom.Code_evremex_mix_regional = source.Code_evremex_mix_regional
                                Select sourceNom).ToList()
                End Using
                Return DbContextToModel(listeMix)
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns True only when no formula-mix link of the application and base region refers to
        ''' the mix. On failure it returns False, so the mix is treated as still in use.
        ''' </summary>
        Function IsMixSupprimable(ByVal codeMix As Integer) As Boolean Implements iFormuleRepository.IsMixSupprimable
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Dim formuleMix As EvremexFormuleMixRegional
                Using ctx As New EvremexDataContext

                    ' FirstOrDefault is enough here, because only the existence of one link
                    ' matters.
                    formuleMix = (From source In ctx.EvremexFormuleMixRegional
                                             Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_evremex_mix_regional = codeMix And source.Code_region = CODE_REGION_BASE
                                             Select source).FirstOrDefault
                End Using

                If (IsNothing(formuleMix)) Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Reconciles the stored formulas with the file lines, then inserts new formulas and their
        ''' mix links. It returns True when everything is saved and False after logging a failure.
        ''' Changes submitted before a failure stay in the database.
        ''' </summary>
        Friend Function EnregistreListeProduits(ByVal listeLignesFichier As List(Of EvremexLigne), ByVal listeFormulesAAjouter As List(Of Formule)) As Boolean Implements iFormuleRepository.EnregistreListeProduits
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim listeFormulesContenu As List(Of EvremexFormuleRegional)
            Try
                Using ctx As New EvremexDataContext
                    ' Every formula of the application and region is loaded, obsolete ones
                    ' included, so a formula that reappears in the file can be made active again
                    ' through ligne.Formule.Obsolete.
                    listeFormulesContenu = (From source In ctx.EvremexFormuleRegional
                    Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_region = CODE_REGION_BASE
                    Select source).ToList()


                    ' Each stored formula is compared with every file line. For example, 300
                    ' formulas and 300 lines make up to 90,000 comparisons, and the inner loop
                    ' stops at the first match.
                    For Each item In listeFormulesContenu
                        Dim estPresent As Boolean = False
                        For Each ligne In listeLignesFichier
                            ' A match needs both the formula code and the base code, because the
                            ' same formula code under another base is a separate row.
                            If (ligne.Formule.CodeFormule = item.Code_evremex_formule_regional And ligne.Base.Code = item.Code_evremex_base_regional) Then
                                item.Obsolete = ligne.Formule.Obsolete
                                item.Code_evremex_presentation_regional = ligne.Formule.CodePresentation
                                ' Each matched row also gets its module code reset from
                                ' NutrimentModel.RenvoieCodeModuleMineral for the current
                                ' application, the same value given to inserted rows.
                                item.Code_module_regional = NutrimentModel.RenvoieCodeModuleMineral(GestionInterfaces.ApplicationJalveLio.Code_application)
                                item.Formule = ligne.Nom
                                estPresent = True
                                Exit For
                            End If
                        Next
                        ' A stored formula that no file line matches is not deleted; it is only
                        ' marked obsolete. For example, formula 12 of base 3 missing from the file
                        ' keeps its row, links and dosages but gets Obsolete = True.
                        If (Not estPresent) Then
                            item.Obsolete = True
                        End If
                    Next

                    ' Updates are committed before any insert, so they stay saved even if an
                    ' insert below fails.
                    ctx.SubmitChanges()

                    ' With Nothing as the list of formulas to add, the method only reconciles the
                    ' existing rows.
                    If Not IsNothing(listeFormulesAAjouter) Then

                        For Each item In listeFormulesAAjouter
                            ' New rows take their codes, name, presentation and obsolete flag from
                            ' the model. They also get Statut 1, the base region and the same
                            ' module code as the updated rows.
                            Dim formuleInsertion = New EvremexFormuleRegional With {.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application, .Code_evremex_base_regional = item.CodeBase, .Code_evremex_formule_regional = item.CodeFormule, .Code_evremex_presentation_regional = item.CodePresentation, .Code_module_regional = NutrimentModel.RenvoieCodeModuleMineral(GestionInterfaces.ApplicationJalveLio.Code_application), .Code_region = CODE_REGION_BASE,
                                                                                                  .Formule = item.Nom, .Obsolete = item.Obsolete, .Statut = CByte(1)}
                            ctx.EvremexFormuleRegional.InsertOnSubmit(formuleInsertion)
                            ' The formula row is submitted before its links, so a failure while
                            ' saving the links leaves the formula row in place.
                            ctx.SubmitChanges()
                            ' ListeMixes must not be Nothing. Otherwise the loop throws, the
                            ' method returns False, and the formulas saved earlier remain.
                            For Each itemMix In item.ListeMixes

                                Dim lienFormuleMix = New EvremexFormuleMixRegional With {.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application, .Code_evremex_base_regional = item.CodeBase, .Code_evremex_formule_regional = item.CodeFormule, .Code_evremex_mix_regional = itemMix.Code, .Code_region = CODE_REGION_BASE, .Statut = CByte(1)}
                                ctx.EvremexFormuleMixRegional.InsertOnSubmit(lienFormuleMix)
                            Next

                            ctx.SubmitChanges()
                        Next
                    End If
                End Using

                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Replaces all dosage rows of the application and base region with the valued dosages read
        ''' from the file lines. It returns True on commit and False after logging a failure.
        ''' </summary>
        Friend Function EnregistrerModesEmploie(ByVal listeLignesFichier As List(Of EvremexLigne)) As Boolean Implements iFormuleRepository.EnregistrerModesEmploie
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim listeModesEmploi As List(Of EvremexModeEmploiRegional)
                Using ctx As New EvremexDataContext

                    listeModesEmploi = (From source In ctx.EvremexModeEmploiRegional
                                        Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_region = CODE_REGION_BASE
                                        Select source).ToList()

                    ' The whole dosage set for this application and base region is deleted before
                    ' the file rows are inserted, in one transaction. If an insert then fails, the
                    ' existing dosage rows are kept.
                    ctx.Connection.Open()
                    Using transaction = ctx.Connection.BeginTransaction()
                    ' Assigning the transaction to the context makes both SubmitChanges calls run
                    ' inside it, so the delete and the inserts commit together.
                    ctx.Transaction = transaction
                    ctx.EvremexModeEmploiRegional.DeleteAllOnSubmit(listeModesEmploi)
                    ' The delete is sent first, so the old rows are gone before the new ones are
                    ' inserted. Neither step is visible to others until Commit.
                    ctx.SubmitChanges()

                    For Each ligneFichier In listeLignesFichier
                        For Each mode In ligneFichier.ListeModeEmploie
                            ' Only dosages that exist and carry a value are inserted. For example,
                            ' a line with three dosages where one has no Valeur produces two rows,
                            ' so a dosage cleared in the file ends up with no row at all.
                            If (Not IsNothing(mode) AndAlso Not IsNothing(mode.Valeur)) Then

                                Dim modeAInserer = New EvremexModeEmploiRegional With {.Code_evremex_base_regional = ligneFichier.Base.Code, .Code_evremex_formule_regional = ligneFichier.Formule.CodeFormule, .Code_atelier = mode.CodeAtelier, .Code_region = CODE_REGION_BASE, .Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application, .Valeur = mode.Valeur}
                                ctx.EvremexModeEmploiRegional.InsertOnSubmit(modeAInserer)
                            End If
                        Next
                    Next
                    ctx.SubmitChanges()
                    ' If an exception skips Commit, disposing the uncommitted transaction rolls it
                    ' back.
                    transaction.Commit()
                    End Using

                End Using
                Return True
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns every dosage row of the application and base region, including rows whose Valeur
        ''' is empty.
        ''' </summary>
        Function ChargerListeModesEmploi() As System.Collections.Generic.List(Of Model.ModeEmploi) Implements iFormuleRepository.ChargerListeModesEmploi
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim ListeModesEmploi As New List(Of EvremexModeEmploiRegional)
                Using ctx As New EvremexDataContext


                    ListeModesEmploi = (From source In ctx.EvremexModeEmploiRegional
                                        Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And
                                        source.Code_region = CODE_REGION_BASE
                                        Select source).ToList()
                End Using
                Return DbContextToModel(ListeModesEmploi)
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns one formula row in its light form, without mixes, dosage or product. When
        ''' several rows match, the first one is used; when none match, the result is Nothing.
        ''' </summary>
        Function GetFormule(ByVal codeBase As Integer, ByVal codeFormule As Integer) As Model.Formule Implements iFormuleRepository.GetFormule

            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim FormuleContenu As EvremexFormuleRegional
                Using ctx As New EvremexDataContext

                    FormuleContenu = (From source In ctx.EvremexFormuleRegional
                                Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And
                                source.Code_region = CODE_REGION_BASE And
                                source.Code_evremex_base_regional = codeBase And
                                source.Code_evremex_formule_regional = codeFormule
                                Select source).FirstOrDefault
                End Using


                Return DbContextToModel(FormuleContenu)


            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Builds one image name for each displayed mix, in the order GetListMixes returns them. If
        ''' GetListMixes fails and returns Nothing, the loop throws and this method also returns
        ''' Nothing.
        ''' </summary>
        Function RenvoieListeImage() As List(Of String) Implements iFormuleRepository.RenvoieListeImage
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim listeMixes = GetListMixes()

                Dim listeImages As New List(Of String)
                For Each item In listeMixes
                    listeImages.Add(Mix.RenvoieNomImage(item))
                Next

                Return listeImages

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the valued dosage rows of one workshop in the base region as DAO rows, not as
        ''' models. Unlike the other queries it does not filter on the application code, so rows of
        ''' every application are included.
        ''' </summary>
        Friend Shared Function GetListeCDCParProduction(ByVal code_atelier As Double) As List(Of DAO.EvremexModeEmploiRegional)
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim funcResult As List(Of DAO.EvremexModeEmploiRegional)
                Using ctx As New EvremexDataContext


                    funcResult = (From source In ctx.EvremexModeEmploiRegional
                                Where source.Code_region = CODE_REGION_BASE And
                                source.Code_atelier = code_atelier And
                                source.Valeur.HasValue
                                Select source).ToList()

                End Using

                Return funcResult
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns one valued dosage for a workshop, base and formula as a ModeEmploi model, or
        ''' Nothing when none exists or the query fails.
        ''' </summary>
        Function GetModeEmploi(ByVal code_atelier As Integer, ByVal code_evremex_base As Integer, ByVal codeFormule As Integer) As Model.ModeEmploi Implements iFormuleRepository.GetModeEmploi
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim modeEmploiContenu As EvremexModeEmploiRegional
                Using ctx As New EvremexDataContext

                    ' FirstOrDefault returns Nothing when no valued row exists for this
                    ' application, workshop, base and formula.
                    modeEmploiContenu = (From source In ctx.EvremexModeEmploiRegional
                                Where source.Code_region = CODE_REGION_BASE And
                                source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And
                                source.Code_atelier = code_atelier And
                                source.Code_evremex_base_regional = code_evremex_base And
                                source.Code_evremex_formule_regional = codeFormule And
                                source.Valeur.HasValue
                                Select source).FirstOrDefault
                End Using

                ' The converter turns a Nothing row into Nothing, so a missing dosage needs no
                ' separate check.
                Return DbContextToModel(modeEmploiContenu)

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Builds a full Formule from one formula row and lookup lists that were loaded beforehand.
        ''' Mixes come from the link rows that share this formula and base code, each resolved to
        ''' every Mix in listeMixes with an equal code. For example, links to mixes 7 and 9 give
        ''' ListeMixes 7 then 9, while a link to a mix missing from listeMixes adds nothing.
        ''' </summary>
        Private Function DbContextToModel(ByVal listeContenuFormule As List(Of EvremexFormuleMixRegional), ByVal listeMixes As List(Of Mix), ByVal dbContext As EvremexFormuleRegional, ByVal listeModes As List(Of EvremexModeEmploiRegional), ByVal listeProduits As List(Of ProduitRegional)) As Formule
            If (Not IsNothing(dbContext)) Then
                Dim nouvelleFormule = New Formule With {.CodeFormule = dbContext.Code_evremex_formule_regional, .CodeBase = dbContext.Code_evremex_base_regional, .Obsolete = dbContext.Obsolete, .Nom = dbContext.Formule, .CodePresentation = dbContext.Code_evremex_presentation_regional}
                ' ListeMixes is always a new list, even when the formula has no links.
                nouvelleFormule.ListeMixes = New List(Of Mix)

                For Each line In listeContenuFormule
                    If (line.Code_evremex_formule_regional = dbContext.Code_evremex_formule_regional And
                        line.Code_evremex_base_regional = dbContext.Code_evremex_base_regional) Then
                        For Each mixItem In listeMixes
                            If (IsEquals(line.Code_evremex_mix_regional, mixItem.Code)) Then
                                nouvelleFormule.ListeMixes.Add(mixItem)
                            End If
                        Next
                    End If
                Next

                ' The first dosage with the same formula code is used, and base and workshop are
                ' not checked here. Callers must therefore pass dosages already filtered by base
                ' and workshop, as GetListeFormules does.
                For Each mode In listeModes
                    If (mode.Code_evremex_formule_regional = dbContext.Code_evremex_formule_regional) Then
                        ' When no dosage matches, for example with the empty list from
                        ' ChargerListeFormules, ModeEmploi is not assigned.
                        nouvelleFormule.ModeEmploi = mode.Valeur
                        Exit For
                    End If
                Next

                ' The product must match both the base and the formula code, and only the first
                ' such product's code is used.
                For Each item In listeProduits
                    If (IsEquals(item.Code_evremex_base, dbContext.Code_evremex_base_regional) AndAlso IsEquals(item.Code_evremex_formule, dbContext.Code_evremex_formule_regional)) Then
                        nouvelleFormule.CodeProduit = item.Code_produit_empliement
                        Exit For
                    End If
                Next

                Return nouvelleFormule
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Every formula is converted against the same shared lookup lists. The work grows with
        ''' formulas times link rows times mixes, because each lookup is a linear scan.
        ''' </summary>
        Private Function DbContextToModel(ByVal listeContenuFormule As List(Of EvremexFormuleMixRegional), ByVal listeMixes As List(Of Mix), ByVal dbcontext As List(Of EvremexFormuleRegional), ByVal listeModes As List(Of EvremexModeEmploiRegional), ByVal listeProduits As List(Of ProduitRegional)) As List(Of Formule)
            If (Not IsNothing(dbcontext)) Then
                Dim listeFormules As New List(Of Formule)

                For Each item In dbcontext
                    listeFormules.Add(DbContextToModel(listeContenuFormule, listeMixes, item, listeModes, listeProduits))
                Next

                Return listeFormules
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' The light conversion copies only codes, name, obsolete flag and presentation;
        ''' ListeMixes, ModeEmploi and CodeProduit are not set.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbContext As EvremexFormuleRegional) As Model.Formule
            If (Not IsNothing(dbContext)) Then
                Dim nouvelleFormule = New Formule With {.CodeFormule = dbContext.Code_evremex_formule_regional, .CodeBase = dbContext.Code_evremex_base_regional, .Obsolete = dbContext.Obsolete, .CodePresentation = dbContext.Code_evremex_presentation_regional, .Nom = dbContext.Formule}

                Return nouvelleFormule
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Converts each formula row with the light conversion, keeping the order; a Nothing list
        ''' gives Nothing.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbcontext As List(Of EvremexFormuleRegional)) As List(Of Formule)
            If (Not IsNothing(dbcontext)) Then
                Dim listeFormules As New List(Of Formule)

                For Each item In dbcontext
                    listeFormules.Add(DbContextToModel(item))
                Next

                Return listeFormules
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Valeur is copied as is, so a row with no value gives a ModeEmploi whose Valeur is empty.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbContext As EvremexModeEmploiRegional) As Model.ModeEmploi
            If (Not IsNothing(dbContext)) Then
                Dim modeEmploie = New ModeEmploi With {.CodeAtelier = dbContext.Code_atelier, .CodeBase = dbContext.Code_evremex_base_regional, .CodeFormule = dbContext.Code_evremex_formule_regional, .Valeur = dbContext.Valeur}
                Return modeEmploie
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Converts each dosage row in order; a Nothing list gives Nothing.
        ''' </summary>
        Private Function DbContextToModel(ByVal dbcontext As List(Of EvremexModeEmploiRegional)) As List(Of ModeEmploi)
            If (Not IsNothing(dbcontext)) Then
                Dim listeFormules As New List(Of ModeEmploi)

                For Each item In dbcontext
                    listeFormules.Add(DbContextToModel(item))
                Next

                Return listeFormules
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns True only when no formula of the application and base region uses the
        ''' presentation, obsolete formulas included. On failure it returns False, so the
        ''' presentation is treated as still in use.
        ''' </summary>
        Function IsPresentationSupprimable(ByVal code_evremex_presentation_regional As Integer) As Boolean Implements iFormuleRepository.IsPresentationSupprimable
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Dim formuleTrouvee As EvremexFormuleRegional
                Using ctx As New EvremexDataContext

                    formuleTrouvee = (From source In ctx.EvremexFormuleRegional
                                             Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_evremex_presentation_regional = code_evremex_presentation_regional And source.Code_region = CODE_REGION_BASE
                                             Select source).FirstOrDefault
                End Using

                If (IsNothing(formuleTrouvee)) Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

    End Class

End Namespace
