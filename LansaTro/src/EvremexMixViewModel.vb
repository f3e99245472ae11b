' Loads one workshop's formulas, each a list of mix codes, and uses them to offer mix choices in
' cascade: first mixes from one-code formulas, second mixes that pair with a chosen first mix, and
' third mixes that complete a chosen pair. Once a base and mixes are picked, the mixes resolve to
' one formula code, which together with the base selects nutrient values and presentations. The
' formula list is filled once in the constructor and only read afterwards, so every lookup
' reflects the workshop given at construction.
Imports System.Data.Linq.SqlClient

Public Class EvremexMixViewModel

    ''' <summary>
    ''' Each inner list is one formula holding one, two or three mix codes; its length is the level
    ''' at which it is offered.
    ''' </summary>
    Private _listeFormules As New List(Of List(Of Integer))

#Region "Fonctions d'initialisation"

    ''' <summary>
    ''' CInt converts the boxed workshop code, so a value that cannot convert to an integer throws
    ''' here, before any formula is loaded.
    ''' </summary>
    Public Sub New(ByVal codeAtelier As Object)
        InitListFormules(CInt(codeAtelier))
    End Sub

#End Region

#Region "Fonctions d'accès aux données"

    Public Function GetListMix1() As List(Of EvremexMix)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim listeMix As New List(Of EvremexMix)

        For Each element As List(Of Integer) In _listeFormules

            ' Only one-code formulas give first-level mixes. A code with no EvremexMix row adds
            ' Nothing to the list, and more than one row makes SingleOrDefault throw.
            If element.Count = 1 Then
                Dim mix As EvremexMix = (From source In db.EvremexMix Where source.Code_evremex_mix = element(0)).SingleOrDefault
                listeMix.Add(mix)
            End If
        Next
        Return listeMix
    End Function

    Public Function GetListMix2(ByVal codeMix1 As Integer) As List(Of EvremexMix)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim listeMix As New List(Of EvremexMix)

        'On récupère la liste des identifiants
        Dim listeCodesMix2 As New List(Of Integer)
        For Each element As List(Of Integer) In _listeFormules
            If element.Count = 2 Then
                ' Scans both entries of a pair, and c points at the other entry: for formula {2,5}
                ' with codeMix1 = 5, i = 1 gives c = 0, so code 2 is kept. For {3,3} with codeMix1
                ' = 3, code 3 is kept once.
                For i As Integer = 0 To element.Count - 1
                    If element(i) = codeMix1 Then
                        Dim c As Integer = 0
                        If i = 0 Then c = 1
                        If Not listeCodesMix2.Contains(element(c)) Then listeCodesMix2.Add(element(c))
                    End If
                Next
            End If
        Next

        'Récupère les éléments
        For Each code As Integer In listeCodesMix2
            ' Results follow the order in which codes first appear in the formula list, not
            ' database order.
            Dim element As EvremexMix = (From source In db.EvremexMix Where source.Code_evremex_mix = code).SingleOrDefault
            listeMix.Add(element)
        Next

        Return listeMix
    End Function

    Public Function GetListMix3(ByVal codeMix1 As Integer, ByVal codeMix2 As Integer) As List(Of EvremexMix)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim listeMix As New List(Of EvremexMix)
        'On récupère la liste des identifiants
        Dim listeCodesMix3 As New List(Of Integer)
        For Each element As List(Of Integer) In _listeFormules
            If element.Count = 3 Then
                For i As Integer = 0 To element.Count - 1
                    ' This test does not depend on i, so a matching formula is visited three
                    ' times. The Contains check below keeps each code once.
                    ' The formula matches only if codeMix1 and codeMix2 fill two separate entries;
                    ' the one code left is the third mix. For {1,4,6} with 1 and 4, that gives 6.
                    Dim reste As New List(Of Integer)(element)
                    If reste.Remove(codeMix1) AndAlso reste.Remove(codeMix2) Then
                        ' Two codes were removed from a three-code formula, so exactly one entry
                        ' is left.
                        Dim last As Integer = reste(0)
                        If Not listeCodesMix3.Contains(last) Then listeCodesMix3.Add(last)
                    End If
                Next
            End If
        Next

        For Each code As Integer In listeCodesMix3
            Dim element As EvremexMix = (From source In db.EvremexMix Where source.Code_evremex_mix = code).SingleOrDefault
            listeMix.Add(element)
        Next

        Return listeMix
    End Function

    Private Sub InitListFormules(ByVal codeAtelier As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Replaces the empty list created with the field, so the GetListMix methods read only this
        ' workshop's formulas.
        _listeFormules = EvremexFormuleViewModel.GetListeElements(codeAtelier)
    End Sub

    Public Function GetListeNutriments(ByVal base As EvremexBase, ByVal mix1 As EvremexMix, ByVal mix2 As EvremexMix, ByVal mix3 As EvremexMix) As List(Of EvremexRecetteNutriment)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Si la base n'est pas sélectionnée, pas de nutriment
        If IsNothing(base) Then Return New List(Of EvremexRecetteNutriment)
        Dim listeElements As New List(Of EvremexRecetteNutriment)
        Dim listeCodes As New List(Of Integer)
        ' Whichever mixes were chosen, they reduce to a single formula code, and that code
        ' together with the base code filters the nutrient rows.
        Dim codeFormule As Integer = EvremexFormuleViewModel.RenvoieCodeFormule(mix1, mix2, mix3)

        Dim listeNutriments As List(Of EvremexFormuleNutriment) = (From source In db.EvremexFormuleNutriment Where source.Code_evremex_base = base.Code_evremex_base And source.Code_evremex_formule = codeFormule Select source).ToList

        For Each element As EvremexFormuleNutriment In listeNutriments
            Dim nut As New EvremexRecetteNutriment
            nut.Code_nutriment = element.Code_nutriment
            nut.Valeur = element.Valeur
            nut.NutrimentX = NutrimentRepository.GetElementByCode(element.Code_nutriment)
            ' Regional module 1 is always used; its row supplies the display order for the sort
            ' below.
            nut.NutrimentModuleRegionalX = (From source In db.NutrimentModuleRegional Where source.Code_nutriment = element.Code_nutriment And source.Code_module_regional = 1 Select source).SingleOrDefault
            listeElements.Add(nut)
            listeCodes.Add(element.Code_nutriment)
        Next

        ' Nutrients are sorted by ascending display order, so values 3, 1, 2 come out as 1, 2, 3
        ' whatever order the query returned.
        listeElements = (From x In listeElements Order By x.NutrimentModuleRegionalX.Ordre_affichage).ToList

        Return listeElements
    End Function

    Public Function GetPresentations(ByVal base As EvremexBase, ByVal mix1 As EvremexMix, ByVal mix2 As EvremexMix, ByVal mix3 As EvremexMix) As List(Of EvremexPresentation)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If IsNothing(base) Then Return New List(Of EvremexPresentation)
        Dim codeFormule As Integer = EvremexFormuleViewModel.RenvoieCodeFormule(mix1, mix2, mix3)

        ' Several tariff rows can share one presentation for the same formula and base; Distinct
        ' keeps each presentation once.
        Return (From source In db.EvremexTarif Where source.Code_evremex_formule = codeFormule And source.Code_evremex_base = base.Code_evremex_base Select source.EvremexPresentationX).Distinct.ToList

    End Function

    Public Shared Function RenvoieNomImage(ByVal mix As EvremexMix) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim strRes As String = ""
        ' Maps mix codes 1 to 6 to image file names; any other code returns an empty string.
        Select Case mix.Code_evremex_mix
            Case 1 : strRes = "Mix perf.jpg"
            Case 2 : strRes = "Mix duo.jpg"
            Case 3 : strRes = "Mix azote.jpg"
            Case 4 : strRes = "Mix flore.jpg"
            Case 5 : strRes = "Mix pH+.jpg"
            Case 6 : strRes = "Mix gen.jpg"
        End Select
        Return strRes
    End Function

#End Region

End Class
