''' <summary>
''' Reads Presentation rows from the shared Declarations.db context through LINQ queries. Each
''' member logs its own entry with Logger.EcritFunctionName and routes any exception to
''' Logger.ErrorMessage instead of rethrowing. Most lookups therefore return Nothing on failure,
''' while the per-solution query returns an empty list. No state is kept here beyond that shared
''' context.
''' </summary>
Public Class PresentationRepository

    ''' <summary>
    ''' Récupération de tous les éléments de la table des éléments de la base JALVELIO
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property GetListeElements() As IList
        Get
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                ' The Let clause only renames the row, so ToList materializes the whole table,
                ' exposed to callers as an untyped IList.
                Dim listeReturn = (From item In Declarations.db.Presentation
                                Let presentation_element = item
                                                     Select presentation_element).ToList

                Return listeReturn

            Catch e As Exception
                Logger.ErrorMessage(e, System.Reflection.MethodBase.GetCurrentMethod())
                Return Nothing
            End Try
        End Get
    End Property

    Friend Shared Function GetElementByCode(ByVal code As Integer) As Presentation
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' FirstOrDefault tolerates duplicate codes by returning the first match rather than
            ' throwing; an unknown code gives Nothing.
            Return (From item In Declarations.db.Presentation
                    Let element = item
                    Where element.Code_presentation = code
                    Select element).FirstOrDefault()

        Catch e As Exception
            Logger.ErrorMessage(e, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetListeElementsByCodeSolution(ByVal codeSolution As Integer) As List(Of Presentation)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' codeSolution is compared with Code_application_jalvelio, not with Code_presentation,
            ' so this returns every presentation of one application.
            Return (From item In Declarations.db.Presentation
                    Let element = item
                    Where element.Code_application_jalvelio = codeSolution
                    Select element).ToList()

        Catch e As Exception
            Logger.ErrorMessage(e, System.Reflection.MethodBase.GetCurrentMethod())
            ' Returning an empty list lets callers loop without a null check, unlike the other
            ' members here.
            Return New List(Of Presentation)
        End Try
    End Function

    ''' <summary>
    ''' The presentation whose name is the company's, read like GetElementByCode.
    ''' </summary>
    Friend Shared Function GetElementBySociete(ByVal societe As String) As Presentation
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The match is exact equality on Nom, so a name differing only in spacing or case
            ' gives Nothing.
            Return (From element In Declarations.db.Presentation
                    Where element.Nom = societe
                    Select element).FirstOrDefault()
        Catch e As Exception
            Logger.ErrorMessage(e, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function
End Class
