Imports System.Data.SqlServerCe
Imports System.Reflection
Imports System.IO

Partial Module GestionBase


#Region "Creation des foreign keys"


	''' <summary>
	''' An empty table means every foreign key in the script; otherwise only the statements naming
	''' that table are run.
	''' </summary>
	Function AjouterForeignKeys(Optional ByVal table As String = "") As Boolean

		Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

		Dim ScriptCreationStr As String
		Dim scriptCreate As String = ""

		If table = "" Then
		Else
			' When one table is given, its existing foreign keys are dropped first so the
			' statements below recreate them rather than adding duplicates.
			SupprimerForeignKeys(table, False)
		End If

		'Si c'est une mise a jour, on supprime et recree les foreign key

		GestionApplication.EcritLog("Start:AjouterForeignKeys " & table)

		Dim enrReq As String
		Dim ReturnValue As Boolean = True


		' scriptCreate is still empty here, so the file name always comes from
		' GetNomScriptCreation.
		If scriptCreate.Length = 0 Then scriptCreate = Declarations.VersionApplication.GetNomScriptCreation
		scriptCreate = REP_EXECUTABLE & "\" & scriptCreate

		If My.Computer.FileSystem.FileExists(scriptCreate) = False Then
			GestionApplication.EcritLog("AjouterForeignKeys: Attention! ScriptCreation.txt n'a pas ete trouvé!")
			FunctionsApplication.MsgBox("AjouterForeignKeys: Attention! ScriptCreation.txt n'a pas ete trouvé!", MsgBoxStyle.OkOnly, Nothing)
			Return False
		End If

		Using fichierSource As StreamReader = New StreamReader(scriptCreate)

			' Reads and discards lines until the marker line; the line right after the marker is
			' also discarded before statements are read.
			Do
				ScriptCreationStr = fichierSource.ReadLine
			Loop Until (ScriptCreationStr.Contains("REFERENCES SUR LES TABLES") And fichierSource.EndOfStream = False)
			ScriptCreationStr = fichierSource.ReadLine

			Do While (fichierSource.EndOfStream = False)
				ScriptCreationStr = Trim(fichierSource.ReadLine)

				If ScriptCreationStr.Contains("/*") Then  'si la ligne commence a parcourir les commentaires
					Do
						If ScriptCreationStr.Contains("*/") = False Then
							ScriptCreationStr = fichierSource.ReadLine
						End If

						' Stops skipping at end of file so an unclosed comment cannot loop
						' forever.
						If (fichierSource.EndOfStream = True And ScriptCreationStr.Contains("*/") = False) Then
							GestionApplication.EcritLog("Error : Passe les ligne de commentaires - EndOfStream sur fichier: " & scriptCreate)
							Exit Do
						End If
					Loop While ScriptCreationStr.Contains("*/") = False


					'quand commentaires termines, ferme la boucle interne

				Else
					' Blank lines between statements are ignored.
					If ScriptCreationStr.Equals("") = False Then
						enrReq = ScriptCreationStr
						' Joins the following lines with spaces until a line equal to GO in any
						' case, e.g. "ALTER TABLE A", "ADD CONSTRAINT FK ...", "GO" give "ALTER
						' TABLE A ADD CONSTRAINT FK ..."; at end of file the last line is
						' appended.
						Do
							ScriptCreationStr = Trim(fichierSource.ReadLine)
							If UCase(ScriptCreationStr).Equals("GO") = False Then
								enrReq = enrReq & " " & ScriptCreationStr
							End If
						Loop Until ((UCase(ScriptCreationStr).Equals("GO")) Or fichierSource.EndOfStream = True)

						Try
							' Rows whose composite or component code has no matching
							' PRODUIT_REGIONAL are deleted first, since those rows would stop the
							' constraint from being added.
							If enrReq.Contains("COMPOSITION_PRODUIT_REGIONAL") Then
								Declarations.myBaseConnector.LanceRequete("DELETE from COMPOSITION_PRODUIT_REGIONAL where CODE_PRODUIT_REGIONAL_COMPOSE not in (select CODE_PRODUIT_REGIONAL from PRODUIT_REGIONAL)")
								Declarations.myBaseConnector.LanceRequete("DELETE from COMPOSITION_PRODUIT_REGIONAL where CODE_PRODUIT_REGIONAL_COMPOSANT not in (select CODE_PRODUIT_REGIONAL from PRODUIT_REGIONAL)")
							End If

							' Contains is case-sensitive, so the statement must hold lowercase
							' "table " or "references " followed by the exact table name.
							If table = "" Or enrReq.Contains("table " & table) Or enrReq.Contains("references " & table) Then
								Try
									Declarations.myBaseConnector.LanceRequete(enrReq)
								Catch
									Dim _ALTERTABLE As String = "ALTER TABLE"
									Dim _ADDCONSTRAINT As String = "ADD CONSTRAINT"
									Dim _FOREIGNKEY As String = "FOREIGN KEY"
									Dim _REFERENCES As String = "REFERENCES"

									Try
										Dim sARRAY As String() = enrReq.ToUpper.Split(CChar(" "))
										If Not IsNothing(sARRAY) AndAlso sARRAY.Count > 10 Then
											If enrReq.ToUpper.Contains(_ALTERTABLE) Then

												'Pointe sur ADD CONSTRAINT
												Dim partD As String = Split(enrReq.ToUpper, _ALTERTABLE)(1)

												If partD.Contains(_ADDCONSTRAINT) Then
													'Pointe sur FOREIGN KEY
													Dim nomDsc As String = Trim(Split(partD, _ADDCONSTRAINT)(0))
													partD = Trim(Split(partD, _ADDCONSTRAINT)(1))

													If (partD.Contains(_FOREIGNKEY)) Then
														partD = Trim(Split(partD, _FOREIGNKEY)(1))

														If partD.Contains(_REFERENCES) Then
															Dim lstFldSrc As New List(Of String)
															Dim fldSrc As String = Trim(Split(partD, _REFERENCES)(0))
															partD = Trim(Split(partD, _REFERENCES)(1))

															'extrait les sources FOREIGN KEY
															fldSrc = Trim(fldSrc).Replace("(", "").Replace(")", "")
															If fldSrc.Contains(",") Then
																For Each val As String In Split(Trim(fldSrc), ",")
																	lstFldSrc.Add(Trim(val))
																Next
															Else
																lstFldSrc.Add(fldSrc)
															End If

															'Prends la table referencee
															Dim tableB As String = Trim(Split(partD, "(")(0))

															'Extrait les destinations REFERENCES
															Dim lstFldDst As New List(Of String)
															Dim fldDst As String = Trim(Split(partD, "(")(1))
															fldDst = Trim(fldDst).Replace(")", "")
															If fldDst.Contains(",") Then
																For Each val As String In Split(fldDst, ",")
																	lstFldDst.Add(Trim(val))
																Next
															Else
																lstFldDst.Add(Trim(fldDst))
															End If

															Dim sqlSelB As String = "Select * from " & tableB
														End If
													End If
												End If
											End If
										End If

										' The same statement is sent a second time, whatever the
										' checks above found.
										Declarations.myBaseConnector.LanceRequete(enrReq)
									Catch ex As Exception
										GestionApplication.EcritLog("Error : AjouterForeignKeys " & table & " - " & enrReq & " : " & ex.Message)
										' Only this second failure marks the run as failed; the
										' loop goes on with the next statement.
										GestionPatches.FOREIGN_KEY_FAILTURE = True
										ReturnValue = False
									End Try
								End Try
							End If

						Catch ex As Exception
							GestionApplication.EcritLog("Error : AjouterForeignKeys " & table & " - " & enrReq & " : " & ex.Message)
							GestionPatches.FOREIGN_KEY_FAILTURE = True
							ReturnValue = False
						End Try

					End If
				End If
			Loop
		End Using

		' True only when the script was found and no statement failed twice.
		Return ReturnValue

	End Function



#End Region


End Module
