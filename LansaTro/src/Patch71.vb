''' <summary>
''' Patch 71 fills in the modification date of products that are mineral-card and not in the base
''' set. Any such product with no Date_modif takes its Date_creation, and all changes go to the
''' database in one SubmitChanges call. It returns True on success. Any exception is logged and
''' gives False, so nothing is submitted.
''' </summary>
Public Class Patch71

    Inherits PatchCommun
    Public Overrides Function GetNumeroPatch() As Integer
        Return 71
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "MAJ du date de modification"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean

        Try
            Using db As New Basesandeasy

                Dim listProduits = (From source In db.Produit Where source.Mineral_carte = True And source.Base_cdc = False Select source).ToList
                For Each prod In listProduits

                    Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
                    If IsNothing(prod.Date_modif) Then
                        prod.Date_modif = prod.Date_creation

                    End If
                Next
                db.SubmitChanges()
            End Using
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try


    End Function
End Class
