''' <summary>
''' Base for product screen models. Derived classes do the loading, saving and deleting. The
''' wrappers below add logging and decide how failures reach the caller.
''' </summary>
Public MustInherit Class ProduitCommunModel
    Friend MustOverride Function ChargerListeProduits(ByVal obsolete As Boolean,
                                ByVal mineraux As Boolean) As IEnumerable(Of ProduitCommun)

    Public MustOverride Function ModificationsApportee() As Boolean

    ''' <summary>
    ''' Any error from SauvegarderNutriments is logged and a log is sent, then rethrown so the
    ''' caller knows the save failed.
    ''' </summary>
    Friend Sub EnregistrerListes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Call SauvegarderNutriments()
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
            Throw
        End Try
    End Sub
    '''<summary>Enregistrement des données</summary>
    Friend MustOverride Function Enregistrer() As Boolean
    Friend MustOverride Sub SauvegarderNutriments()

    ''' <summary>
    ''' Returns False only when SupprimerNutriments throws. The exception is logged and sent, not
    ''' rethrown.
    ''' </summary>
    Friend Function SupprimerListes() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Call SupprimerNutriments()
            Return True
        Catch ex As Exception
            Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
            Return False
        End Try
    End Function
    Friend MustOverride Sub SupprimerNutriments()

    Friend MustOverride Function Valider() As Boolean

    Friend MustOverride Function Modifier(ByVal elementSelectionne As ProduitCommun) As ProduitCommun

    Friend MustOverride Function Ajouter() As ProduitCommun

    ''' <summary>
    ''' Has no error handling, unlike the save and delete wrappers, so exceptions reach the caller.
    ''' </summary>
    Friend Sub ChargerListes()
        Call ChargerListeNutriments()
    End Sub
    '''<summary>Charge la liste des nutriments sélectionnables</summary>
    Friend MustOverride Sub ChargerListeNutriments()

    Friend MustOverride Function Supprmer(ByVal elementSelectionne As ProduitCommun) As Boolean

    Friend Sub CopierDepuis(ByVal copie As ProduitCommunModel, ByVal location As EnumsApplication.Location)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
    End Sub
    '''<summary>Renvoit la liste de produits du CDC national sélectionée</summary>
    Friend MustOverride Sub CopierDepuisModeleNational(ByVal modele As CDCNationalModel)

    '''<summary>Renvoit la liste de produits du CDC régional sélectionée</summary>
    Friend MustOverride Sub CopierDepuisModeleRegional(ByVal modele As CDCRegionalModel)

End Class
