''' <summary>
''' Returns the nutrient codes of one nutrition block in display order, and falls back to an empty
''' list after logging any query error.
''' </summary>
Public Class PaveNutrimentRepository
    ''' <summary>
    ''' Renvoie la liste des code nutriment triés pour un pavé nutrition
    ''' </summary>
    Public Shared Function GetListeElements(codePave As Integer) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim listeResultats As List(Of Integer)

        Try
            ' Rows are sorted by Ordre_affichage before only the code is kept, so the order
            ' survives the projection; an unknown codePave simply yields an empty list.
            listeResultats = (From nutriment
                               In db.PaveNutriment
                               Where nutriment.Code_pave = codePave
                               Order By nutriment.Ordre_affichage
                               Select nutriment.Code_nutriment).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            listeResultats = New List(Of Integer)
        End Try

        Return listeResultats
    End Function


End Class
