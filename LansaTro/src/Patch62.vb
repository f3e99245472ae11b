' Deletes orphan rows from calculation and ITK child tables and then rebuilds the foreign keys,
' running through a BackgroundWorker rather than AppliquerPatch. GetWorkerMaximum fills
' ListeTables and returns its count. WorkerDoWork walks that same list, which is Nothing until
' GetWorkerMaximum has run. Both act only while GestionPatches.FOREIGN_KEY_FAILTURE is set, and
' the worker clears that flag once the deletions have run.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Data.SqlServerCe

Public Class Patch62
	Inherits PatchCommun

	Private _listeTables As List(Of String)

	Public Overrides Function GetNumeroPatch() As Integer
		Return 62
	End Function

	Public Overrides Function GetNomPatch() As String
		Return "Nettoyage des donnees orphelins"
	End Function

	Public Overrides Function IsPatchWithWorker() As Boolean
		Return True
	End Function

	Public Property ListeTables() As List(Of String)
		Get
			Return _listeTables
		End Get
		Set(ByVal value As List(Of String))
			_listeTables = value
		End Set
	End Property

	Public Overrides Function AppliquerPatch() As Boolean
		'on ne fait rien
		Return True
	End Function

	Public Overrides Function GetWorkerMaximum() As Integer
		Try
			If GestionPatches.FOREIGN_KEY_FAILTURE Then
                ListeTables = New String() {"CALCUL_ACTION_CALCUL",
                                            "CALCUL_APPORT_BESOIN",
                                            "CALCUL_CRITERE",
                                            "CALCUL_CRITERE_ECONOMIQUE",
                                            "CALCUL_CRITERE_ELEVAGE",
                                            "CALCUL_ITK",
                                            "CALCUL_LIGNE_INDICATEUR_ECONOMIQUE",
                                            "EFFET_ENVIRONNEMENT_CALCUL",
                                            "INDICATEUR_CALCUL",
                                            "NUTRIMENT_CALCUL",
                                            "NUTRIMENT_PRODUIT_CALCUL",
                                            "PRODUIT_CALCUL",
                                            "PRODUIT_CALCUL_INFO",
                                            "QUANTITE_CALCUL"}.ToList
            Else
                ' With the flag clear the list is empty and the returned count is 0.
                ListeTables = New List(Of String)
            End If

			Return ListeTables.Count
		Catch ex As Exception
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
			Return 0
		End Try
	End Function

	Public Overrides Sub WorkerDoWork(ByVal worker As BackgroundWorker)
		Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

		Call GestionApplication.ChangerCultureInfo()

		Try

			If GestionPatches.FOREIGN_KEY_FAILTURE Then
				' Progress counts tables, not percent: after the third table it reports 3, up to
				' 14 for the full list, matching the count from GetWorkerMaximum, with the table
				' name passed as user state.
				Call worker.ReportProgress(0)
				Dim percent = 0
				Dim txtReport As String = ""

				'on nettoie les tables des donnees orphelins
				For Each table In ListeTables
                    Call myBaseConnector.LanceRequete("DELETE from " & table & " where CODE_CALCUL not in (select CODE_CALCUL from CALCUL)")
                    percent = percent + 1
                    Call worker.ReportProgress(percent, table)
                Next

                'on nettoie les tables des donnees orphelins
                For Each table In {"PRODUIT_EOLIA_ITK", "QUANTITE_PRODUIT_ITK"}
                    Call myBaseConnector.LanceRequete("DELETE from " & table & " where CODE_ITK not in (select CODE_ITK from ITK)")
                Next

                ' The flag is cleared before the keys are rebuilt, so a failure in
                ' SupprimerForeignKeys or AjouterForeignKeys is only logged, and a later
                ' GetWorkerMaximum returns 0 instead of repeating the cleanup.
                GestionPatches.FOREIGN_KEY_FAILTURE = False
				Call GestionBase.SupprimerForeignKeys("", False)
				Call GestionBase.AjouterForeignKeys("")
			End If

		Catch ex As Exception
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
		End Try
	End Sub

End Class
