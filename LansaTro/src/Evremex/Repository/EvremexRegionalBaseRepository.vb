' Static data-access helpers for regional base records, where every call opens its own
' EvremexDataContext and restricts rows to the current application code from
' GestionInterfaces.ApplicationJalveLio. The two read functions return the DAO entities
' themselves, with no mapping, and return Nothing when an exception occurs. The modify, add and
' delete routines write through SubmitChanges. On failure they log the error and call
' GestionApplication.EnvoieLog, and only the delete reports success to its caller.
Namespace Evremex.Repository
Public Class EvremexRegionalBaseRepository

    ''' <summary>
    ''' Fonction qui renvoie la liste des bases disponibles 
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetListeBaseDispo() As List(Of DAO.EvremexBaseRegional)
        ' The method name is logged before the Try, so this trace is written even when the query
        ' fails.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim liste As List(Of DAO.EvremexBaseRegional)
            Using dbContext As New EvremexDataContext
                ' Only displayed bases are kept, sorted by Ordre_affichage. ToList runs the query
                ' while the context is still open inside the Using block.
                liste = (From source In dbContext.EvremexBaseRegional Where _
                             source.Code_region = CODE_REGION_BASE And source.Affiche And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select source Order By source.Ordre_affichage).ToList()
            End Using
            ' Callers can tell the cases apart: no matching row gives an empty list, while a
            ' failure gives Nothing from the Catch.
            Return liste
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fonction qui retourne la liste des bases d'une région 
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetListeBase() As List(Of DAO.EvremexBaseRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim liste As List(Of DAO.EvremexBaseRegional)
            Using dbContext As New EvremexDataContext
                ' Unlike GetListeBaseDispo, there is no Affiche filter here, so hidden bases are
                ' included, and the list is sorted by Nom rather than display order.
                liste = (From source In dbContext.EvremexBaseRegional Where _
                             source.Code_region = CODE_REGION_BASE And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select source Order By source.Nom).ToList()
            End Using
            Return liste
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Procedure qui permet de modifier une base 
    ''' </summary>
    ''' <param name="elementSource"></param>
    Friend Shared Sub ModifierBase(elementSource As DAO.EvremexBaseRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Using dbContext As New EvremexDataContext
                ' The row is found by its code, the caller's region and the application code.
                ' SingleOrDefault throws if several rows match. If none match, baseRegional is
                ' Nothing, the next line throws, and control goes to the Catch.
                Dim baseRegional As DAO.EvremexBaseRegional = (From source In dbContext.EvremexBaseRegional Where source.Code_evremex_base_regional = elementSource.Code_evremex_base_regional And source.Code_region = elementSource.Code_region And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select source).SingleOrDefault()

                ' Only display order, name and visibility are copied from the source; the key
                ' fields stay as loaded.
                baseRegional.Ordre_affichage = elementSource.Ordre_affichage
                baseRegional.Nom = elementSource.Nom
                baseRegional.Affiche = elementSource.Affiche
                ' The row is flagged with StatutEnregistrement.AModifier, so the stored status
                ' records that it was edited.
                baseRegional.Statut = StatutEnregistrement.AModifier
                dbContext.SubmitChanges()
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            '------Envoie Log
            Call GestionApplication.EnvoieLog(False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Procedure qui permet d'ajouter une base 
    ''' </summary>
    ''' <param name="elementSource"></param>
    Friend Shared Sub AjouterBase(elementSource As DAO.EvremexBaseRegional)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Using dbContext As New EvremexDataContext
                ' SetCodeBase runs on the source first, so the Code_evremex_base_regional copied
                ' below is the value it leaves there.
                elementSource.SetCodeBase()
                ' A separate entity is inserted rather than elementSource. Its region and
                ' application code are forced to CODE_REGION_BASE and the current application,
                ' whatever the source holds.
                Dim baseElement As New DAO.EvremexBaseRegional With {
                        .Code_evremex_base_regional = elementSource.Code_evremex_base_regional,
                        .Code_region = Declarations.CODE_REGION_BASE,
                        .Nom = elementSource.Nom,
                        .Ordre_affichage = elementSource.Ordre_affichage,
                        .Affiche = elementSource.Affiche,
                        .Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application,
                        .Statut = StatutEnregistrement.Ajoute}

                ' The caller's object is updated to match the inserted row. This happens before
                ' SubmitChanges, so these values remain even if the insert then fails.
                elementSource.Code_region = Declarations.CODE_REGION_BASE
                elementSource.Statut = StatutEnregistrement.Ajoute

                dbContext.EvremexBaseRegional.InsertOnSubmit(baseElement)
                dbContext.SubmitChanges()
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            '------Envoie Log
            Call GestionApplication.EnvoieLog(False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Procedure qui permet de supprimer une base 
    ''' </summary>
    ''' <param name="elementSelectionne"></param>
    Friend Shared Function SupprimerBase(elementSelectionne As DAO.EvremexBaseRegional) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Using dbContext As New EvremexDataContext
                '------Supprime l'élément
                dbContext.EvremexBaseRegional.DeleteAllOnSubmit(From source In dbContext.EvremexBaseRegional _
                                                                   Where source.Code_evremex_base_regional = elementSelectionne.Code_evremex_base_regional _
                                                                   And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                                                   And source.Code_region = elementSelectionne.Code_region)
                 
                ' When no row matches the filter, nothing is deleted and no error is raised.
                dbContext.SubmitChanges()
            End Using
            ' True only means the submit did not throw, not that a row was actually removed.
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            '------Envoie Log
            Call GestionApplication.EnvoieLog(False, False)
            ' False is returned after the error has been logged and the log has been sent.
            Return False
        End Try
    End Function
End Class

End Namespace
