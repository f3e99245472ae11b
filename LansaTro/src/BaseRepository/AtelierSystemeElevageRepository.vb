' Turns a list of Code_systeme_elevage values into the distinct Code_atelier values linked to
' them, and returns Nothing after logging any exception.
Namespace BaseRepository
Public Class AtelierSystemeElevageRepository

    Public Shared Function GetListeAteliersBySE(ByVal listeSystemesElevage As List(Of Integer)) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Joining Atelier drops links to ateliers with no Atelier row, and Distinct keeps each
            ' code once: for input {3, 5}, atelier 7 linked to both systems appears once. An empty
            ' input list matches nothing.
            Dim result = From atSys In db.AtelierSystemeElevage Join at In db.Atelier On atSys.Code_atelier Equals at.Code_atelier
                         Where listeSystemesElevage.Contains(atSys.Code_systeme_elevage)
                         Select at.Code_atelier Distinct
            Return result.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function


End Class
End Namespace
