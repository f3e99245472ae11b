' Reads and writes farmer (Eleveur) rows through the shared LINQ to SQL context Db, and most
' queries are limited to the base technician and region constants. A farmer is identified by the
' triple of farmer code, user code and user region. SupprimerElement uses that triple to remove
' the farmer's dependent records through other repositories before it deletes the farmer row. A
' farmer named "COMMUN" acts as a shared holder: AjouterEleveurCommun creates it with code 0 or
' converts an existing farmer, the SaufCommun list leaves out code 0, and deletion moves a
' farmer's products onto it. Writes go through Db.SubmitChanges, which sends every change pending
' in the shared context. Most write methods log failures and call the GestionBase discard methods
' instead of rethrowing.
Namespace BaseRepository
Public Class EleveurRepository

#Region "Public methods"

    ''' <summary>
    ''' When inactif is True, inactive farmers are included; when it is False, only rows with
    ''' Inactif = False are kept. Both branches sort by exploitation name and run the query at once
    ''' through ToList.
    ''' </summary>
    Public Shared Function GetListeElements(ByVal inactif As Boolean) As List(Of Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            If inactif Then
                Dim lst = (From elv In Db.Eleveur
                           Where elv.Code_user = CODE_TECHNICIEN_BASE AndAlso elv.Code_region_user = CODE_REGION_BASE
                           Order By elv.Nom_exploitation
                           Select elv
                           ).ToList()
                Return lst
            Else
                Dim lst = (From elv In Db.Eleveur
                           Where elv.Code_user = CODE_TECHNICIEN_BASE AndAlso elv.Code_region_user = CODE_REGION_BASE AndAlso elv.Inactif = False
                           Order By elv.Nom_exploitation
                           Select elv
                           ).ToList()
                Return lst
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        ' Reached only after the query has thrown, so callers get Nothing rather than an empty
        ' list and must test for it.
        Return Nothing

    End Function

    ''' <summary>
    ''' Same as GetListeElements, but it drops the farmer with code 0, the code AjouterEleveurCommun
    ''' gives to the common farmer it creates.
    ''' </summary>
    Public Shared Function GetListeElementsSaufCommun(ByVal inactif As Boolean) As List(Of Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            If inactif Then
                Dim lst = (From elv In Db.Eleveur
                           Where elv.Code_user = CODE_TECHNICIEN_BASE AndAlso elv.Code_region_user = CODE_REGION_BASE AndAlso elv.Code_eleveur <> 0
                           Order By elv.Nom_exploitation
                           Select elv
                           ).ToList
                Return lst
            Else
                Dim lst = (From elv In Db.Eleveur
                           Where elv.Code_user = CODE_TECHNICIEN_BASE AndAlso elv.Code_region_user = CODE_REGION_BASE AndAlso elv.Code_eleveur <> 0 AndAlso elv.Inactif = False
                           Order By elv.Nom_exploitation
                           Select elv
                           ).ToList()
                Return lst
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Only active farmers linked to at least one workshop returned by
    ''' AtelierViewModel.GetListeElementsEvremex.
    ''' </summary>
    Public Shared Function GetListeElementsEvremex() As List(Of Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' Workshop codes are gathered first and turned into farmer codes. The Contains call on
            ' that local list then becomes an IN filter in the SQL that is sent.
            Dim lstIdAt = (From source In AtelierViewModel.GetListeElementsEvremex
                           Select source.Code_atelier).ToList()

            Dim lstIdElvNC = AtelierEleveurRepository.GetListeEleveursEvremex(lstIdAt)

            Dim lst = (From elv In Db.Eleveur
                       Where elv.Code_user = CODE_TECHNICIEN_BASE AndAlso elv.Code_region_user = CODE_REGION_BASE AndAlso lstIdElvNC.Contains(elv.Code_eleveur) AndAlso elv.Inactif = False
                       Order By elv.Nom_exploitation
                       Select elv
                       ).ToList()
            Return lst
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        Return Nothing

    End Function

    Public Shared Function GetElementByCode(ByVal codeElement As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer) As Eleveur
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Negative user or region codes fall back to the base constants. For example, codeUser =
        ' -1 becomes CODE_TECHNICIEN_BASE, while 0 is used as given.
        If codeUser < 0 Then
            codeUser = CODE_TECHNICIEN_BASE
        End If

        If codeRegionUser < 0 Then
            codeRegionUser = CODE_REGION_BASE
        End If

        Try
            ' SingleOrDefault throws when more than one row matches the triple. That exception is
            ' logged below and Nothing is returned, just as when nothing matches.
            Dim r = (From source In Db.Eleveur
                    Where source.Code_eleveur = codeElement AndAlso source.Code_user = codeUser AndAlso source.Code_region_user = codeRegionUser
                    Select source
                    ).SingleOrDefault()

            Return r
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the first farmer of the user and region with this Heracles client code, or Nothing
    ''' if none matches or on error.
    ''' </summary>
    Public Shared Function GetElementByCodeHeracles(ByVal codeElement As String, ByVal codeUser As Integer, ByVal codeRegionUser As Integer) As Eleveur
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Same fallback to the base constants for negative codes as in GetElementByCode.
        If codeUser < 0 Then
            codeUser = CODE_TECHNICIEN_BASE
        End If

        If codeRegionUser < 0 Then
            codeRegionUser = CODE_REGION_BASE
        End If

        Try
            ' Unlike GetElementByCode, several farmers sharing one client code cause no error.
            ' With no Order By, which of them comes back is not fixed.
            Dim r = (From source In Db.Eleveur
                    Where source.Code_client_heracles = codeElement AndAlso source.Code_user = codeUser AndAlso source.Code_region_user = codeRegionUser
                    Select source
                    ).FirstOrDefault

            Return r
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the codes of every base farmer whose exploitation name equals the argument exactly,
    ''' or an empty list when none does. With no Try, database errors reach the caller.
    ''' </summary>
    Public Shared Function GetElementByNom(ByVal nomElement As String) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim r = (From source In Db.Eleveur
                Where source.Nom_exploitation = nomElement _
                        AndAlso source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                Select source.Code_eleveur
                ).ToList()

        Return r
    End Function

    ''' <summary>
    ''' The count covers every user and region scope and filters on the farmer's own Code_region, so
    ''' any farmer in the table marks the region as used.
    ''' </summary>
    Public Shared Function IsRegionUtilise(codeRegion As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim nombre = (From source In Db.Eleveur
                     Where source.Code_region = codeRegion
                     ).Count

        If nombre > 0 Then
            Return True
        End If

        Return False

    End Function

    Friend Shared Function GetListeEleveursSansGescom() As List(Of Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' A farmer counts as incomplete when any of Code_gescom, Siret or Ede is null or empty,
        ' and only farmers with Projet_data set are considered. GetCountEleveursSansGescom repeats
        ' this predicate, so the two must be changed together.
        Dim r = (From source In Db.Eleveur
                Where source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE _
                        And (source.Code_gescom = "" Or source.Code_gescom = String.Empty Or source.Code_gescom Is Nothing _
                             Or source.Siret = "" Or source.Siret = String.Empty Or source.Siret Is Nothing _
                             Or source.Ede = "" Or source.Ede = String.Empty Or source.Ede Is Nothing) _
                        And source.Projet_data = True
                Select source
                Order By source.Nom_exploitation
                ).ToList()

        Return r

    End Function

    Public Shared Function GetCountEleveursSansGescom() As Integer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The count is computed in the database with the same filter as
        ' GetListeEleveursSansGescom, without loading the rows.
        Dim r = (From qte In Db.Eleveur
                Where (qte.Code_gescom = "" Or qte.Code_gescom = String.Empty Or qte.Code_gescom Is Nothing _
                       Or qte.Siret = "" Or qte.Siret = String.Empty Or qte.Siret Is Nothing _
                       Or qte.Ede = "" Or qte.Ede = String.Empty Or qte.Ede Is Nothing) _
                        And qte.Projet_data = True And qte.Code_user = CODE_TECHNICIEN_BASE And qte.Code_region_user = CODE_REGION_BASE
                ).Count

        Return r

    End Function

    Public Shared Function GetEleveurCommun() As List(Of Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Matches on the name "COMMUN" rather than on code 0, so it also finds a farmer that
        ' AjouterEleveurCommun converted in place. The list may be empty or hold several rows.
        Dim r = (From source In Db.Eleveur
                 Where source.Nom_exploitation = "COMMUN" AndAlso source.Code_user = CODE_TECHNICIEN_BASE AndAlso source.Code_region_user = CODE_REGION_BASE
                 Select source
                 ).ToList

        Return r
    End Function

    Friend Shared Function AjouterElement(eleveurSource As Eleveur) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' SubmitChanges also sends any other change pending in the shared context. On failure,
            ' all pending inserts, deletes and updates are discarded and False is returned.
            Db.Eleveur.InsertOnSubmit(eleveurSource)
            Db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

            GestionBase.DiscardInsertsAndDeletes()
            GestionBase.DiscardUpdates()

            Return False
        End Try

    End Function

    ''' <summary>
    ''' No entity is passed. Edits already made to tracked Eleveur objects are saved by submitting
    ''' the shared context, and on failure they are discarded and False is returned.
    ''' </summary>
    Friend Shared Function ModifierElement() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

            GestionBase.DiscardInsertsAndDeletes()
            GestionBase.DiscardUpdates()

            Return False
        End Try

    End Function

    Public Shared Function SupprimerElement(item As Eleveur) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim bRetour = False
        Dim bEcriture As Boolean = False

        Try
            ' Dependent rows are removed first, each keyed by the farmer's code, user and region.
            ' The farmer row itself is deleted only at the end.
            AtelierEleveurRepository.SupprimerAtelierEleveur(item)

            SupprimerProductionEleveur(item)
            SystemeElevageEleveurRepository.SupprimerSE(item.Code_eleveur, item.Code_user, item.Code_region_user)

            ' SupprimerParametres catches its own errors, so a failure there does not stop the
            ' remaining steps of the deletion.
            SupprimerParametres(item)

            CritereProductionEleveurRepository.SupprimerCriteres(item)
            CritereEconomiqueProductionEleveurRepository.SupprimerCriteres(item)
            CritereElevageProductionEleveurRepository.SupprimerCriteres(item)

            EffetEnvironnementRepository.SupprimerEffetEnvironnementEleveur(item)

            ' Supprimer tous les ITK de cet eleveur
            Dim lstITK = (From source In Db.ITK
                          Where source.Code_eleveur = item.Code_eleveur _
                                AndAlso source.Code_user = item.Code_user _
                                AndAlso source.Code_region_user = item.Code_region_user
                          Select source
                        ).ToList()

            ' The ITK rows are read into a list first, so the loop works on a fixed set while
            ' SupprimerITK changes the database. The épuisette and recipe loops below do the same.
            For Each r In lstITK
                ITKViewModel.SupprimerITK(r)
            Next

            ' Supprimer tous les epuisettes de cet eleveur
            Dim lstEpu = (From source In Db.Epuisette
                          Where source.Code_eleveur = item.Code_eleveur _
                                AndAlso source.Code_user = item.Code_user _
                                AndAlso source.Code_region_user = item.Code_region_user
                          Select source
                        ).ToList()

            For Each r In lstEpu
                EpuisetteViewModel.SupprimerEpuisette(r)
            Next

            ' Supprimer tous les evremex de cet eleveur
            Dim lstCR = (From source In Db.EvremexRecette
                         Where source.Code_eleveur = item.Code_eleveur _
                                AndAlso source.Code_user = item.Code_user _
                                AndAlso source.Code_region_user = item.Code_region_user
                         Select source
                        ).ToList()

            For Each r In lstCR
                EvremexRecetteViewModel.SupprimerElement(r, True)
            Next

            ' Changer les produits parents sur le commun
            Dim lstP = (From source In Db.Produit
                        Where source.Code_eleveur = item.Code_eleveur _
                                AndAlso source.Code_user = item.Code_user AndAlso source.Code_region_user = item.Code_region_user
                        Select source
                        ).ToList

            ' Products are not deleted. Each one is reassigned to the common farmer with the
            ' Commun status, and these changes are submitted before the farmer itself is removed.
            For Each p In lstP
                p.Code_eleveur = EleveurViewModel.GetEleveurCommun().Code_eleveur
                p.Statut = eStatutParent.Commun
            Next

            Db.SubmitChanges()

            ' The farmer delete gets its own submit, after the product moves are already stored.
            Db.Eleveur.DeleteOnSubmit(item)
            Db.SubmitChanges()

            bRetour = True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Pending updates are discarded before pending inserts and deletes, whose discard
            ' submits, so the product changes made above are not saved or left pending.
            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
        End Try

        ' True only when every step and both submits have succeeded; any exception leaves it
        ' False.
        Return bRetour

    End Function

    ''' <summary>
    ''' Soft removal: the farmer row stays, but with Inactif set it drops out of the active-only
    ''' lists (GetListeElements(False), GetListeElementsSaufCommun(False) and
    ''' GetListeElementsEvremex).
    ''' </summary>
    Public Shared Sub DesacriverElement(item As Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            item.Inactif = True
            Db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardUpdates()
            GestionBase.DiscardInsertsAndDeletes()
        End Try

    End Sub

#End Region

#Region "Private methods"

    Private Shared Sub SupprimerProductionEleveur(ByVal eleveur As Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Delegates to ProductionEleveurRepository with the farmer's identifying triple.
        ProductionEleveurRepository.SupprimerProductionEleveur(eleveur.Code_eleveur, eleveur.Code_user, eleveur.Code_region_user)

    End Sub

    Private Shared Sub SupprimerParametres(eleveur As Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' ParametreAtelierElevage
            Db.ParametreAtelierElevage.DeleteAllOnSubmit(From el In Db.ParametreAtelierElevage
                                                         Where el.Code_eleveur = eleveur.Code_eleveur AndAlso _
                                                                el.Code_user = eleveur.Code_user AndAlso _
                                                                el.Code_region_user = eleveur.Code_region_user
                                                         Select el)

            Db.SubmitChanges()

            ' ParametreEpuisetteReference
            Db.ParametreEpuisetteReference.DeleteAllOnSubmit(From el In Db.ParametreEpuisetteReference
                                                             Where el.Code_eleveur = eleveur.Code_eleveur AndAlso _
                                                                    el.Code_user = eleveur.Code_user AndAlso _
                                                                    el.Code_region_user = eleveur.Code_region_user
                                                             Select el)

            Db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

            GestionBase.DiscardInsertsAndDeletes()
        End Try

    End Sub

    Friend Shared Sub AjouterEleveurCommun(Eleveur As Eleveur)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' An existing farmer is turned into the common one in place: its names, active flag,
            ' base country and Commun status are set, and its codes are kept.
            If Not IsNothing(Eleveur) Then
                Eleveur.Nom = "COMMUN"
                Eleveur.Nom_exploitation = "COMMUN"
                Eleveur.Inactif = False
                Eleveur.Code_pays = CODE_PAYS_BASE
                Eleveur.Statut = eStatutParent.Commun

                Db.SubmitChanges()
            Else
                Try
                    ' A new common farmer gets code 0 under the base technician and region, with
                    ' status Particulier. The inner Try handles insert failures, and the outer one
                    ' handles failures in the update branch.
                    Dim e = New Eleveur With {.Nom = "COMMUN",
                                              .Nom_exploitation = "COMMUN",
                                              .Code_eleveur = 0,
                                              .Code_region_user = CODE_REGION_BASE,
                                              .Code_user = CODE_TECHNICIEN_BASE,
                                              .Code_region = CODE_REGION_BASE,
                                              .Statut = eStatutParent.Particulier,
                                           .Code_pays = CODE_PAYS_BASE}

                    Db.Eleveur.InsertOnSubmit(e)
                    Db.SubmitChanges()
                Catch ex As Exception
                    Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                    GestionBase.DiscardInsertsAndDeletes()
                End Try
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try

    End Sub

#End Region


    ''' <summary>The common farmer of the id's technician and region, Nothing when there is none.</summary>
    Public Shared Function GetEleveurCommunLocal(id As Id) As Eleveur
        ' No logging and no Try, so query errors reach the caller. FirstOrDefault returns a single
        ' farmer even when several match.
        Return (From source In Db.Eleveur
                Where source.Nom_exploitation = "COMMUN" AndAlso source.Code_user = id.CodeUser AndAlso source.Code_region_user = id.CodeRegion
                Select source).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Farmers followed by a deleted technician are given back to their owner as their technician,
    ''' as GestionBase does for the base's own farmers.
    ''' </summary>
    Public Shared Sub NettoyerTechnicien(ByVal codeTechnicien As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Applies across every user and region. For example, a farmer with Code_user 5 followed by
        ' technician 12 gets Code_technicien 5 after NettoyerTechnicien(12). A submit failure
        ' propagates to the caller.
        For Each elv In (From source In Db.Eleveur Where source.Code_technicien = codeTechnicien Select source).ToList
            elv.Code_technicien = elv.Code_user
        Next
        Db.SubmitChanges()
    End Sub

End Class
End Namespace
