''' <summary>
''' Base for tariff editors: a subclass fills listeTarifsSource with the loaded tariffs and
''' listeTarifsEnCours with an editable copy, and saves them itself. ModificationApportee compares
''' the Tarif of the two lists position by position, so they must hold matching rows in the same
''' order. NettoyerValeurs clears both lists, Init stores the chosen base and presentation, and
''' Valider accepts everything unless a subclass overrides it.
''' </summary>
Public MustInherit Class EvremexTarifViewModel
    Public MustOverride Function GetListeTarifs(Optional codePresentation As Integer = 0) As Object
    Public MustOverride Sub SauvegarderTarifs()

    Public listeTarifsEnCours As System.Collections.IList
    Public listeTarifsSource As System.Collections.IList
    Public baseChoisi As EvremexBase
    Public presentationChoisi As EvremexPresentation

    Public Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim intIndex As Integer
        For intIndex = 0 To listeTarifsSource.Count - 1
            If Not IsEquals(listeTarifsSource(intIndex).Tarif, listeTarifsEnCours(intIndex).Tarif) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub NettoyerValeurs()
        Me.listeTarifsEnCours.Clear()
        Me.listeTarifsSource.Clear()
    End Sub

    Public Sub Init(base As EvremexBase, presentation As EvremexPresentation)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.baseChoisi = base
        Me.presentationChoisi = presentation
    End Sub

    Public Overridable Function Valider() As Boolean
        Return True
    End Function
End Class
