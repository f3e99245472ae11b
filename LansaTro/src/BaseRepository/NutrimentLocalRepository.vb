' Reads the nutrients linked to the current application, found by joining Nutriment with
' NutrimentApplicationJALVELIO on the application code. GetListeElements picks between the
' active-only query and the query that also keeps obsolete rows. GetListeElementsOrdreAffichage
' reuses that choice and re-sorts by display order. Each query sorts by NomTraduction; on an
' exception, each method logs the error and returns Nothing instead of throwing.
Namespace BaseRepository

    Public Class NutrimentLocalRepository

        Public Shared Function GetListeElements(Optional obsolete As Boolean = False) As List(Of Nutriment)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' True returns every linked nutrient; the default False drops those marked obsolete.
            If obsolete Then
                Return GetListeElementsAvecObsolete()
            Else
                Return GetListeElementsActives()
            End If
        End Function

        Public Shared Function GetListeElementsActives() As List(Of Nutriment)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                ' The context is disposed when the Using block ends, so ToList runs the query
                ' while it is still open. A row whose Obsolete is null counts as active, the same
                ' as False.
                Using db As New Basesandeasy

                    ' Nutrients are kept only when linked to the current application through
                    ' NutrimentApplicationJALVELIO.
                    Dim List = (From source In db.Nutriment
                                From app In db.NutrimentApplicationJALVELIO
                                Where source.Code_nutriment = app.Code_nutriment _
                                And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                                And (source.Obsolete = False Or Not source.Obsolete.HasValue)
                                Select source).ToList()

                    ' The sort by NomTraduction runs in memory on the loaded list, not in the
                    ' database.
                    Return List.OrderBy(Function(x) x.NomTraduction).ToList()
                End Using

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' Callers get Nothing rather than an empty list when the query fails.
                Return Nothing
            End Try
        End Function

        Public Shared Function GetListeElementsAvecObsolete() As List(Of Nutriment)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using db As New Basesandeasy

                    ' This is the same join as the active query but with no Obsolete filter.
                    Dim List = (From source In db.Nutriment
                                From app In db.NutrimentApplicationJALVELIO
                                Where source.Code_nutriment = app.Code_nutriment _
                                And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                                Select source).ToList()

                    Return List.OrderBy(Function(x) x.NomTraduction).ToList()
                End Using

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        Public Shared Function GetListeElementsOrdreAffichage(Optional obsolete As Boolean = False) As List(Of Nutriment)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim liste = GetListeElements(obsolete)

                ' If GetListeElements returned Nothing, OrderBy throws, and the Catch turns that
                ' into Nothing again.
                Return liste.OrderBy(Function(x) x.Ordre_affichage).ToList()
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function
    End Class

End Namespace
