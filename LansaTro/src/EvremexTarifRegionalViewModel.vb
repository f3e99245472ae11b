''' <summary>
''' Edits regional tariffs for the chosen base and presentation under CODE_REGION_BASE.
''' GetListeTarifs builds one row per formula from stored regional tariffs or blank placeholders,
''' adds each formula's worldwide tariff for reference, and keeps the loaded rows in
''' listeTarifsSource and an editable clone in listeTarifsEnCours. Valider checks the edited rows
''' and SauvegarderTarifs replaces the stored rows with the non-blank ones. Init must set baseChoisi
''' and presentationChoisi before the lists are built.
''' </summary>
Public Class EvremexTarifRegionalViewModel
    Inherits EvremexTarifViewModel

    Public Overrides Function GetListeTarifs(Optional codePresentation As Integer = 0) As Object
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' Formulas come from worldwide tariffs filtered by the codePresentation argument, not
            ' by presentationChoisi; their order by Formule fixes the index order that both lists
            ' keep.
            Dim listeFormules = (From source In db.EvremexTarif Where source.Code_evremex_presentation = codePresentation
                                   Select source.EvremexFormuleX).Distinct.ToList.OrderBy(Function(x) x.Formule).ToList
            Dim listeTarifsRegional = (From source In db.EvremexTarifRegional Where
                                      source.Code_evremex_base = Me.baseChoisi.Code_evremex_base And source.Code_evremex_presentation = Me.presentationChoisi.Code_evremex_presentation _
                                                          And source.Code_region = CODE_REGION_BASE
                                   Select source Order By source.Code_evremex_formule).ToList
            Dim listeTarifsMondiaux = (From source In db.EvremexTarif Where
                          source.Code_evremex_base = Me.baseChoisi.Code_evremex_base And source.Code_evremex_presentation = Me.presentationChoisi.Code_evremex_presentation
                                       Select source Order By source.Code_evremex_formule).ToList

            Me.listeTarifsSource = New List(Of EvremexTarifRegional)
            For Each formule In listeFormules
                ' SingleOrDefault throws when two regional rows share a formula, and the Catch
                ' then makes the whole method return Nothing.
                Dim tarifRegional = (From source In listeTarifsRegional Where source.Code_evremex_formule = formule.Code_evremex_formule Select source).
                    SingleOrDefault

                If IsNothing(tarifRegional) Then
                    ' A formula with no stored regional tariff gets an unsaved row whose Tarif is
                    ' Nothing, so the user can fill it in; its related objects are looked up here
                    ' because the row was not read from db.
                    tarifRegional = New EvremexTarifRegional With {.Code_evremex_base = Me.baseChoisi.Code_evremex_base, .Code_evremex_presentation = Me.presentationChoisi.Code_evremex_presentation, .Code_evremex_formule = formule.Code_evremex_formule, .Tarif = Nothing, .Code_region = CODE_REGION_BASE}
                    With tarifRegional
                        .EvremexBaseX = (From source In db.EvremexBase Where source.Code_evremex_base = Me.baseChoisi.Code_evremex_base Select source).SingleOrDefault
                        .EvremexFormuleX = (From source In db.EvremexFormule Where source.Code_evremex_formule = formule.Code_evremex_formule Select source).SingleOrDefault
                        .EvremexPresentationX = (From source In db.EvremexPresentation Where source.Code_evremex_presentation = Me.presentationChoisi.Code_evremex_presentation
                                            Select source).SingleOrDefault
                        .RegionX = RegionRepository.GetElementByCode(CODE_REGION_BASE)
                    End With
                End If

                Dim tarifBase = (From source In listeTarifsMondiaux Where source.Code_evremex_formule = formule.Code_evremex_formule Select source).
                    SingleOrDefault

                ' TarifMondial is left unset when this formula has no worldwide tariff for the
                ' chosen base and presentation.
                If Not IsNothing(tarifBase) Then
                    tarifRegional.TarifMondial = tarifBase.Tarif
                End If
                tarifRegional.EvremexFormuleX.GenererNom(baseChoisi)

                Me.listeTarifsSource.Add(tarifRegional)
            Next

            ' The user edits the clone, while the source list stays as loaded so that
            ' ModificationApportee can compare the two by index.
            Me.listeTarifsEnCours = CloneListe(CType(listeTarifsSource, List(Of EvremexTarifRegional)))
            Return listeTarifsEnCours
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Overrides Sub SauvegarderTarifs()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim listeActuelleTarifs As New List(Of EvremexTarifRegional)
        For Each tarif As EvremexTarifRegional In listeTarifsEnCours
            ' Rows whose Tarif is Nothing are dropped, so clearing a value in the editor removes
            ' that stored tariff.
            If Not IsNothing(tarif.Tarif) Then
                listeActuelleTarifs.Add(tarif)
            End If
        Next

        ' Every stored regional row for this base, presentation and region is deleted and
        ' committed before the new rows are inserted by the second SubmitChanges.
        db.EvremexTarifRegional.DeleteAllOnSubmit(From cp In db.EvremexTarifRegional Where cp.Code_evremex_base = Me.baseChoisi.Code_evremex_base And cp.Code_evremex_presentation = Me.presentationChoisi.Code_evremex_presentation _
        And cp.Code_region = CODE_REGION_BASE)
        db.SubmitChanges()

        'Envoie de la modif aux autres utilisateurs
        OpenBaseSandifeed(False)
        For Each tarif In listeActuelleTarifs
            ' New objects carrying only the keys, Tarif and Statut are inserted instead of the
            ' edited rows, which may be the entities just deleted or placeholders never saved.
            Dim nouveauTarif As New EvremexTarifRegional
            nouveauTarif.Code_evremex_base = tarif.Code_evremex_base
            nouveauTarif.Code_evremex_presentation = tarif.Code_evremex_presentation
            nouveauTarif.Code_evremex_formule = tarif.Code_evremex_formule
            nouveauTarif.Code_region = tarif.Code_region
            nouveauTarif.Tarif = tarif.Tarif
            nouveauTarif.Statut = 1
            db.EvremexTarifRegional.InsertOnSubmit(nouveauTarif)
        Next
        db.SubmitChanges()

        ' Copying the edited values back into the source makes ModificationApportee report no
        ' change after a save; this needs both lists to have the same length and order.
        For intIndex As Integer = 0 To listeTarifsEnCours.Count - 1
            listeTarifsSource(intIndex).CopyFrom(listeTarifsEnCours(intIndex))
        Next
    End Sub

    Public Overrides Function Valider() As Boolean
        Dim tarifs As EvremexTarifRegional
        For Each tarifs In listeTarifsEnCours
            ' A blank Tarif passes and so does zero; the first negative value shows the message
            ' and stops validation.
            If Not IsNothing(tarifs.Tarif) AndAlso tarifs.Tarif < 0 Then
                MsgBox(TraitementChaines.Traduire("La marge doit être supérieure à 0.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        Next
        Return True
    End Function

End Class
