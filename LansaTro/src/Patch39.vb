' Unarchives every calcul archived on or after 2016/12/01 by clearing its archive flag and date,
' with one UPDATE per row.
Imports System.Data.SqlServerCe
Imports System.Reflection.MethodBase

''' <summary>
''' Permet la récupération des calculs archivé au 01/12/2016
''' </summary>
''' <remarks></remarks>
Public Class Patch39
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 39
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Récupération des calculs archivés au 01/12/2016"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Try

            Dim sql As String = "Select Code_calcul from CALCUL where Archive <> 0 and Date_archivage >= '2016/12/01'"
            If sql <> "" Then
                Dim lignes As IList = myBaseConnector.GetAllLignes(sql)
                For Each l In lignes
                    Try
                        ' l(0) is Code_calcul, the only selected column.
                        sql = "Update CALCUL set Archive = 0, Date_archivage = Null where Code_calcul = " & l(0)
                        myBaseConnector.LanceRequete(sql)
                    Catch
                        ' Rethrowing ends the loop at the first failing update. The outer handler
                        ' logs it and returns False, and nothing here undoes the updates already
                        ' run.
                        Throw
                    End Try
                Next
            End If

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, GetCurrentMethod())
            Return False
        End Try

    End Function

End Class
