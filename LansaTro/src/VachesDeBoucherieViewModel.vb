''' <summary>
''' Serves the current ITK's calculations. The two loaders fetch the breeder's calculations for a
''' single production code, differing only in the third flag passed to CalculRepository.
''' AjouterCalculITK then links up to three chosen calculations to ITKEnCours as numbered rations
''' and saves them in one submit. Loaders return Nothing on error, while the save step logs the
''' error and discards pending changes.
''' </summary>
Public Class VachesDeBoucherieViewModel
    Inherits ITKViewModel

#Region "Charge liste rations"

    Public Function ChargeListeRation(ByVal codeProduction As Integer) As List(Of Calcul)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            ' The single production code is wrapped in a one-element list for the repository call.
            ' Both flags are False here, whereas the finishing variant passes True as the third
            ' flag.
            Dim calculs = CalculRepository.GetListeCalculsEleveurProduction(ITKEnCours.Code_eleveur, {codeProduction}.ToList(), False, False)
            Return calculs
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

#End Region

#Region "Charge liste rations finition"
    Public Function ChargeListeRationFinEngraissement(ByVal codeProduction As Integer) As List(Of Calcul)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim calcs = CalculRepository.GetListeCalculsEleveurProduction(ITKEnCours.Code_eleveur, {codeProduction}.ToList(), True, False)
            Return calcs
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Ajoute les calculs a l'ITK
    ''' </summary>
    ''' <param name="listeCalculs"></param>
    ''' <remarks></remarks>
    Public Sub AjouterCalculITK(ByVal listeCalculs As List(Of Calcul), ByVal listePoids As List(Of Single?))

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim calcITK As CalculITK

        Try
            ' Indices 0 to 2 are always read, so both lists need at least three entries. Shorter
            ' lists raise an exception that is caught, and nothing is submitted. A Nothing
            ' calculation skips its slot but keeps the numbering: {A, Nothing, C} yields No_ration
            ' 1 and 3.
            For i As Integer = 0 To 2
                If Not IsNothing(listeCalculs(i)) Then

                    calcITK = New CalculITK With {.Code_ITK = ITKEnCours.Code_itk,
                                                   .Code_user = CODE_TECHNICIEN_BASE,
                                                   .Code_region_user = CODE_REGION_BASE,
                                                   .Code_calcul = listeCalculs(i).Code_calcul,
                                                   .No_ration = i + 1}

                    If Not IsNothing(listePoids(i)) Then
                        calcITK.Poids_reference = listePoids(i)
                    End If

                    calcITK.Statut = 1

                    db.CalculITK.InsertOnSubmit(calcITK)

                End If
            Next

            ' All rows are inserted in a single submit.
            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' The sub returns normally after this, so callers are not told that the save failed.
            GestionBase.DiscardInsertsAndDeletes()
        End Try

    End Sub


End Class
