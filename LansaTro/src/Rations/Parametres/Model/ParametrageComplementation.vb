' Holds the supplement settings of one calculation (a step, a minimum and a maximum level in
' litres) and builds the choice lists shown for them. Initialiser or CopierInfo loads the stored
' or default record into infoSource and copies its values into working fields. RafraichiPP then
' sets the permitted production and builds the min and max lists, which keep only levels above it.
' The Set methods change one working value by code and rebuild both lists, ValiderChangements
' writes the working values back into infoSource, and saving passes this object to the repository,
' which reads Max, Min and PasProgression.
Imports LansaTro.Rations.Parametres.Repository

Namespace Rations.Parametres.Model
Public Class ParametrageComplementation

#Region "ATTRIBUTES"
    ''' <summary>
    ''' Permitted production; only levels strictly above it enter the min and max lists. It stays 0
    ''' until RafraichiPP is called.
    ''' </summary>
    Private _productionPermise As Double = 0
    ''' <summary>
    ''' Record loaded from the repository or built by default; the working fields are copied from
    ''' it, and only ValiderChangements and CopierInfo write into it.
    ''' </summary>
    Private infoSource As CalculComplementation
    Private _pasProgression As Double
    Private _min As Double
    Private _max As Double

    ''' <summary>
    ''' Codes of the selected entries in the three lists; each keeps its previous value when no
    ''' entry matches the working value.
    ''' </summary>
    Private _CodeMin%
    Private _CodeMax%
    Private _CodePasProgression%
#End Region

#Region "FCTs PROPRIETES"

    Friend ReadOnly Property PasProgression As Double
        Get
            Return _pasProgression
        End Get
    End Property


    Friend ReadOnly Property Min As Double
        Get
            Return _min
        End Get
    End Property


    Friend ReadOnly Property Max As Double
        Get
            Return _max
        End Get
    End Property

    Public ReadOnly Property CodeMin As Integer
        Get
            Return Me._CodeMin
        End Get
    End Property

    Public ReadOnly Property CodeMax As Integer
        Get
            Return Me._CodeMax
        End Get
    End Property

    Public ReadOnly Property CodePasProgression As Integer
        Get
            Return Me._CodePasProgression
        End Get
    End Property

    Friend ReadOnly Property ListePasProgression As List(Of Reference)
        Get
            Return _listePasProgression
        End Get
    End Property
    Private _listePasProgression As List(Of Reference)


    Friend ReadOnly Property ListeMin As List(Of Reference)
        Get
            Return _listeMin
        End Get
    End Property
    Private _listeMin As List(Of Reference)

    Friend ReadOnly Property ListeMax As List(Of Reference)
        Get
            Return _listeMax
        End Get
    End Property
    Private _listeMax As List(Of Reference)

#End Region

#Region "CONSTRUCTEURS"

    ''' <summary>
    ''' Builds the step list at once so it exists before Initialiser; _pasProgression is still 0
    ''' here, so no step code is selected yet.
    ''' </summary>
    Public Sub New()
        GenererPasProgression() ' Génération des produits non dépendant du ProdP
    End Sub
#End Region

#Region "FONCTIONS PUBLIQUES"

    Public Sub Initialiser(ByVal codeCalcul As Int32)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' The record is reloaded only when none is held or the calculation changes; for the same
        ' calculation the held record, with any values committed by ValiderChangements, is kept.
        If IsNothing(infoSource) OrElse infoSource.Code_calcul <> codeCalcul Then
            ' Chargement des données sauvegardées liées à ce calcul
            infoSource = ParametresComplementationRepository.ChargerParametres(codeCalcul, CODE_TECHNICIEN_BASE, CODE_REGION_BASE)

            If IsNothing(infoSource) Then ' Si aucun paramétrage modifié n'a été trouvé pour ce calcul, on en génère un par défaut
                infoSource = New CalculComplementation With {.Code_calcul = codeCalcul, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, .Cumul_ci = False, .Niveau_maximum_complementation = 60, .Niveau_minimum_complementation = 0, .Pas_progression = 2.5}
            End If
        End If
        ' Only the step list is rebuilt here; the min and max lists wait for RafraichiPP, because
        ' they need the permitted production.
        ChargerParametresCalcul()
    End Sub

    ''' <summary>
    ''' Copies the choices of another view model into the held record, loading it first when none is
    ''' held, then reloads the working fields from it.
    ''' </summary>
    Friend Sub CopierInfo(ByVal paramVM As LansaTro.Rations.Parametres.ViewModel.ParametrageComplementationVM, ByVal codeCalcul As Int32)
        If IsNothing(infoSource) Then
            Initialiser(codeCalcul)
        End If

        infoSource.Niveau_maximum_complementation = paramVM.MaxSelectionne
        infoSource.Niveau_minimum_complementation = paramVM.MinSelectionne
        infoSource.Pas_progression = paramVM.PasSelectionne

        ChargerParametresCalcul()
    End Sub

    Friend Sub RafraichiPP(productionPermise As Double)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        _productionPermise = productionPermise
        RafraichitListes()
    End Sub

    Private Sub RafraichitListes()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' The min list is built first because it may move _min, and GenererListeMax filters on
        ' _min.
        GenererListeMin()
        GenererListeMax()


    End Sub

