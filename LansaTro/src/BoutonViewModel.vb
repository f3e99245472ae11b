' Reads and saves the links between buttons and productions for the current application. It works
' through the shared data context db and the application, region and presentation codes held in
' GestionInterfaces.ApplicationJalveLio. The read members keep only BoutonApplicationJalvelio rows
' of the current application and of the base region or region 0, and GetListeElementsUnique
' reduces that list to its distinct Bouton entities. The two save methods mirror each other: one
' replaces the button set of a production, the other the production set of a button, each between
' DebuterTransaction and FinirTransaction. Every member logs its entry and, on an exception, logs
' it and either returns Nothing or rolls back.
Imports System.Windows
Imports System.Data.Linq
Imports System.Windows.Controls
Imports INTERFACE_JALVELIO.DataModel

Public Class BoutonViewModel
	''' <summary>
	''' With tiensCompteOptiPhibre True (the default), rows whose button code is TailleParticules,
	''' OPTIpHibre or CommentaireOPTIpHibre are left out and the result is ordered by display order
	''' then button type. With False those codes are kept and the result is sorted by translated
	''' name. In both branches a row passes only if its illustration has no presentation code or has
	''' the current one.
	''' </summary>
	Public Shared ReadOnly Property GetListeElements(Optional ByVal tiensCompteOptiPhibre As Boolean = True) As List(Of BoutonApplicationJalvelio)
		Get
			Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

			Try
				Dim listeElements As List(Of BoutonApplicationJalvelio)

				If Not tiensCompteOptiPhibre Then
					' Only this branch applies Distinct inside the query.
					listeElements = (From source In db.BoutonApplicationJalvelio _
									 Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And _
										(source.Code_region = CODE_REGION_BASE Or source.Code_region = 0) And _
										(source.IllustrationX.Code_presentation.HasValue = False OrElse source.IllustrationX.Code_presentation = GestionInterfaces.ApplicationJalveLio.Code_presentation) _
								   Select source Distinct).ToList
				Else
					' The excluded codes are compared after casting Code_bouton to CodesBoutons,
					' so the filter depends on the enum values matching the stored codes.
					listeElements = (From source In db.BoutonApplicationJalvelio _
									 Where Not {CodesBoutons.TailleParticules, CodesBoutons.OPTIpHibre, CodesBoutons.CommentaireOPTIpHibre}.Contains(CType(source.Code_bouton, CodesBoutons)) And _
										source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And _
										(source.Code_region = CODE_REGION_BASE Or source.Code_region = 0) And _
										(Not source.IllustrationX.Code_presentation.HasValue OrElse source.IllustrationX.Code_presentation = GestionInterfaces.ApplicationJalveLio.Code_presentation) _
								   Select source).ToList
				End If

				' Sorting runs in memory after ToList, on the related BoutonX of each row.
				If tiensCompteOptiPhibre Then
					Return listeElements _
							.OrderBy(Function(x) x.BoutonX.Ordre_affichage) _
							.ThenBy(Function(y) y.BoutonX.Code_type_bouton) _
							.ToList
				Else
					Return listeElements _
							.OrderBy(Function(x) x.BoutonX.NomTraduit) _
							.ToList
				End If
			Catch ex As Exception
				Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

				' Callers get Nothing rather than an empty list on failure and must test for it.
				Return Nothing
			End Try
		End Get
	End Property

	Public Shared ReadOnly Property GetListeElementsUnique(Optional ByVal tiensCompteOptiPhibre As Boolean = True) As List(Of Bouton)
		Get
			Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

			Try
				Dim listeElementsUniques As List(Of Bouton)

				' Uses the same filter and ordering as GetListeElements. If that call returns
				' Nothing, the Select throws, and the Catch turns this result into Nothing too.
				Dim listeCodesElementsUniques = GetListeElements(tiensCompteOptiPhibre)
				' Enumerable.Distinct keeps the first occurrence of each Bouton, so the order from
				' GetListeElements is preserved.
				listeElementsUniques = listeCodesElementsUniques.Select(Function(source) source.BoutonX).Distinct.ToList

				Return listeElementsUniques
			Catch ex As Exception
				Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

				Return Nothing
			End Try
		End Get
	End Property

	Public Shared Function GetElementByCode(ByVal codeElement As Integer) As Bouton
		Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

		Try
			' SingleOrDefault gives Nothing when no button has the code and throws when several
			' do, which the Catch also turns into Nothing.
			Dim element = (From source In db.Bouton Where source.Code_bouton = codeElement Select source).SingleOrDefault

			Return element
		Catch ex As Exception
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

			Return Nothing
		End Try
	End Function

	Public Shared Function GetBoutonApplicationJalvelioByCode(ByVal codeBouton As Integer, Optional ByVal codeIllustration As Integer? = Nothing) As BoutonApplicationJalvelio
		Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

		Try
			Dim element As BoutonApplicationJalvelio
			Dim listeElements = (From source In db.BoutonApplicationJalvelio Where source.Code_bouton = codeBouton And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And _
								 (source.Code_region = CODE_REGION_BASE Or source.Code_region = 0) Select source).ToList

			' With several matching rows, no codeIllustration picks the first whose illustration
			' presentation equals the current one, and a codeIllustration picks the single row of
			' that illustration. For example, rows for button 5 with illustrations 10 and 11 and
			' codeIllustration 11 give the row for 11. With zero or one row, codeIllustration is
			' ignored.
			If listeElements.Count > 1 Then
				If IsNothing(codeIllustration) Then
					element = listeElements.Where(Function(source) source.IllustrationX.Code_presentation = GestionInterfaces.ApplicationJalveLio.Code_presentation).FirstOrDefault
				Else
					element = listeElements.Where(Function(source) source.Code_illustration = codeIllustration).Select(Function(source) source).SingleOrDefault
				End If
			Else
				element = listeElements.FirstOrDefault
			End If

			Return element
		Catch ex As Exception
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

			Return Nothing
		End Try
	End Function

	Public Shared Function GetListeCodesByProduction(ByVal codeProduction As Integer) As List(Of Integer)
		Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

		Try
			' Gives the button codes linked to the production for the current application, or an
			' empty list when there are none.
			Dim listeElements = (From source In db.BoutonProduction Where source.Code_production = codeProduction And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select source.Code_bouton).ToList

			Return listeElements
		Catch ex As Exception
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

			Return Nothing
		End Try
	End Function

	Public Shared Function GetListeCodesByBouton(ByVal codeBouton As Integer) As List(Of Integer)
		Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

		Try
			' Reverse of GetListeCodesByProduction: the production codes linked to one button.
			Dim listeElements = (From source In db.BoutonProduction Where source.Code_bouton = codeBouton And source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select source.Code_production).ToList

			Return listeElements
		Catch ex As Exception
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)

			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Builds the wanted BoutonProduction rows from the selected buttons and deletes this
	''' production's stored rows that are not among them. It then inserts the wanted rows not
	''' already stored, with Statut 1, so unselected buttons end up unlinked.
	''' </summary>
	Public Shared Sub SauvegarderBoutons(ByVal codeProduction As Integer, ByVal listeBoutonsASauvegarder As List(Of Bouton))
		Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

		' Tells FinirTransaction, called in Finally on success and failure alike, whether
		' DebuterTransaction opened the connection.
		Dim connexionOuverteIci As Boolean = False
		Try
			connexionOuverteIci = DebuterTransaction()
			Dim listeBoutons As New List(Of BoutonProduction)

			For Each elementCourant In listeBoutonsASauvegarder
				If elementCourant.Etat.EstSelectionne Then
					Dim nouvelElement As New BoutonProduction
					nouvelElement.Code_production = codeProduction
					nouvelElement.Code_bouton = elementCourant.Code_bouton
					nouvelElement.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application

					listeBoutons.Add((nouvelElement))
				End If
			Next

			Dim listeElementsEnBase = (From indPr In db.BoutonProduction Where indPr.Code_production = codeProduction And indPr.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select indPr)

			For Each element In listeElementsEnBase
				' Contains compares objects built here with entities from the context, so which
				' rows survive depends on how BoutonProduction defines equality.
				If Not listeBoutons.Contains(element) Then
					db.BoutonProduction.DeleteOnSubmit(element)
				End If
			Next

			' Deletions are submitted in the transaction before any insert is queued. listeElementsEnBase is a
			' deferred query, so the Contains check below re-runs against the database and sees
			' the rows left after the deletes.
			db.SubmitChanges()

			For Each element In listeBoutons
				If Not listeElementsEnBase.Contains(element) Then
					element.Statut = 1
					db.BoutonProduction.InsertOnSubmit(element)
				End If
			Next

			db.SubmitChanges()
			' Commit comes after both submits, so the deletions and insertions are kept or dropped
			' together.
			db.Transaction.Commit()
		Catch ex As Exception
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
			' Rollback is skipped when there is no transaction or it has no connection.
			If db.Transaction IsNot Nothing AndAlso db.Transaction.Connection IsNot Nothing Then db.Transaction.Rollback()
			' If the second SubmitChanges fails, the deletions from the first are rolled back;
			' still-pending changes are discarded.
			Call GestionBase.DiscardInsertsAndDeletes()
		Finally
			FinirTransaction(connexionOuverteIci)
		End Try
	End Sub

	''' <summary>
	''' Mirrors SauvegarderBoutons with the roles swapped: the button is fixed and its set of
	''' productions is replaced.
	''' </summary>
	Public Shared Sub SauvegarderProductions(ByVal codeBouton As Integer, ByVal listeProductionsASauvegarder As List(Of Production))
		Call Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

		Dim connexionOuverteIci As Boolean = False
		Try
			connexionOuverteIci = DebuterTransaction()
			Dim listeProductions As New List(Of BoutonProduction)

			For Each elementCourant In listeProductionsASauvegarder
				If elementCourant.Etat.EstSelectionne Then
					Dim nouvelElement As New BoutonProduction
					nouvelElement.Code_bouton = codeBouton
					nouvelElement.Code_production = elementCourant.Code_production
					nouvelElement.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application

					listeProductions.Add((nouvelElement))
				End If
			Next

			Dim listeElementsEnBase = (From indPr In db.BoutonProduction Where indPr.Code_bouton = codeBouton And indPr.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select indPr)

			For Each element In listeElementsEnBase
				' The same equality rule as in SauvegarderBoutons decides which stored links are
				' deleted.
				If Not listeProductions.Contains(element) Then
					db.BoutonProduction.DeleteOnSubmit(element)
				End If
			Next

			' Deletions are submitted in the transaction before any insert is queued, so the deferred query below
			' re-runs against the rows left after the deletes.
			db.SubmitChanges()

			For Each element In listeProductions
				If Not listeElementsEnBase.Contains(element) Then
					' New links get Statut 1, as in SauvegarderBoutons.
					element.Statut = 1
					db.BoutonProduction.InsertOnSubmit(element)
				End If
			Next

			db.SubmitChanges()
			db.Transaction.Commit()
		Catch ex As Exception
			Call Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
			If db.Transaction IsNot Nothing AndAlso db.Transaction.Connection IsNot Nothing Then db.Transaction.Rollback()
			' Discarding pending inserts and deletes keeps the shared context from carrying them
			' into a later SubmitChanges.
			Call GestionBase.DiscardInsertsAndDeletes()
		Finally
			FinirTransaction(connexionOuverteIci)
		End Try
	End Sub
End Class
