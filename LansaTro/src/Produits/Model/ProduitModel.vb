' Decides which product lists and product options each screen shows, based on the location the
' model was built with and on global application flags. GetListeElements hands the stored
' location-independent filters to the repository. The Afficher/Affiche methods combine the
' location with publication availability, user roles and regional module modes to decide
' visibility. The shared helpers judge a single ProduitSnapshot on its own flags. Nothing is
' cached, so each call reads the global flags again.
Imports LansaTro.Produits.Repository

Namespace Produits.Model
Public Class ProduitModel

    ''' <summary>
    ''' Set once by the constructor; every list and validation request goes through it.
    ''' </summary>
    Private _repository As Produits.Repository.IProduitRepository

    ''' <summary>
    ''' When True, GetListeElements ignores every filter argument and returns the without-nutrients
    ''' list instead.
    ''' </summary>
    Private _produitsSansNutriments As Boolean
    ''' <summary>
    ''' Passed to the repository as the unknown-category filter, so callers choose it per model
    ''' rather than per call.
    ''' </summary>
    Private _categorieInconnu As Boolean
    Private _location As Location
    Public ReadOnly Property Location As Location
        Get
            Return _location
        End Get
    End Property

    Public Sub New(repository As IProduitRepository,
                   ByVal location As Location,
                    Optional ByVal sansNutriments As Boolean = False,
                   Optional ByVal categorieInconnu As Boolean = False)

        _repository = repository
        _location = location
        _produitsSansNutriments = sansNutriments
        _categorieInconnu = categorieInconnu
    End Sub
    ''' <summary>
    ''' The result comes straight from the repository. For example, a model built with
    ''' sansNutriments = True returns the same list whatever obsolete, mineraux or baseCDC are.
    ''' </summary>
    Public Function GetListeElements(obsolete As Boolean,
                                 Optional ByVal toutesLesMarques As Boolean = False,
                                  Optional ByVal mineraux As Boolean = False,
                                  Optional ByVal baseCDC As Boolean = False,
                                  Optional ByVal mineralMAC As Boolean = False) As List(Of ProduitSnapshot)


        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not _produitsSansNutriments Then
            Return _repository.GetListeProduits(obsolete, toutesLesMarques, _categorieInconnu, mineraux, baseCDC, Nothing, mineralMAC)

        Else
            Return _repository.GetListeProduitsSansNutriments
        End If
    End Function
    ''' <summary>
    ''' The check is done entirely by the repository; this model adds only the log entry.
    ''' </summary>
    Public Function ValiderCategorieProduits() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return _repository.ValiderCategorieProduits
    End Function


    ''' <summary>
    ''' Returns True only on one of the listed paths and otherwise reaches the final False. A
    ''' NATIONAL location under Icownic matches no branch and always gets False.
    ''' </summary>
    Public Function AfficherOptionsMineraux() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' There are two rule sets. Outside Icownic, the options depend on the EvreMex
        ' publication and the user's role. Under Icownic, they depend on which regional
        ' mineral-carte mode is active.
        If Not GestionInterfaces.ApplicationJalveLio.Icownic Then

            ' And binds tighter than AndAlso, so the location and publication tests are combined
            ' first and the role test is applied only after both pass.
            If _location = Location.NATIONAL And PUBLICATION_CDC_EVREMEX_2022.Disponible = True AndAlso
                (EST_RESPONSABLE_NATION Or
                ADMINISTRATEUR) Then
                Return True
            ElseIf _location = Location.REGIONAL And PUBLICATION_CDC_EVREMEX_2022.Disponible = True AndAlso
                        (EST_RESPONSABLE_REGION Or
                        ADMINISTRATEUR) Then
                ' At regional level the role is not enough. EvreMex must also be active in the
                ' regional module, or the method falls through to False.
                If ModuleRegionalViewModel.EstEvreMexActive(Nothing) Then Return True
            ElseIf _location = Location.ELEVEUR And PUBLICATION_CDC_EVREMEX_2022.Disponible = True Then
                If ModuleRegionalViewModel.EstEvreMexActive(Nothing) Then Return True
            End If
        Else
            ' Under Icownic neither the EvreMex publication nor the user role is consulted at
            ' ELEVEUR level. Both levels accept either the stacking mode with its publication or
            ' the optimisation mode alone.
            If (_location = Location.REGIONAL AndAlso (EST_RESPONSABLE_REGION Or ADMINISTRATEUR)) Then
                If ModuleRegionalViewModel.EstGestionMineralCarteEmpilementActive And PUBLICATION_CDC_Empilement.Disponible Then
                    Return True
                ElseIf ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive Then
                    Return True
                End If
            ElseIf _location = Location.ELEVEUR Then
                If ModuleRegionalViewModel.EstGestionMineralCarteEmpilementActive And PUBLICATION_CDC_Empilement.Disponible Then
                    Return True
                ElseIf ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Outside Icownic the result is always True. Under Icownic only the stacking mode counts;
    ''' optimisation mode alone gives False.
    ''' </summary>
    Friend Function IsMineralALaCarte() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim isMAC As Boolean = False
        If Not GestionInterfaces.ApplicationJalveLio.Icownic Then

            isMAC = True
        Else
            If ModuleRegionalViewModel.EstGestionMineralCarteEmpilementActive Then
                isMAC = True
            End If
        End If
        Return isMAC
    End Function
    Friend Function AfficheProduitsObsoletes() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'seulement au niveau local
        If _location = Location.ELEVEUR Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Because Or evaluates both sides, AfficherOptionsMineraux still runs and logs even at ELEVEUR
    ''' level, where the first call already gives True.
    ''' </summary>
    Friend Function AfficheChoixProduits() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If AfficheProduitsObsoletes() = True Or AfficherOptionsMineraux() = True Then Return True Else Return False

    End Function

    ''' <summary>
    ''' A missing product and a regional product both give False, so only a non-null, non-regional
    ''' product can be deleted.
    ''' </summary>
    Friend Shared Function IsProduitSupprimable(produit As ProduitSnapshot) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(produit) Then Return False
        If produit.Regional Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A product is exportable only when it is present and none of the mineral-carte, regional or
    ''' obsolete flags is set. For example, an obsolete national product gives False.
    ''' </summary>
    Friend Shared Function IsProduitExportable(produit As ProduitSnapshot) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(produit) Then Return False
        If produit.Mineral_carte Then Return False
        If produit.Regional Then Return False
        If produit.Obsolete Then Return False
        Return True
    End Function

    Friend Shared Function AffichageLibra() As Boolean

        Return GestionInterfaces.ApplicationJalveLio.Icownic
    End Function
End Class
End Namespace
