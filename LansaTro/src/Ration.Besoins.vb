' Prepares and runs the needs calculation for a ration. The product lists of the numbered
' calculation steps are reset first. Each step then gets a cumulative product list built from
' copies of earlier products. The needs calculation itself goes through a builder from the current
' production, or from RationVLML in ML mode. The shared helpers RenvoieGMQBande and RenvoiePV
' adjust the daily gain and the live weight for single-phase or bi-phase rations. Everything works
' on EtapeEnCours, so the current step must be set before these methods are called.
Imports System.Data.Linq
Imports System.Data.Sql
Imports System.Windows
Imports System.Dynamic
Imports System.Reflection
Imports System.Windows.Threading
Imports LansaTro.IxnotecRationDataContext
Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable


    Public Sub InitialiserProduitsCalcul()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ListeAllProduits = New List(Of Produit)
        ListeProduitCalculInfo = New List(Of ProduitCalculInfo)

        ' Steps 4 and 4.5 are used without a null check, so both must exist in ListeEtapesCalcul.
        ' SingleOrDefault also throws if two steps share a number.
        Dim EtapeCalculDAE As EtapeCalcul = ListeEtapesCalcul.Where(Function(et) et.Numero = 4).Select(Function(et) et).SingleOrDefault
        EtapeCalculDAE.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
        EtapeCalculDAE.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)

        Dim EtapeCalculDAE_PLB As EtapeCalcul = ListeEtapesCalcul.Where(Function(et) et.Numero = 4.5).Select(Function(et) et).SingleOrDefault
        EtapeCalculDAE_PLB.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
        EtapeCalculDAE_PLB.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)

        Dim EtapeCalculRationExtraite As EtapeCalcul = ListeEtapesCalcul.Where(Function(et) et.Numero = 5).Select(Function(et) et).SingleOrDefault
        ' Steps 5 to 8 are optional: a missing step is skipped, and only the steps present get
        ' fresh empty lists.
        If Not IsNothing(EtapeCalculRationExtraite) Then EtapeCalculRationExtraite.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
        If Not IsNothing(EtapeCalculRationExtraite) Then EtapeCalculRationExtraite.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)

        Dim EtapeCalculAhormones As EtapeCalcul = ListeEtapesCalcul.Where(Function(et) et.Numero = 6).Select(Function(et) et).SingleOrDefault
        If Not IsNothing(EtapeCalculAhormones) Then EtapeCalculAhormones.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
        If Not IsNothing(EtapeCalculAhormones) Then EtapeCalculAhormones.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)

        Dim EtapeCalculBhormones As EtapeCalcul = ListeEtapesCalcul.Where(Function(et) et.Numero = 7).Select(Function(et) et).SingleOrDefault
        If Not IsNothing(EtapeCalculBhormones) Then EtapeCalculBhormones.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
        If Not IsNothing(EtapeCalculBhormones) Then EtapeCalculBhormones.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)

        Dim EtapeCalculCFdonneesVL_Huilerie As EtapeCalcul = ListeEtapesCalcul.Where(Function(et) et.Numero = 8).Select(Function(et) et).SingleOrDefault
        If Not IsNothing(EtapeCalculCFdonneesVL_Huilerie) Then EtapeCalculCFdonneesVL_Huilerie.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
        If Not IsNothing(EtapeCalculCFdonneesVL_Huilerie) Then EtapeCalculCFdonneesVL_Huilerie.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)

    End Sub


    Public Sub ChargerContenuRation()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' The cumulative list holds only copies of the current step's own products, with nothing
        ' carried over from earlier steps.
        EtapeEnCours.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)
        For Each produitCalcul As ProduitCalcul In EtapeEnCours.Donnees.ListeProduitCalcul
            Dim produitCumulee As New ProduitCalcul
            ' Each entry is a new ProduitCalcul filled by CopyFrom, not the same instance as the
            ' one in ListeProduitCalcul.
            produitCumulee.CopyFrom(produitCalcul)
            EtapeEnCours.Donnees.ListeProduitCumulee.Add(produitCumulee)
        Next
    End Sub

    Public Sub ChargerProduitsEtapeCalcul()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' For steps other than 7 and 8, the cumulative list is the previous step's cumulative
            ' list followed by this step's products. For example, 3 inherited plus 2 own gives 5
            ' entries.
            If EtapeEnCours.Numero <> 7 And EtapeEnCours.Numero <> 8 Then
                ' Moving back one step and then forward again is how the previous step is
                ' captured. EtapeEnCours must be back on the original step before the list is
                ' rebuilt.
                SetEtapePrecedent()
                Dim etapeCalculOld As EtapeCalcul = EtapeEnCours
                SetEtapeSuivant()
                EtapeEnCours.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)
                For Each produitCalcul As ProduitCalcul In etapeCalculOld.Donnees.ListeProduitCumulee
                    Dim produitCumulee As New ProduitCalcul
                    produitCumulee.CopyFrom(produitCalcul)
                    EtapeEnCours.Donnees.ListeProduitCumulee.Add(produitCumulee)
                Next

                For Each produitCalcul As ProduitCalcul In EtapeEnCours.Donnees.ListeProduitCalcul
                    Dim produitCumulee As New ProduitCalcul
                    produitCumulee.CopyFrom(produitCalcul)
                    EtapeEnCours.Donnees.ListeProduitCumulee.Add(produitCumulee)
                Next
            Else
                ' Steps 7 and 8 do not chain from the step before. They start from a copy of the
                ' reference step's cumulative list and add none of their own products.
                Dim EtapeCalculRef As EtapeCalcul = GetEtapeReference()
                EtapeEnCours.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)
                For Each produitCalcul As ProduitCalcul In EtapeCalculRef.Donnees.ListeProduitCumulee
                    Dim produitCumulee As New ProduitCalcul
                    produitCumulee.CopyFrom(produitCalcul)
                    EtapeEnCours.Donnees.ListeProduitCumulee.Add(produitCumulee)
                Next
            End If

        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller goes on even if the list was
            ' only partly rebuilt.
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Public Sub InitCIViewModel()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' The view model must be initialised before ValiderListeProduits checks the current step
        ' against the reference step and step 7.
        CIViewModel.InitCIViewModel(Me.ChargementCalcul, CorrectionViewModel, Code_production, Me)
        CIViewModel.ValiderListeProduits(EtapeEnCours, GetEtapeReference, GetEtapeByNumero(7))
    End Sub

    Public Sub ChargerPrixLait()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Select Case Code_production

            ' Production codes in this list take the milk price from economic criterion 1. Codes
            ' in the next list use criterion 7, and any other code leaves PrixLitre unchanged.
            Case 2, 3, 4, 51, 6, 7, 8, 53, 10, 11, 12, 56
                ' SingleOrDefault throws if two criteria share the code.
                PrixLitre = Val(CriteresViewModel.ListeCalculCritereEconomique.Where(Function(crit) crit.Code_critere_economique = 1).Select(Function(crit) crit.Valeur).SingleOrDefault)

            Case 20, 22, 24, 26, 28, 52
                PrixLitre = Val(CriteresViewModel.ListeCalculCritereEconomique.Where(Function(crit) crit.Code_critere_economique = 7).Select(Function(crit) crit.Valeur).SingleOrDefault)
        End Select
    End Sub

    Public Shared Function RenvoieGMQBande(RationBiPhase As Boolean, PremierePhase As Boolean, gmqReference As Single, GMQ_bande As Integer?, actionPlanRationnement As Boolean) As Single
        ' When this shared flag is set, the reference gain is returned unchanged and unrounded.
        If PUBLICATION_CDC_NOV_2018 Then Return gmqReference
        ' Storing the value in an Integer rounds the Single reference to a whole number.
        Dim gmq As Integer = gmqReference
        If Not RationBiPhase Then
            ' Single-phase ration: the +150 applies only under the action plan, so 800 gives 950,
            ' and without it 800 stays 800.
            If actionPlanRationnement Then gmq = gmqReference + 150
        Else
            If PremierePhase Then
                ' Bi-phase ration: a reference of 800 gives 950 in the first phase and 700 in the
                ' second.
                gmq = gmqReference + 150
            Else
                gmq = gmqReference - 100
            End If
        End If
        Return gmq
    End Function


    Public Shared Function RenvoiePV(RationBiPhase As Boolean, PremierePhase As Boolean, pv As Single, gmqReference As Single, PVfin As Single, poidsEntree As Single) As Single

        If RationBiPhase Then

            If PremierePhase Then
                ' In the first phase the weight is the midpoint of entry and end weight. For
                ' example, entry 30 and end 115 give 72.5.
                pv = (poidsEntree + PVfin) / 2
            Else
                ' In the second phase the weight is the end weight minus gmqReference/1000 times
                ' 30. For example, 115 - 0.8 * 30 = 91. For a single-phase ration, the pv passed
                ' in is returned as it is.
                pv = PVfin - (gmqReference / 1000) * 30
            End If
        End If
        Return pv
    End Function

    Public Sub CalculeBesoins(Optional donneesEnCours As DonneesCalcul = Nothing, Optional ML As Boolean = False, Optional niveau As Single = 0.0, Optional ligneCalcul As Boolean = False)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' With no data given, the current step's data is both the input and the place where the
        ' needs are written.
        If IsNothing(donneesEnCours) Then donneesEnCours = EtapeEnCours.Donnees

        ' ChangerProduction is called first so that RationProduction can supply a builder.
        If IsNothing(RationProduction) Then ChangerProduction()
        'On recupere la production qu'on doit calculer à partir des besoins

        Dim ProductionACalculer As Integer = Me.Code_production
        Dim calculBesoinsBuilder As CalculBesoinsBuilder
        If ML Then
            calculBesoinsBuilder = New RationVLML().GetBuilder(Me)
            ' ML mode always uses the RationVLML builder and computes criteria for production 3,
            ' whatever Code_production is.
            ProductionACalculer = 3
        Else
            calculBesoinsBuilder = Me.RationProduction.GetBuilder(Me)
        End If

        ' If there is no builder, the needs calculation is skipped, but
        ' AmelioreCalculBesoinPCaCristalSystem below still runs on the data.
        If Not IsNothing(calculBesoinsBuilder) Then
            ' The criteria are built with the heterogeneity coefficient's Value and the dispersion
            ' setting before being passed to the builder.
            Dim criteresBuilder = Me.CriteresViewModel.PreparerCriteresCalculBesoins(ML, niveau, ligneCalcul, ProductionACalculer, Me.CoefficientHeterogenite.Value).SetDispersionElevee(Me.Dispersion_elevee)

            ' action plan
            calculBesoinsBuilder.ActionProficell(Me.ActionCalculViewModel.ActionProficell).ActionExcelflore(Me.ActionCalculViewModel.ActionExcelflore).ActionSandibpro(Me.ActionCalculViewModel.ActionSandibpro).ActionTwinboost(Me.ActionCalculViewModel.ActionTwinboost).ActionCarnelite(Me.ActionCalculViewModel.ActionCarnelite)
            'Calcule des besoins
            calculBesoinsBuilder.SetCriteres(criteresBuilder.critere).SetIsCriteresConduit(Me.CorrectionViewModel.IsCriteresConduites())
            calculBesoinsBuilder.SetNutriments(donneesEnCours.ListeNutrimentsEtapeEnCours).SetCriteresElevage(Me.CriteresViewModel.criteresElevage)
            calculBesoinsBuilder.SetCriteresEconomiques(Me.CriteresViewModel.criteresEconomiques)
            calculBesoinsBuilder.SetDonnees(donneesEnCours).SetCorrections(Me.CorrectionViewModel.CorrectionsCalcul).SetIdealSystem(Me.CorrectionViewModel.IdealSystem)

            ' Every setter above must be called before LancerCalcul, because the calculation reads
            ' the criteria, nutrients, data and corrections they supply.
            calculBesoinsBuilder.LancerCalcul()

            ' The gain computed by the builder is written back to the production criteria, so
            ' later reads of GMQ see the calculated value.
            Me.CriteresViewModel.criteresProduction.GMQ = calculBesoinsBuilder.calculBesoins.criteresEnCours.GMQ
            ' After adjustment, the stored Besoin_msti replaces the computed MSTI before
            ' SetPlafonneMSTI is called.
            If donneesEnCours.ApresAjustement Then donneesEnCours.Besoins.MSTI = Me.Besoin_msti
            calculBesoinsBuilder.SetPlafonneMSTI()
            ' In ML mode, MSTI_ML records MSTI as it stands after SetPlafonneMSTI.
            If ML Then donneesEnCours.Besoins.MSTI_ML = donneesEnCours.Besoins.MSTI
        End If

        AmelioreCalculBesoinPCaCristalSystem(donneesEnCours)
    End Sub
End Class
