' Computes and checks a formula from a mineral dosage. Before calling CalculerResultat, the caller
' supplies the product lists with Init and the three dosages with SetPosologie, plus nutrients and
' the saved flag where needed. CalculerResultat chains stage B1, stage B2 (product percentages,
' then nutrients), cumulated intakes, bound checks, nutrient totals and the minimum-incorporation
' check, and returns False at the first stage that fails. Two product lists run side by side, one
' with and one without minimum incorporation, and each yields its own nutrient totals. Results are
' written back onto the shared product and nutrient objects.
Partial Public Class CDCFormuleCalculator

    Public Property ListeMPPredefini As List(Of EvremexCDCProduit)

    Public Property ListeMPCalcule As List(Of Produit)

    Public Property ListeMPCalculeSansMini As List(Of Produit)

    Public Property ListeNutriments As List(Of EvremexCDCNutrimentCommun)

    Public Property ListeNutrimentsComplete As List(Of NutrimentProduit)

    Public Property ListeNutrimentsCompleteSansMini As List(Of NutrimentProduit)

    Public Property ListeNutrimentsB1 As List(Of EvremexCDCNutrimentCommun)

    ''' <summary>
    ''' Set by SetPosologie. _posologieMineral is the divisor for product percentages and the
    ''' multiplier for AppCumule, so a zero value gives infinite or NaN Single results rather than
    ''' an exception.
    ''' </summary>
    Private _posologieHorsOption, _posologieInitial, _posologieMineral As Single

    ''' <summary>
    ''' When True, ValiderResultat accepts every nutrient without checking bounds and resets its
    ''' AppCumule to ApportRation.
    ''' </summary>
    Private _cdcSauvegarde As Boolean

    Private _miniIncorporationValide As Boolean = False

    Public Property MiniIncorporationValide As Boolean
        Get
            Return _miniIncorporationValide
        End Get
        Set(value As Boolean)
            _miniIncorporationValide = value
        End Set
    End Property

    Public Property ListeNutrimentsB2 As List(Of EvremexCDCNutrimentCommun)


    ''' <summary>
    ''' Only the list references are stored, so the PourcentageMB values computed later are written
    ''' onto the caller's own Produit objects.
    ''' </summary>
    Friend Sub Init(listeMP As List(Of Produit), listeProduitChosi As List(Of EvremexCDCProduit), ListeMPSansMini As List(Of Produit))

        _ListeMPCalcule = listeMP
        _ListeMPCalculeSansMini = ListeMPSansMini
        _ListeMPPredefini = listeProduitChosi

    End Sub

    Friend Sub SetPosologie(posologieHorsOption As Single, posologieMineral As Single, posologieInitial As Single)
        _posologieHorsOption = posologieHorsOption
        _posologieMineral = posologieMineral
        _posologieInitial = posologieInitial
    End Sub

    Friend Sub SetNutriments(listeNutriments As List(Of EvremexCDCNutrimentCommun), listeNutrimentsComplete As List(Of NutrimentProduit))

        _ListeNutriments = listeNutriments
        _ListeNutrimentsComplete = listeNutrimentsComplete

    End Sub

    Friend Sub SetCDCSauvegarde(cdcSauvegarde As Boolean)
        _cdcSauvegarde = cdcSauvegarde
    End Sub

    Friend Function CalculerEtapeB1() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return CalculerNutrimentsEtapeB1()
    End Function

    Friend Function CalculerEtapeB2() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        CalculerPourcentageProduits(ListeMPCalcule)
        ' The list without minimum incorporation may be Nothing, and CalculerPourcentageProduits
        ' then does nothing for it.
        CalculerPourcentageProduits(ListeMPCalculeSansMini)
        Return CalculerNutrimentsEtapeB2()
    End Function

    Friend Sub CalculerPourcentageProduits(ListeMP As List(Of Produit))

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Incorporation hors mine necessaire on retire les produits imposés B1
        If Not IsNothing(ListeMP) Then
            For Each produitCalcule In ListeMP
                ' The base share scales the coefficient by the ratio of the two dosages; for
                ' example, CoeffMB 0.2 with hors-option 30 and mineral 100 gives 0.06.
                produitCalcule.PourcentageMB = produitCalcule.CoeffMB * _posologieHorsOption / _posologieMineral
            Next

            ' Each predefined product with the same code adds its quantity as a share of the
            ' mineral dosage; a quantity of 5 on top of the example above gives 0.06 + 0.05 =
            ' 0.11. Duplicate codes in ListeMPPredefini each add their quantity.
            For Each produitCalcule As Produit In ListeMP
                For Each produitChosi As EvremexCDCProduit In ListeMPPredefini
                    If produitCalcule.CodeProduit = produitChosi.Code_produit Then
                        produitCalcule.PourcentageMB += produitChosi.Quantite / _posologieMineral
                    End If
                Next
            Next
        End If

    End Sub

    Friend Sub CalculerAppCumule()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Calcul AppCumule a pd =  App*pd/1000+ConcImin
        For Each nutriment As EvremexCDCNutrimentCommun In ListeNutrimentsB2
            ' Valeur is nullable, and reading .Value throws InvalidOperationException when it is
            ' empty.
            Dim concentration As Single = nutriment.Valeur.Value
            nutriment.ValeurComplet = nutriment.Valeur
            ' For example, dosage 100, concentration 50 and ApportRation 2 give 100 * 50 / 1000 +
            ' 2 = 7.
            nutriment.AppCumule = ((_posologieMineral * concentration / 1000) + nutriment.ApportRation)
        Next

    End Sub

    Friend Function ValiderResultat() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim resultatOk As Boolean = True
        'B2
        'Check si dans les bornes
        For Each nutriment As EvremexCDCNutrimentCommun In ListeNutrimentsB2
            If Not IsNothing(nutriment) Then
                If _cdcSauvegarde Then
                    nutriment.AppCumule = nutriment.ApportRation
                    nutriment.Ok = True
                Else
                    ' The bounds are checked against AppHorsOptions, not AppCumule. A missing Mini
                    ' means no lower bound, and the 0.001 tolerance lets a value just under Mini
                    ' pass: with Mini 10, 9.9995 becomes 10.0005 and is accepted.
                    If IsNothing(nutriment.Mini) OrElse Val(nutriment.AppHorsOptions) + 0.001 > Val(nutriment.Mini) Then
                        ' A missing Maxi means no upper bound, and a value equal to Maxi is
                        ' accepted.
                        If Not IsNothing(nutriment.Maxi) Then
                            If Val(nutriment.AppHorsOptions) > Val(nutriment.Maxi) Then
                                nutriment.Ok = False
                                resultatOk = False
                            Else
                                nutriment.Ok = True
                            End If
                        Else
                            nutriment.Ok = True
                        End If

                    Else
                        nutriment.Ok = False
                        resultatOk = False
                    End If
                End If
            End If
        Next

        Return resultatOk

    End Function

    ''' <summary>
    ''' Each stage depends on results from the one before, so this order must be kept. The result is
    ''' the minimum-incorporation check, run only after all earlier stages succeed.
    ''' </summary>
    Friend Function CalculerResultat() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If CalculerEtapeB1() Then
            If CalculerEtapeB2() Then
                CalculerAppCumule()
                If ValiderResultat() Then
                    CalculerNutrimentsTotal()
                    ValiderMiniIncorporation()
                    Return MiniIncorporationValide
                End If
            End If
        End If
        Return False
    End Function

    Friend Sub CalculerNutrimentsTotal()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Fresh lists replace any earlier results on each call.
            ListeNutrimentsComplete = New List(Of NutrimentProduit)
            ListeNutrimentsCompleteSansMini = New List(Of NutrimentProduit)

            Dim listeNutrimentProduit = NutrimentRepository.GetListeElementsByCategorie(TypeFicheProduit.Matiere_premiere)

            ' Both lists get exactly one entry per raw-material nutrient from the repository, in
            ' the same order.
            For Each nutriment In listeNutrimentProduit
                Dim valeurNutrimentTotal As Single? = Nothing
                Dim valeurNutrimentTotalSansMini As Single? = Nothing
                valeurNutrimentTotal = CalculerValeurNutriment(nutriment, valeurNutrimentTotal, ListeMPCalcule)
                ' Without a second product list, the entry without minimum incorporation is still
                ' added, with a Nothing value.
                If Not IsNothing(ListeMPCalculeSansMini) Then
                    valeurNutrimentTotalSansMini = CalculerValeurNutriment(nutriment, valeurNutrimentTotalSansMini, ListeMPCalculeSansMini)
                End If

                Dim nutrimentProduit As New NutrimentProduit With
                        {.Code_nutriment = nutriment.Code_nutriment,
                         .Ms = False,
                         .Valeur = valeurNutrimentTotal}

                Dim nutrimentProduitSansMini As New NutrimentProduit With
                        {.Code_nutriment = nutriment.Code_nutriment,
                         .Ms = False,
                         .Valeur = valeurNutrimentTotalSansMini}

                ListeNutrimentsComplete.Add(nutrimentProduit)
                ListeNutrimentsCompleteSansMini.Add(nutrimentProduitSansMini)
            Next
        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
        End Try
    End Sub

    Friend Sub ValiderMiniIncorporation()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' The flag starts True, and any product below its minimum sets it False. Only
            ' ListeMPCalcule is checked, and only products with a positive share.
            MiniIncorporationValide = True
            For Each prod In ListeMPCalcule
                If prod.PourcentageMB > 0 AndAlso Not IsNothing(prod.Mini_incorporation) Then
                    If prod.Mini_incorporation > 0 Then
                        ' PourcentageMB is a fraction while Mini_incorporation is a percentage,
                        ' hence the division by 100. With a minimum of 5, a share of 0.049995
                        ' differs from 0.05 by less than 0.00001 and is accepted, while 0.049 is
                        ' rejected.
                        If Val(prod.PourcentageMB) < Val(prod.Mini_incorporation / 100) AndAlso Math.Abs(Val(prod.PourcentageMB) - Val(prod.Mini_incorporation / 100)) > 0.00001 Then
                            MiniIncorporationValide = False
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
        End Try
    End Sub

End Class
