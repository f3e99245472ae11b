''' <summary>
''' For every PRODUIT row with statut 3, sets statut to 3 on the PRODUIT_TYPE_FOURRAGE rows with the
''' same code_produit, code_user and code_region_user, sending one UPDATE per product. It returns
''' True on success, or False after logging any error.
''' </summary>
Public Class Patch61
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer
        Return 61
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Suppression de type_fourrage"
	End Function

	Public Overrides Function AppliquerPatch() As Boolean
		Try
            Dim lstPFType As New List(Of List(Of Object))
			Dim requete As String = ""

			requete = "select code_produit, code_user, code_region_user from PRODUIT where statut = " & CByte(3)
            Dim resultats = myBaseConnector.GetAllLignes(requete)

            For Each ligne In resultats
				' Each entry keeps the three selected values in query order, so indexes 0, 1 and 2
				' supply product, user and region to the update below.
				lstPFType.Add({ligne.Item("code_produit"), ligne.Item("code_user"), ligne.Item("code_region_user")}.ToList())
			Next

			If Not IsNothing(lstPFType) AndAlso lstPFType.Count > 0 Then
                For Each PFligne In lstPFType
                    requete = "update PRODUIT_TYPE_FOURRAGE set statut = " & CByte(3) & " where code_produit = " & PFligne(0) & " and code_user = " & PFligne(1)
                    requete = requete & " and code_region_user = " & PFligne(2)
                    myBaseConnector.LanceRequete(requete)
                Next
            End If

			Return True
		Catch ex As Exception
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

End Class
