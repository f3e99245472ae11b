''' <summary>
''' Specializes PreparationMaj for the product update. It returns the same product archive name for
''' both source and destination, reports table code 7, derives the target text file name, and stamps
''' when the update ran.
''' </summary>
Public Class PrepareMAJProduitsMondiaux : Inherits PreparationMaj

    Public Overrides Function GetNomArchive(typeMAJ As ITypeMAJ) As String
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return typeMAJ.RenvoieNomFichierMAJProd
    End Function

    Public Overrides Function RenvoieCodeTable() As Integer
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return 7
    End Function

    Public Overrides Function GetNomArchiveDestination(typeMaj As ITypeMAJ) As String
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return typeMaj.RenvoieNomFichierMAJProd
    End Function

    Public Overrides Sub SauvegarderEtatMaj()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' Persists the current time as the product text update date; a failure is reported
            ' through ErrorMessage rather than thrown.
            PARAM_BASE.Date_maj_prod_txt = Now()
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    Public Overrides Function GetNomFichierMAJ(typeMAJ As ITypeMAJ) As String
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim nomFichier As String = typeMAJ.RenvoieNomFichierDate
        ' The suffix depends on the application flag: "X.TXT" becomes "X_ICOWNIC.TXT" or
        ' "X_SANDIFEED.TXT", and a name without the exact text ".TXT" comes back unchanged.
        If GestionInterfaces.ApplicationJalveLio.Icownic = True Then
            nomFichier = Replace(nomFichier, ".TXT", "_ICOWNIC.TXT")
        Else
            nomFichier = Replace(nomFichier, ".TXT", "_SANDIFEED.TXT")
        End If
        Return nomFichier
    End Function

End Class
