''' <summary>
''' Deletes the Patch row whose Code_patch is 38, if one exists, and submits the deletion through
''' the data context. Returns True when that row is absent or was deleted, and False after logging
''' any exception.
''' </summary>
Public Class Patch43
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer

        Return 43

    End Function

    Public Overrides Function GetNomPatch() As String

        Return "Récupération des produits archivés au 01/06/2017"

    End Function


    Public Overrides Function AppliquerPatch() As Boolean

        Try
            Dim Patch As Patch = (From pt In db.Patch Where pt.Code_patch = 38 Select pt).SingleOrDefault
            If Not IsNothing(Patch) Then
                db.Patch.DeleteOnSubmit(Patch)
                db.SubmitChanges()
            End If

            Return True
        Catch ex As Exception
            ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

End Class
