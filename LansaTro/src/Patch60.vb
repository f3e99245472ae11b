' Rebuilds the application's image folder by deleting REP_APPLI/Images and copying
' REP_EXECUTABLE/Images over it, but only when db.Patch holds no row with code 60. The first block
' decides whether a rebuild is needed. It deletes leftover logo files when the resource DLL and
' the executable were written less than an hour apart, and it also checks for folders listed for
' the current variant. Any such finding deletes the code-60 row so the rebuild runs.
' IsPatchApplique reports True unconditionally. In developer mode the logos are copied in from the
' project folder before and after the work.
Imports system.IO
Imports System.Reflection

Public Class Patch60
	Inherits PatchCommun

	Public Overrides Function GetNumeroPatch() As Integer
		Return 60
	End Function

	Public Overrides Function GetNomPatch() As String
		Return "Nettoyage des images"
	End Function

	Public Overrides Function IsPatchApplique() As Boolean
		Return True
	End Function

	Public Overrides Function AppliquerPatch() As Boolean

		' Set when files were deleted or listed folders were found; only then is the code-60 row
		' removed, which enables the rebuild.
		Dim isFichiersASupprimer As Boolean = False
		' Stays False when a code-60 row still exists, because the rebuild is then skipped.
		Dim reussite As Boolean = False
		Try
			' The project folder is the executable path with its bin\Debug\Caltalin or
			' bin\Debug\Icownic part removed; copies overwrite, so the existence checks below find
			' the logos.
			If DEVELOPPEUR Then
				Dim REP_DESTINTATION As String = Replace(Declarations.REP_EXECUTABLE, "bin\Debug\Caltalin", "")
				REP_DESTINTATION = Replace(REP_DESTINTATION, "bin\Debug\Icownic", "")

				File.Copy(REP_DESTINTATION & "/Images/Logos/BandeauBasCynobex.png", REP_EXECUTABLE & "/Images/Logos/BandeauBasCynobex.png", True)
				File.Copy(REP_DESTINTATION & "/Images/Logos/BandeauBasSyvatro.jpg", REP_EXECUTABLE & "/Images/Logos/BandeauBasSyvatro.jpg", True)
				File.Copy(REP_DESTINTATION & "/Images/Logos/Elvevan_bandeau.jpg", REP_EXECUTABLE & "/Images/Logos/Elvevan_bandeau.jpg", True)
				File.Copy(REP_DESTINTATION & "/Images/Logos/pimgpsh_fullsize_distr.jpg", REP_EXECUTABLE & "/Images/Logos/pimgpsh_fullsize_distr.jpg", True)
				File.Copy(REP_DESTINTATION & "/Images/Logos/bandeau bas icownic.jpg", REP_EXECUTABLE & "/Images/Logos/bandeau bas icownic.jpg", True)
			End If

			' The assembly name without .exe gives both the fr-fr resource DLL path and the
			' executable path, whose write times are compared below.
			Dim cultureSource As String = Replace(Assembly.GetExecutingAssembly.GetName.Name, ".exe", "")
			Dim isf1 As String = REP_EXECUTABLE & "/fr-fr/" & cultureSource & ".resources.dll"
			Dim isf2 As String = REP_EXECUTABLE & "/" & cultureSource & ".exe"

			If GestionInterfaces.ApplicationJalveLio.Icownic Then
				If System.IO.File.Exists(REP_EXECUTABLE & "/Images/Logos/BandeauBasCynobex.png") Then
					Dim dateExe1 = System.IO.File.GetLastWriteTime(isf1)
					Dim dateExe2 = System.IO.File.GetLastWriteTime(isf2)

					' DateDiff counts minutes and Math.Abs ignores which file is newer: writes at
					' 10:05 and 10:50 give 45 and the logos are deleted, while 10:05 and 11:30
					' give 85 and they are kept.
					If Math.Abs(DateDiff(DateInterval.Minute, dateExe1, dateExe2)) < 60 Then
						File.Delete(REP_EXECUTABLE & "/Images/Logos/BandeauBasCynobex.png")
						File.Delete(REP_EXECUTABLE & "/Images/Logos/BandeauBasSyvatro.jpg")
						File.Delete(REP_EXECUTABLE & "/Images/Logos/Elvevan_bandeau.jpg")
						File.Delete(REP_EXECUTABLE & "/Images/Logos/pimgpsh_fullsize_distr.jpg")
						isFichiersASupprimer = True

					End If
				End If

				' This file is removed whenever it exists, without the write-time test, and does
				' not set the flag.
				If System.IO.File.Exists(REP_APPLI & "/Images/Logos/Repères chevrettes.JPG") Then
					File.Delete(REP_APPLI & "/Images/Logos/Repères chevrettes.JPG")
				End If
			Else
				If File.Exists(REP_EXECUTABLE & "/Images/Logos/bandeau bas icownic.jpg") Then
					Dim dateExe1 = File.GetLastWriteTime(isf1)
					Dim dateExe2 = File.GetLastWriteTime(isf2)

					If Math.Abs(DateDiff(DateInterval.Minute, dateExe1, dateExe2)) < 60 Then
						File.Delete(REP_EXECUTABLE & "/Images/Logos/bandeau bas icownic.jpg")
						isFichiersASupprimer = True

					End If
				End If
			End If

			' Finding any listed folder marks the images for rebuild even when no logo was deleted
			' above.
			If GestionInterfaces.ApplicationJalveLio.Icownic Then
				If (Directory.Exists(REP_APPLI & "/Images/Evremex") Or
					Directory.Exists(REP_APPLI & "/Images/imagesmamelles") Or
					Directory.Exists(REP_APPLI & "/Images/Picto")) Then
					isFichiersASupprimer = True
				End If
			Else
				If Directory.Exists(REP_APPLI & "/Images/IndicateursIcownic") Or Directory.Exists(REP_APPLI & "/Images/Icownic") Then
					isFichiersASupprimer = True
				End If
			End If


			If isFichiersASupprimer Then
				' SingleOrDefault yields Nothing when no row exists and throws if several match;
				' the Catch below only logs the error.
				Dim patch60 = (From pt In db.Patch
								Where pt.Code_patch = 60
								Select pt).SingleOrDefault()

				If Not IsNothing(patch60) Then
					db.Patch.DeleteOnSubmit(patch60)
				End If

				db.SubmitChanges()
			End If

		Catch ex As Exception
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try

		Dim patch = (From pt In db.Patch
							Where pt.Code_patch = 60
							Select pt).SingleOrDefault()

		If IsNothing(patch) Then
			Try
				If Directory.Exists(REP_APPLI & "/Images") Then
					Directory.Delete(REP_APPLI & "/Images", True)

					If Directory.Exists(REP_EXECUTABLE & "/Images") Then
						My.Computer.FileSystem.CopyDirectory(REP_EXECUTABLE & "/Images", REP_APPLI & "/Images/", True)
					End If
				End If
				' Also set when REP_APPLI/Images did not exist and nothing was rebuilt.
				reussite = True

			Catch ex As Exception
				Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
			End Try
		End If

		Try
			' Repeated after the rebuild so the developer logos are back in the executable folder;
			' errors here are swallowed and do not change the result.
			If DEVELOPPEUR Then
				Dim REP_DESTINTATION As String = Replace(Declarations.REP_EXECUTABLE, "bin\Debug\Caltalin", "")
				REP_DESTINTATION = Replace(REP_DESTINTATION, "bin\Debug\Icownic", "")

				File.Copy(REP_DESTINTATION & "/Images/Logos/BandeauBasCynobex.png", REP_EXECUTABLE & "/Images/Logos/BandeauBasCynobex.png", True)
				File.Copy(REP_DESTINTATION & "/Images/Logos/BandeauBasSyvatro.jpg", REP_EXECUTABLE & "/Images/Logos/BandeauBasSyvatro.jpg", True)
				File.Copy(REP_DESTINTATION & "/Images/Logos/Elvevan_bandeau.jpg", REP_EXECUTABLE & "/Images/Logos/Elvevan_bandeau.jpg", True)
				File.Copy(REP_DESTINTATION & "/Images/Logos/pimgpsh_fullsize_distr.jpg", REP_EXECUTABLE & "/Images/Logos/pimgpsh_fullsize_distr.jpg", True)
				File.Copy(REP_DESTINTATION & "/Images/Logos/bandeau bas icownic.jpg", REP_EXECUTABLE & "/Images/Logos/bandeau bas icownic.jpg", True)
			End If
		Catch ex As Exception
		End Try


		Return reussite
	End Function

End Class
