' Lists the mixes that can be chosen together in a formula for one workshop, from that workshop's
' formulas loaded once in the constructor, each formula being a list of mix codes. GetListMix1,
' GetListMix2 and GetListMix3 filter those formulas by size and by the codes already chosen, then
' turn the remaining codes into mix objects through EvremexParametresRepository. With a base and
' mixes chosen, GetPresentations resolves the formula code and fetches its presentations, and
' RenvoieNomImage maps a mix to its picture file.
Imports System.Reflection
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Repository

Namespace Evremex
''' <summary>
''' Class EvremexMixViewModel
''' </summary>

Public Class EvremexMixViewModel

    ''' <summary>
    ''' Replaced in the constructor by the workshop's formulas; each inner list holds the mix codes
    ''' of one formula.
    ''' </summary>
    Dim _listeFormules As List(Of List(Of Integer)) = New List(Of List(Of Integer))

    ''' <summary>
    ''' codeAtelier is converted to Integer when passed to InitListFormules, so a value that cannot
    ''' convert throws there.
    ''' </summary>
    Public Sub New(codeAtelier As Object)
        InitListFormules(codeAtelier)
    End Sub

    Public Function GetListMix1() As List(Of EvremexMix)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim ListeMix = New List(Of EvremexMix)
        ' Single-code formulas give the first choice; the result keeps formula order and is not
        ' deduplicated, so a code found in two such formulas appears twice.
        For Each ListeCodeMix As List(Of Integer) In _listeFormules
            If (ListeCodeMix.Count = 1) Then
                Dim mix = EvremexParametresRepository.GetMix(ListeCodeMix(0))
                ListeMix.Add(mix)
            End If
        Next
        Return ListeMix
    End Function

    Public Function GetListMix2(ByVal codeMix1 As Integer) As List(Of EvremexMix)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim ListeMix = New List(Of EvremexMix)
        Dim listeCodeMix As New List(Of Integer)
        For Each formule As List(Of Integer) In _listeFormules
            ' Only two-code formulas are considered, and for each position holding codeMix1 the
            ' other position is the candidate. Example: with {1,2}, {3,1} and {1,2} and codeMix1 =
            ' 1 the codes are 2 then 3, and {1,1} gives 1.
            If (formule.Count = 2) Then
                For i = 0 To formule.Count - 1
                    If (formule(i) = codeMix1) Then
                        Dim mix As Integer = 0
                        If (i = 0) Then
                            mix = 1
                        End If
                        ' Drops repeats while keeping the order in which codes were first seen.
                        If Not listeCodeMix.Contains(formule(mix)) Then
                            listeCodeMix.Add(formule(mix))
                        End If
                    End If
                Next
            End If
        Next
        For Each codeMix As Integer In listeCodeMix
            Dim mix = EvremexParametresRepository.GetMix(codeMix)
            ListeMix.Add(mix)
        Next
        Return ListeMix
    End Function

    Public Function GetListMix3(ByVal codeMix1 As Integer, ByVal codeMix2 As Integer) As List(Of EvremexMix)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim ListeMix = New List(Of EvremexMix)
        Dim listeCodeMix As New List(Of Integer)
        For Each formule As List(Of Integer) In _listeFormules
            If (formule.Count = 3) Then
                For i = 0 To formule.Count - 1
                    ' The formula matches only if codeMix1 and codeMix2 fill two separate entries;
                    ' the one code left, for {1,1,4} with 1 and 4 it is 1, is the mix.
                    Dim reste As New List(Of Integer)(formule)
                    ' With codeMix1 = codeMix2 = 2, {2,2,5} gives 5, while {2,5,6} is rejected
                    ' because the second Remove finds no 2 left.
                    If (reste.Remove(codeMix1) AndAlso reste.Remove(codeMix2)) Then
                        ' On cherche la valeur qui est ni codeMix1 ni codeMix2
                        Dim mix As Integer = reste(0)
                        ' The same formula passes this test once per position, so this check keeps
                        ' a single copy of its code.
                        If Not listeCodeMix.Contains(mix) Then
                            listeCodeMix.Add(mix)
                        End If
                    End If
                Next
            End If
        Next
        For Each codeMix As Integer In listeCodeMix
            Dim mix = EvremexParametresRepository.GetMix(codeMix)
            ListeMix.Add(mix)
        Next
        Return ListeMix
    End Function

    Private Sub InitListFormules(ByVal codeAtelier As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        _listeFormules = EvremexFormuleViewModel.GetListeElements(codeAtelier)
    End Sub

    Public Function GetPresentations(base As EvremexBase, mix1 As EvremexMix, mix2 As EvremexMix, mix3 As EvremexMix) As List(Of Model.Presentation)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Without a base no lookup is made and an empty list is returned.
        If (IsNothing(base)) Then
            Return New List(Of Model.Presentation)
        End If
        Dim repo As New MondialRepository
        ' The three chosen mixes are turned into a formula code, which together with the base code
        ' selects the presentations.
        Dim codeFormule As Integer = EvremexFormuleViewModel.RenvoieCodeFormule(mix1, mix2, mix3)
        Return repo.PresentationRepository.GetPresentation(codeFormule, base.Code_evremex_base)
    End Function


    Public Shared Function RenvoieNomImage(mix As EvremexMix) As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim nomImage As String = ""
        ' Codes outside 1 to 7 leave the name empty; mix must not be Nothing, since its code is
        ' read directly.
        Select Case mix.Code_evremex_mix
            Case 1
                nomImage = "Mix perf.jpg"
            Case 2
                nomImage = "Mix duo.jpg"
            Case 3
                nomImage = "Mix azote.jpg"
            Case 4
                nomImage = "Mix flore.jpg"
            Case 5
                nomImage = "Mix pH+.jpg"
            Case 6
                nomImage = "Mix gen.jpg"
            Case 7
                nomImage = "Mix Beef.jpg"
        End Select
        Return nomImage
    End Function
End Class
End Namespace