#End Region

    Private Sub ChargerParametresCalcul()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Variables valeurs
        _pasProgression = infoSource.Pas_progression
        _min = infoSource.Niveau_minimum_complementation
        _max = infoSource.Niveau_maximum_complementation

        GenererPasProgression()
    End Sub

#Region "FCTs GENERATION DE COMBOS"
    Private Sub GenererPasProgression()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Génération des options de pas de progression
        _listePasProgression = New List(Of Reference)
        Dim mAjouter = New Reference With {.NomTraduction = "2.5 " & Traduire("litres"), .NbDecimales = 1, .Valeur = 2.5, .Code = 1}
        _listePasProgression.Add(mAjouter)
        mAjouter = New Reference With {.NomTraduction = "5 " & Traduire("litres"), .NbDecimales = 1, .Valeur = 5, .Code = 2}
        _listePasProgression.Add(mAjouter)


        ' Définition de la valeur sélectionnée par défaut
        For Each pas In _listePasProgression
            ' Step codes are 1 for 2.5 litres and 2 for 5 litres; a step matching neither leaves
            ' _CodePasProgression unchanged.
            If pas.ValeurArrondi = _pasProgression Then
                _CodePasProgression = pas.Code
            End If
        Next
    End Sub

    Private Sub GenererListeMin()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Génération de la liste des min
        _listeMin = New List(Of Reference)
        Dim mAjouter As Reference

        ' Levels run from 0 to _max in the current step, and only those above the permitted
        ' production are kept. The code is value / 2.5 whatever the step, so a level keeps its
        ' code when the step changes: with _max 60, step 5 and production 20, the list is 25 to 60
        ' with codes 10, 12 and so on up to 24.
        For valeurMin As Double = 0 To _max Step _pasProgression
            If valeurMin > _productionPermise Then
                mAjouter = New Reference With {.NomTraduction = CStr(valeurMin) & " " & Traduire("litres"), .NbDecimales = 1, .Valeur = valeurMin, .Code = valeurMin / 2.5}
                _listeMin.Add(mAjouter)
            End If
        Next

        ' Sélection pour le premier passage
        If _min <= _productionPermise AndAlso _max > _productionPermise Then
            ' When the saved minimum is at or below the permitted production and the maximum is above
            ' it, the first level above the production is taken.
            _min = _listeMin.FirstOrDefault.Valeur
        End If

        ' Définition de la valeur sélectionnée par défaut
        For Each refMin In _listeMin
            ' If no entry equals _min, for instance after a step change leaves it off the grid,
            ' _CodeMin keeps its previous value.
            If refMin.ValeurArrondi = _min Then
                _CodeMin = refMin.Code
            End If
        Next
    End Sub

    Private Sub GenererListeMax()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        _listeMax = New List(Of Reference)
        Dim mAjouter As Reference

        ' Maximum levels are fixed at 30 to 60 litres in steps of 5 and are kept only when above
        ' both the working minimum and the production, with code value / 5: with minimum 40 and
        ' production 20 the list is 45, 50, 55 and 60, with codes 9 to 12.
        For valeurMax As Double = 30 To 60 Step 5
            If valeurMax > _min AndAlso valeurMax > _productionPermise Then
                mAjouter = New Reference With {.NomTraduction = CStr(valeurMax) & " " & Traduire("litres"), .NbDecimales = 1, .Valeur = valeurMax, .Code = valeurMax / 5}
                _listeMax.Add(mAjouter)
            End If
        Next

        ' Définition de la valeur sélectionnée par défaut
        For Each refMax In _listeMax
            If refMax.ValeurArrondi = _max Then
                _CodeMax = refMax.Code
            End If
        Next
    End Sub
#End Region

#Region "FONCTIONS PROPRIETES VIEWMODEL"
    Friend Sub SetPasProgression(codePasChoisi As Int32)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        _CodePasProgression = codePasChoisi
        ' Single needs exactly one entry with the chosen code and throws otherwise; the lists are
        ' rebuilt because the min grid follows the step.
        _pasProgression = _listePasProgression.Where(Function(source) source.Code = codePasChoisi).Select(Function(source) source.ValeurArrondi).Single
        RafraichitListes()
    End Sub
    Friend Sub SetMin(codeMinChoisi As Int32)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        _CodeMin = codeMinChoisi
        ' Raising the minimum removes, on rebuild, the max levels that are not above it.
        _min = _listeMin.Where(Function(source) source.Code = codeMinChoisi).Select(Function(source) source.ValeurArrondi).Single

        RafraichitListes()
    End Sub

    Friend Sub SetMax(codeMaxChoisi As Int32)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        _CodeMax = codeMaxChoisi
        ' Lowering the maximum cuts the min list at the new value when the lists are rebuilt.
        _max = _listeMax.Where(Function(source) source.Code = codeMaxChoisi).Select(Function(source) source.ValeurArrondi).Single

        RafraichitListes()
    End Sub
#End Region
    Friend Sub ValiderChangements()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Only the in-memory record is updated; nothing is stored until
        ' SauvegarderParametresComplementation.
        infoSource.Pas_progression = _pasProgression
        infoSource.Niveau_maximum_complementation = Max
        infoSource.Niveau_minimum_complementation = Min
    End Sub

    Friend Function SauvegarderParametresComplementation(rationASauvegarder As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Each call inserts a new row. False when the save failed.
        Return ParametresComplementationRepository.AjouterComplementationRation(Me, rationASauvegarder)
    End Function
End Class
End Namespace
