''' <summary>
''' Returns the categories sorted by translated name, optionally without the row whose code is 0, or
''' Nothing after logging an error.
''' </summary>
Public Class CategorieRepository

    Public Shared ReadOnly Property GetListeElements(ByVal sansInconnu As Boolean) As IList

        Get
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                If sansInconnu Then

                    ' ToList runs before OrderBy, so the sort on NomTraduction happens in memory
                    ' on the loaded objects.
                    Return (From source In db.Categorie Where source.Code_categorie <> 0).ToList.OrderBy(Function(x) x.NomTraduction).ToList

                Else
                    Return (From source In db.Categorie).ToList.OrderBy(Function(x) x.NomTraduction).ToList
                End If

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Get

    End Property

End Class
