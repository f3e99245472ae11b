' Backs the production editing screen with two Production objects: _productionSource is the
' reference (the chosen database entity or a new one) and _productionEnCours is the working copy
' the screen edits, and ModificationApportee compares the two. CreateNewProduction or
' OpenProduction must run first, because every instance member reads these fields. The
' ChargerListe methods then fill the criteria and button lists on both objects, and the Rafraichit
' methods add or remove items from the working lists as the user ticks them. AjouterElement and
' ModifierElement validate, copy the working copy onto the reference and submit it through the
' shared db context, then save the translation, criteria and buttons. The shared functions return
' filtered production lists sorted by name, and return Nothing after logging any error.
Imports System.Collections.Generic
Imports System.Data.SqlServerCe
Imports System.Linq
Imports System.Windows

Public Class ProductionViewModel

    Implements IViewModel

    ''' <summary>
    ''' Working copy that the screen edits; it is replaced by CreateNewProduction and
    ''' OpenProduction.
    ''' </summary>
    Private _productionEnCours As Production

    ''' <summary>
    ''' Reference object: the entity passed to OpenProduction, or a new Production that
    ''' AjouterElement fills and inserts.
    ''' </summary>
    Private _productionSource As Production

    ''' <summary>
    ''' Type ration code that the last ChargerListeCriteres call used (0 when it had no type
    ''' ration); SauvegarderCriteres passes it to the repository.
    ''' </summary>
    Private codeTypeRationEnCours As Integer?

    Private _critereProductionRepository As New CritereProductionRepository

#Region "Shared functions"

    ''' <summary>
    ''' Throws a NullReferenceException until CreateNewProduction or OpenProduction has set the
    ''' working copy.
    ''' </summary>
    Public ReadOnly Property GetCodeProduction As Integer
        Get
            Return _productionEnCours.Code_production
        End Get
    End Property

    ''' <summary>
    ''' Lists the non-obsolete productions that are linked to the current application, sorted by
    ''' translated name; logs and returns Nothing on any error.
    ''' </summary>
    Shared Function GetListeElements() As List(Of Production)

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim result As List(Of Production)

            ' When ICoWNIC is set, the query also drops productions whose atelier appears in the
            ' list from AtelierViewModel.GetListeElementsUtiliseByInterface.
            If GestionInterfaces.ApplicationJalveLio.ICoWNIC Then
                Dim listeUsingByInterface = AtelierViewModel.GetListeElementsUtiliseByInterface().Select(Function(source) _
                        source.Code_atelier).ToList

                ' The join pairs each production with its ProductionApplicationJALVELIO row for
                ' the current application code. Comparing the Integer code with Nothing means
                ' comparing it with 0, so a production with code 0 is left out.
                result = (From source In db.Production, app In db.ProductionApplicationJALVELIO
                               Where source.Code_production <> Nothing _
                                   AndAlso Not source.Obsolete _
                                   AndAlso app.Code_production = source.Code_production _
                                   AndAlso app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                   AndAlso listeUsingByInterface.Contains(source.AtelierX.Code_atelier) = False _
                               Select source).ToList
            Else
                result = (From source In db.Production, app In db.ProductionApplicationJALVELIO
                               Where source.Code_production <> Nothing _
                                   AndAlso Not source.Obsolete _
                                   AndAlso app.Code_production = source.Code_production _
                                   AndAlso app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                               Select source).ToList
            End If

            ' The sort runs in memory on the list that the query has already loaded.
            Return result.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Exposes the shared list through IViewModel as a plain IList.
    ''' </summary>
    Private ReadOnly Property IViewModel_GetListeElements As IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements()
        End Get
    End Property

    ''' <summary>
    ''' Same filters as GetListeElements (non-zero code, not obsolete), but limited to one atelier
    ''' and with no application link check.
    ''' </summary>
    Shared Function GetListeElementsByAtelier(codeAtelier As Integer) As List(Of Production)

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim result = From source In db.Production
                       Where source.Code_atelier = codeAtelier _
                           AndAlso source.Code_production <> Nothing _
                           AndAlso Not source.Obsolete _
                       Select source

            Return result.ToList.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Has no Obsolete filter, so obsolete productions can still be fetched. SingleOrDefault gives
    ''' Nothing when no row matches. If two rows match it throws, and the catch then logs the error
    ''' and also returns Nothing.
    ''' </summary>
    Public Shared Function GetElementByCode(codeElement As Integer) As Production

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim result = From source In db.Production
                       Where source.Code_production = codeElement _
                       Select source

            Return result.SingleOrDefault
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try

    End Function
#End Region

#Region "Production"

    ''' <summary>
    ''' Returns every production type, sorted in memory by translated name.
    ''' </summary>
    Public Function GetListeTypeProduction() As List(Of TypeProduction)

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim result = From tp In db.TypeProduction _
                        Select tp
            Return result.ToList.OrderBy(Function(x) x.NomTraduction).ToList
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Depends on the working copy being set, because it reads its production code.
    ''' </summary>
    Public Function GetListeTypeRation() As List(Of TypeRation)

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Return TypeRationViewModel.GetListeElementsByProduction(Me._productionEnCours.Code_production)
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts the working copy as a new production. The reference gets the values only after
    ''' SetCodeProduction has assigned the code, so the inserted entity carries that code. Returns
    ''' False when validation fails or any save step throws.
    ''' </summary>
    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        If _productionEnCours.Valider(False) = True Then
            _productionEnCours.SetCodeProduction()
            ' Status 1 is written on insert; ModifierElement writes 2 instead.
            _productionEnCours.Statut = 1
            _productionSource.CopyFrom(_productionEnCours)
            ' The reference object, not the working copy, is the one attached to the db context.
            db.Production.InsertOnSubmit(_productionSource)
            Try
                db.SubmitChanges()

                ' Only these roles write the production name into the translation table, keyed by
                ' the production code and "PRODUCTION"; SupprimerTraduction removes rows with the
                ' same key.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_productionEnCours.Code_production, _productionEnCours.Nom, "PRODUCTION", "")
                End If

                SauvegarderCriteres()

                ' SauvegarderBoutons passes its exceptions on, so a button failure leads to the
                ' catch and a False result.
                SauvegarderBoutons()

                Return True
            Catch ex As Exception

                Logger.ErrorMessage( _
                    ex, _
                    System.Reflection.MethodInfo.GetCurrentMethod())
                ' Drops the pending insert so the db context does not try to submit it again on
                ' the next SubmitChanges.
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Updates the attached reference entity by copying the working copy onto it and submitting.
    ''' This assumes OpenProduction handed in an entity that the db context tracks.
    ''' </summary>
    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        ' Valider receives True here and False in AjouterElement.
        If _productionEnCours.Valider(True) = True Then

            _productionEnCours.Statut = 2
            _productionSource.CopyFrom(_productionEnCours)
            Try
                db.SubmitChanges()

                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_productionEnCours.Code_production, _productionEnCours.Nom, "PRODUCTION", "")
                End If

                SauvegarderCriteres()

                SauvegarderBoutons()

                Return True
            Catch ex As Exception

                Logger.ErrorMessage( _
                    ex, _
                    System.Reflection.MethodInfo.GetCurrentMethod())
                ' Only pending updates are discarded here, unlike the insert path.
                GestionBase.DiscardUpdates()
            End Try
        End If

        Return False
    End Function

    ''' <summary>
    ''' Passes the call through to ProductionRepository with the chosen atelier codes.
    ''' </summary>
    Friend Shared Function GetListeProductionsDispoByAtelier(listeSelectedAteliers As List(Of Integer)) As List(Of Integer)

        Return ProductionRepository.GetListeProductionsDispoByAtelier(listeSelectedAteliers)
    End Function

    ''' <summary>
    ''' Soft delete: each production is only flagged Obsolete, and the listing queries filter that
    ''' flag out. One SubmitChanges saves the whole batch, and the confirmation box is shown only
    ''' after it succeeds.
    ''' </summary>
    Public Function SupprimerElement(listeProductions As IList, Optional test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            For Each production As Production In listeProductions
                production.Obsolete = True
            Next

            db.SubmitChanges()

            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return True
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            ' Both discard calls run so that no flagged entity stays pending in the shared
            ' context.
            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

#End Region

#Region "Criteres"

    ''' <summary>
    ''' Rebuilds the standard criteria lists for the given type ration, or for code 0 when
    ''' typeRation is Nothing. Each listed criterion gets its selected and active state. Selected
    ''' ones are added to fresh lists on both objects, so the working copy and the reference start
    ''' out equal.
    ''' </summary>
    Public Function ChargerListeCriteres(ByVal typeRation As TypeRation) As List(Of Critere)

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            _productionSource.ListeCriteres = New List(Of Critere)
            _productionEnCours.ListeCriteres = New List(Of Critere)
            Dim codeTypeRation As Integer = 0
            If Not IsNothing(typeRation) Then
                codeTypeRation = typeRation.Code_type_ration
            End If
            ' The candidate list is taken from CritereViewModel for this type ration and
            ' production; the saved selection is read separately below.
            Dim listeElementCriteres As IList = CritereViewModel.GetListeElements(TypeCritere.Critere, codeTypeRation, _productionEnCours.Code_production)
            Dim listeCriteresIdSelectionne As New List(Of Integer)

            ' Stored for the later SauvegarderCriteres call, so criteria are saved under the same
            ' type ration they were loaded for.
            codeTypeRationEnCours = 0
            If Not IsNothing(typeRation) Then
                codeTypeRationEnCours = typeRation.Code_type_ration
            End If

            Dim listeCriteresSelectionne = CritereProductionRepository.ChargerListeCriteresByProductionTypeRation(_productionSource.Code_production, codeTypeRationEnCours, True)
            If listeCriteresSelectionne.Count > 0 Then
                listeCriteresIdSelectionne = listeCriteresSelectionne.Select(Function(source) _
                                                   source.Code_critere).ToList()
            End If


            For Each critere As Critere In listeElementCriteres
                ' Code 0 is always selected. For example, with saved codes {4, 7} and candidates
                ' 0, 4, 5 and 7, the items 0, 4 and 7 are selected and added to both lists, and 5
                ' is not.
                If listeCriteresIdSelectionne.Contains(critere.Code_critere) Or critere.Code_critere = 0 Then
                    critere.Etat.EstSelectionne = True
                    _productionSource.ListeCriteres.Add(critere)
                    _productionEnCours.ListeCriteres.Add(critere)
                Else
                    critere.Etat.EstSelectionne = False
                End If

                ' Code 0 is made inactive, so the Rafraichit methods, which only act on active
                ' items, can never remove it.
                If critere.Code_critere = 0 Then
                    critere.Etat.EstActive = False
                Else
                    critere.Etat.EstActive = True
                End If
            Next

            Return listeElementCriteres
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same selection rules as ChargerListeCriteres, for the economic criteria. The candidate list
    ''' is requested with 0, 0, so it does not depend on a type ration or production.
    ''' </summary>
    Public Function ChargerListeCriteresEconomiques() As List(Of CritereEconomique)

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            _productionSource.ListeCriteresEconomiques = New List(Of CritereEconomique)
            _productionEnCours.ListeCriteresEconomiques = New List(Of CritereEconomique)
            Dim listeElementCriteresEco As IList = CritereViewModel.GetListeElements(TypeCritere.CritereEconomique, 0, 0)
            Dim listeCriteresEcoIdSelectionne As New List(Of Integer)
            Dim listeCriterEco = CritereEconomiqueProductionRepository.ChargerListeCriteresEconomiquesByProduction(_productionSource.Code_production, True)
            If listeCriterEco.Count > 0 Then
                listeCriteresEcoIdSelectionne = listeCriterEco.Select(Function(source) _
                                                                          source.Code_critere_economique).ToList()
            End If
            For Each critereEconomique As CritereEconomique In listeElementCriteresEco
                If listeCriteresEcoIdSelectionne.Contains(critereEconomique.Code_critere_economique) Or critereEconomique.Code_critere_economique = 0 Then
                    critereEconomique.Etat.EstSelectionne = True
                    _productionSource.ListeCriteresEconomiques.Add(critereEconomique)
                    _productionEnCours.ListeCriteresEconomiques.Add(critereEconomique)
                Else
                    critereEconomique.Etat.EstSelectionne = False
                End If

                If critereEconomique.Code_critere_economique = 0 Then
                    critereEconomique.Etat.EstActive = False
                Else
                    critereEconomique.Etat.EstActive = True
                End If
            Next

            Return listeElementCriteresEco
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same selection rules as ChargerListeCriteres, for the breeding criteria. Each candidate is
    ''' also stamped with the reference production code before it is returned.
    ''' </summary>
    Public Function ChargerListeCriteresElevage() As List(Of CritereElevage)

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            _productionSource.ListeCriteresElevage = New List(Of CritereElevage)
            _productionEnCours.ListeCriteresElevage = New List(Of CritereElevage)
            Dim listeElementCriteresElev As IList = CritereViewModel.GetListeElements(TypeCritere.CritereElevage, 0, 0)
            Dim listeCriteresElevIdSelectionne As New List(Of Integer)
            Dim listeCriterElev = CritereElevageProductionRepository.ChargerListeCriteresElevageByProduction(_productionSource.Code_production, True)
            If listeCriterElev.Count > 0 Then
                listeCriteresElevIdSelectionne = listeCriterElev.Select(Function(source) _
                                                                                 source.Code_critere_elevage).ToList()
            End If

            For Each critereElevage As CritereElevage In listeElementCriteresElev
                critereElevage.CodeProduction = _productionSource.Code_production

                If listeCriteresElevIdSelectionne.Contains(critereElevage.Code_critere_elevage) Or critereElevage.Code_critere_elevage = 0 Then
                    critereElevage.Etat.EstSelectionne = True
                    _productionSource.ListeCriteresElevage.Add(critereElevage)
                    _productionEnCours.ListeCriteresElevage.Add(critereElevage)
                Else
                    critereElevage.Etat.EstSelectionne = False
                End If

                If critereElevage.Code_critere_elevage = 0 Then
                    critereElevage.Etat.EstActive = False
                Else
                    critereElevage.Etat.EstActive = True
                End If
            Next

            Return listeElementCriteresElev
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the three criteria lists through their repositories. It then rebuilds the reference
    ''' lists with CloneListe from the working lists, so later comparisons start from the saved
    ''' selection. Exceptions are not caught here, so they reach the caller's catch.
    ''' </summary>
    Public Sub SauvegarderCriteres()

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        CritereProductionRepository.SauvegarderCriteres(_productionEnCours.Code_production, Val(codeTypeRationEnCours), _productionEnCours.ListeCriteres)
        CritereEconomiqueProductionRepository.SauvegarderCriteres(_productionEnCours.Code_production, _productionEnCours.ListeCriteresEconomiques)
        CritereElevageProductionRepository.SauvegarderCriteres(_productionEnCours.Code_production, _productionEnCours.ListeCriteresElevage)
        _productionSource.ListeCriteres = FunctionsApplication.CloneListe(Of Critere)(_productionEnCours.ListeCriteres)
        _productionSource.ListeCriteresEconomiques = FunctionsApplication.CloneListe(Of CritereEconomique)(_productionEnCours.ListeCriteresEconomiques)
        _productionSource.ListeCriteresElevage = FunctionsApplication.CloneListe(Of CritereElevage)(_productionEnCours.ListeCriteresElevage)
    End Sub

    ''' <summary>
    ''' Only the standard criteria are removed; the economic and breeding criteria rows are left
    ''' alone.
    ''' </summary>
    Public Sub SupprimerCriteres()

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        CritereProductionRepository.SupprimerCriteresByCodeProduction(_productionEnCours.Code_production)
    End Sub

#End Region

#Region "Boutons"

    ''' <summary>
    ''' Lists every button from BoutonViewModel.GetListeElementsUnique(False). Buttons already
    ''' linked to the reference production for the current application are selected and added to
    ''' both objects' button lists, following the same code 0 rules as the criteria.
    ''' </summary>
    Public Function ChargerListeBoutons() As List(Of Bouton)

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        Try

            _productionSource.ListeBoutons = New List(Of Bouton)
            _productionEnCours.ListeBoutons = New List(Of Bouton)
            Dim listeElementBoutons As List(Of Bouton) = BoutonViewModel.GetListeElementsUnique(False)
            Dim listeBoutonsIdSelectionne As New List(Of Integer)

            Dim listeBoutonsSelectionne = From atel In db.BoutonProduction
                                                Where atel.Code_production = _productionSource.Code_production _
                                                   AndAlso atel.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                                Select atel.Code_bouton
            If listeBoutonsSelectionne.Count > 0 Then
                listeBoutonsIdSelectionne = listeBoutonsSelectionne.ToList
            End If


            For Each bouton As Bouton In listeElementBoutons
                If listeBoutonsIdSelectionne.Contains(bouton.Code_bouton) Or bouton.Code_bouton = 0 Then
                    bouton.Etat.EstSelectionne = True
                    _productionSource.ListeBoutons.Add(bouton)
                    _productionEnCours.ListeBoutons.Add(bouton)
                Else
                    bouton.Etat.EstSelectionne = False
                End If

                If bouton.Code_bouton = 0 Then
                    bouton.Etat.EstActive = False
                Else
                    bouton.Etat.EstActive = True
                End If
            Next

            Return listeElementBoutons
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the production's button links for the current application inside a transaction. It
    ''' deletes the existing rows and submits, then inserts one row with status 1 for each button in
    ''' the working list, submits, and commits.
    ''' </summary>
    Public Sub SauvegarderBoutons()

        Logger.EcritFunctionName( _
              System.Reflection.MethodInfo.GetCurrentMethod())
        Dim connexionOuverteIci As Boolean = False
        Try
            ' The returned flag records whether this call opened the connection; FinirTransaction
            ' receives it in the Finally block.
            connexionOuverteIci = GestionBase.DebuterTransaction()
            db.BoutonProduction.DeleteAllOnSubmit(From btn In db.BoutonProduction
               Where btn.Code_production = _productionEnCours.Code_production _
                   AndAlso btn.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application)

            ' The deletes are submitted before the inserts, so that a re-inserted button code does
            ' not meet its old row still waiting for deletion.
            db.SubmitChanges()

            For Each element As Bouton In _productionEnCours.ListeBoutons.Select(Function(element1) element1)
                db.BoutonProduction.InsertOnSubmit(New BoutonProduction With {.Code_production = _productionEnCours.Code_production, .Code_bouton = element.Code_bouton, .Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application, .Statut = 1})
            Next
            db.SubmitChanges()
            db.Transaction.Commit()
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            ' Rolls back only when a transaction was actually started, discards pending changes,
            ' then rethrows so the caller sees the failure.
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            GestionBase.DiscardInsertsAndDeletes()
            Throw
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the button links for the current application only. Unlike SauvegarderBoutons, errors
    ''' are logged and swallowed.
    ''' </summary>
    Public Sub SupprimerBoutons()

        Logger.EcritFunctionName( _
               System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            db.BoutonProduction.DeleteAllOnSubmit(From ar In db.BoutonProduction
               Where ar.Code_production = _productionEnCours.Code_production _
                   AndAlso ar.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application)
            db.SubmitChanges()

        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' True as soon as the working copy differs from the reference according to Production.EstEgal.
    ''' </summary>
    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee


        Return Not _productionEnCours.EstEgal(_productionSource)
    End Function

    ''' <summary>
    ''' Both objects are new and separate, so the screen starts with no changes. AjouterElement
    ''' later inserts the reference.
    ''' </summary>
    Public Function CreateNewProduction() As Production

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        _productionEnCours = New Production
        _productionSource = New Production

        Return _productionEnCours
    End Function

    ''' <summary>
    ''' The chosen entity becomes the reference and the screen edits a fresh copy of it, so the
    ''' entity itself changes only when ModifierElement copies the edits back.
    ''' </summary>
    Public Function OpenProduction(productionChoisi As Production) As Production

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())
        _productionEnCours = New Production
        _productionSource = productionChoisi
        _productionEnCours.CopyFrom(_productionSource)

        Return _productionEnCours
    End Function

    Public Function AbaquePresent() As Boolean

        ' Reads the reference production code, not the working copy.
        Return _productionSource.Code_production = 13
    End Function

    ''' <summary>
    ''' Brings the working button list in line with the checkbox of the item whose code equals code.
    ''' A selected item is appended and a cleared item is removed. Inactive items, such as code 0,
    ''' are skipped. For example, clearing button 5 removes that Bouton from the working list, and
    ''' ModificationApportee can then report a change.
    ''' </summary>
    Public Function RafraichitListeBoutons(listeSource As List(Of Bouton), code As Integer) As List(Of Bouton)

        Logger.EcritFunctionName( _
        System.Reflection.MethodInfo.GetCurrentMethod())
        For Each source As Bouton In listeSource
            If source.Code_bouton = code And source.Etat.EstActive Then
                If source.Etat.EstSelectionne Then
                    _productionEnCours.ListeBoutons.Add(source)
                Else
                    _productionEnCours.ListeBoutons.Remove(source)
                End If
            End If
        Next

        Return listeSource
    End Function

    ''' <summary>
    ''' Same toggle logic as RafraichitListeBoutons, applied to the standard criteria list of the
    ''' working copy.
    ''' </summary>
    Public Function RafraichitListeCriteres(listeSource As List(Of Critere), code As Integer) As List(Of Critere)

        Logger.EcritFunctionName( _
        System.Reflection.MethodInfo.GetCurrentMethod())
        For Each source As Critere In listeSource
            If source.Code_critere = code And source.Etat.EstActive Then
                If source.Etat.EstSelectionne Then
                    _productionEnCours.ListeCriteres.Add(source)
                Else
                    _productionEnCours.ListeCriteres.Remove(source)
                End If
            End If
        Next

        Return listeSource
    End Function

    ''' <summary>
    ''' Same toggle logic, applied to the economic criteria list of the working copy.
    ''' </summary>
    Public Function RafraichitListeCriteresEconomiques(listeSource As List(Of CritereEconomique), code As Integer) As List(Of CritereEconomique)

        Logger.EcritFunctionName( _
        System.Reflection.MethodInfo.GetCurrentMethod())
        For Each source As CritereEconomique In listeSource
            If source.Code_critere_economique = code And source.Etat.EstActive Then
                If source.Etat.EstSelectionne Then
                    _productionEnCours.ListeCriteresEconomiques.Add(source)
                Else
                    _productionEnCours.ListeCriteresEconomiques.Remove(source)
                End If
            End If
        Next

        Return listeSource
    End Function

    ''' <summary>
    ''' Same toggle logic, applied to the breeding criteria list of the working copy.
    ''' </summary>
    Public Function RafraichitListeCriteresElevage(listeSource As List(Of CritereElevage), code As Integer) As List(Of CritereElevage)

        Logger.EcritFunctionName( _
        System.Reflection.MethodInfo.GetCurrentMethod())
        For Each source As CritereElevage In listeSource
            If source.Code_critere_elevage = code And source.Etat.EstActive Then
                If source.Etat.EstSelectionne Then
                    _productionEnCours.ListeCriteresElevage.Add(source)
                Else
                    _productionEnCours.ListeCriteresElevage.Remove(source)
                End If
            End If
        Next

        Return listeSource
    End Function

    ''' <summary>
    ''' Deletes the translation rows for this production code under the table name "PRODUCTION", the
    ''' key that AjouterElement and ModifierElement write. Returns False and discards pending
    ''' deletes on failure.
    ''' </summary>
    Public Function SupprimerTraduction(codeProduction As Integer) As Boolean Implements IViewModel.SupprimerTraduction

        Logger.EcritFunctionName( _
            System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            db.Traduction.DeleteAllOnSubmit(From ar In db.Traduction
                                            Where ar.Code = codeProduction _
                                                     AndAlso ar.Nom_table = "PRODUCTION")

            db.SubmitChanges()

            Return True
        Catch ex As Exception

            Logger.ErrorMessage( _
                ex, _
                System.Reflection.MethodInfo.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()

            Return False
        End Try
    End Function

End Class
