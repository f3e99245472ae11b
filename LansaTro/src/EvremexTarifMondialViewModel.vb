''' <summary>
''' Builds the editable tariff grid for the chosen base and presentation, with one entry per
''' formula, and writes it back. GetListeTarifs keeps the loaded entries in listeTarifsSource and
''' returns a clone, listeTarifsEnCours, for editing. SauvegarderTarifs replaces the stored rows
''' with the edited entries that have a tariff, then copies those edits into the source list. It
''' indexes both lists in parallel, so GetListeTarifs must run first.
''' </summary>
Public Class EvremexTarifMondialViewModel
    Inherits LansaTro.EvremexTarifViewModel

    Public Sub New()

    End Sub

    'Override
    Public Overrides Function GetListeTarifs(Optional codePresentation As Integer = 0)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            ' The formulas are ordered by name, which sets the row order of both lists.
            Dim listeFormules = (From source In db.EvremexFormule Select source Order By source.Formule).ToList
            Dim listeTarifsStock = (From source In db.EvremexTarif Where source.Code_evremex_base = baseChoisi.Code_evremex_base And _
                                                                         source.Code_evremex_presentation = presentationChoisi.Code_evremex_presentation Select source Order By source.Code_evremex_formule).ToList

            listeTarifsSource = New List(Of EvremexTarif)

            For Each Formule In listeFormules
                ' If two stored tariffs share a formula here, SingleOrDefault throws, and the
                ' method returns Nothing.
                Dim T = (From source In listeTarifsStock Where source.Code_evremex_formule = Formule.Code_evremex_formule Select source).SingleOrDefault

                If IsNothing(T) Then
                    ' A formula with no stored tariff gets a blank entry, so every formula shows
                    ' up in the grid.
                    T = New EvremexTarif With {.Code_evremex_base = Me.baseChoisi.Code_evremex_base, _
                                                  .Code_evremex_presentation = Me.presentationChoisi.Code_evremex_presentation, _
                                                  .Code_evremex_formule = Formule.Code_evremex_formule, _
                                                  .Tarif = Nothing}
                    ' The related entities are loaded by hand because GenererNom below reads
                    ' EvremexFormuleX.
                    T.EvremexBaseX = (From source In db.EvremexBase Where source.Code_evremex_base = Me.baseChoisi.Code_evremex_base Select source).SingleOrDefault
                    T.EvremexFormuleX = (From source In db.EvremexFormule Where source.Code_evremex_formule = Formule.Code_evremex_formule Select source).SingleOrDefault
                    T.EvremexPresentationX = (From source In db.EvremexPresentation Where source.Code_evremex_presentation = Me.presentationChoisi.Code_evremex_presentation Select source).SingleOrDefault
                End If

                T.EvremexFormuleX.GenererNom(Me.baseChoisi)
                Me.listeTarifsSource.Add(T)
            Next

            ' The entries are cloned so edits leave listeTarifsSource untouched until a save.
            Me.listeTarifsEnCours = CloneListe(Of EvremexTarif)(Me.listeTarifsSource)

            Return Me.listeTarifsEnCours

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Overrides Sub SauvegarderTarifs()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim listSave As New List(Of EvremexTarif)

        For Each T As EvremexTarif In listeTarifsEnCours
            ' An entry whose tariff was cleared is left out, so its row is removed.
            If Not IsNothing(T.Tarif) Then listSave.Add(T)
        Next

        db.EvremexTarif.DeleteAllOnSubmit(From cp In db.EvremexTarif Where cp.Code_evremex_base = Me.baseChoisi.Code_evremex_base _
                                           And cp.Code_evremex_presentation = Me.presentationChoisi.Code_evremex_presentation)
        ' The delete is submitted before the inserts, so the same keys can be reinserted.
        db.SubmitChanges()

        OpenBaseSandifeed(False)

        For Each CT As EvremexTarif In listSave
            ' A new entity is built because CT may be the very instance just deleted.
            Dim newCT As New EvremexTarif
            newCT.Code_evremex_base = CT.Code_evremex_base
            newCT.Code_evremex_presentation = CT.Code_evremex_presentation
            newCT.Code_evremex_formule = CT.Code_evremex_formule
            newCT.Tarif = CT.Tarif
            newCT.Statut = 1
            db.EvremexTarif.InsertOnSubmit(newCT)
        Next

        db.SubmitChanges()

        ' Index i pairs the two lists, which relies on the equal order set up by GetListeTarifs.
        For i = 0 To listeTarifsEnCours.Count - 1
            listeTarifsSource(i).CopyFrom(listeTarifsEnCours(i))
        Next
    End Sub
End Class
