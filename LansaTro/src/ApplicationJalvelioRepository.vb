Public Class ApplicationJalvelioRepository

    ''' <summary>
    ''' Récupération de tous les éléments de la table des éléments de la base JALVELIO
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property GetListeAllElements() As List(Of ApplicationJALVELIO)
        Get
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                Dim listeReturn = (From item In Declarations.db.ApplicationJALVELIO
                                Let presentation_element = item
                                                     Select presentation_element).ToList

                Return listeReturn

            Catch e As Exception
                Logger.ErrorMessage(e, System.Reflection.MethodBase.GetCurrentMethod())
                ' A failure yields Nothing rather than an empty list, so callers must tell a
                ' failed read apart from an empty table.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Récupération de tous les elements liés à une présentation 
    ''' </summary>
    ''' <param name="listePresentations">la liste des codes (JALVELIO) des présentations</param>
    ''' <returns>la liste globale de tous les éléments</returns>
    Public Shared Function GetListeElementsByPresentation(ByVal listePresentations As List(Of Integer)) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim listeElementsNettoyee As New List(Of Integer)

            ' A Nothing list throws here and is caught below, so the method returns Nothing. An
            ' empty list gives an empty result.
            For Each unElementPresentationCode In listePresentations

                Dim unElementPresentation As Presentation = PresentationViewModel.GetElementByCode(unElementPresentationCode)

                'si l'element actuel n'est pas deja dans la liste
                If Not listeElementsNettoyee.Contains(unElementPresentation.Code_application_jalvelio) Then
                    listeElementsNettoyee.Add(unElementPresentation.Code_application_jalvelio)
                End If

            Next

            Return listeElementsNettoyee

        Catch e As Exception
            Logger.ErrorMessage(e, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetElementByCode(ByVal code_application_jalvelio As Integer) As ApplicationJALVELIO
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' SingleOrDefault throws when several rows share the code. The catch turns that into
            ' Nothing, the same result as no match.
            Return (From item In Declarations.db.ApplicationJALVELIO
                    Let element = item
                    Where element.Code_application_jalvelio = code_application_jalvelio
                    Select element).SingleOrDefault()

        Catch e As Exception
            Logger.ErrorMessage(e, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function
End Class
