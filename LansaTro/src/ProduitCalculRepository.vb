' Queues calculation products and robot day-count rows in memory and writes them to the database
' in one batch. It also saves product info, nutrient values and last-use dates directly. The two
' Ajouter methods only append new rows stamped with the base technician, region and Statut 1.
' Nothing reaches the database until SubmitChanges inserts both lists through one Basesandeasy
' context and then drops them. The other Sauvegarder methods each open their own context and
' submit at once. IsMineralCalculPresent runs a raw query through myBaseConnector.
Imports System.Linq
Imports System.Data.Linq.SqlClient
Imports System.Data.Linq
Public Class ProduitCalculRepository

	''' <summary>
	''' Pending rows for SubmitChanges; set to Nothing after each submit, on success or failure, and
	''' recreated on the next add.
	''' </summary>
	Private listeElementsASauvegarder As List(Of ProduitCalcul)
    Private listeElementsNbJoursASauvegarder As List(Of NiveauCIRobotCalcul)

	Public Sub New()
		listeElementsASauvegarder = New List(Of ProduitCalcul)
        listeElementsNbJoursASauvegarder = New List(Of NiveauCIRobotCalcul)
	End Sub

	''' <summary>
	''' Copies the needed fields into a new row rather than queueing produit itself; returns False
	''' after logging if anything throws, True once the row is queued.
	''' </summary>
	Public Function AjouterProduitCalculASauvegarder(produit As ProduitCalcul, codeCalcul As Integer, Optional codeNiveauCI As Integer? = Nothing, Optional codeEtape As Integer? = Nothing, Optional robot As Boolean = False, Optional codeGroupeProduit As Integer? = Nothing) As Boolean
		Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
		Try

            ' Omitted step and product-group codes fall back to the source product's values, while
            ' an omitted codeNiveauCI leaves Niveau as Nothing.
            If IsNothing(codeEtape) Then codeEtape = produit.Code_etape_calcul
			If IsNothing(codeGroupeProduit) Then codeGroupeProduit = produit.Code_groupe_produit
            Dim produitDonneeASauvegarder As New ProduitCalcul With {
                 .Code_produit = produit.Code_produit,
                 .Code_calcul = codeCalcul,
                 .Code_etape_calcul = codeEtape,
                 .Code_groupe_produit = codeGroupeProduit,
                 .Code_user = CODE_TECHNICIEN_BASE,
                 .Code_region_user = CODE_REGION_BASE,
                 .Niveau = codeNiveauCI,
                 .Numero_ordre = produit.Numero_ordre,
                 .Quantite_MB = produit.Quantite_MB,
                 .Quantite_MS = produit.Quantite_MS,
                 .Robot = robot,
                 .Quantite_imposee = produit.Quantite_imposee,
                 .Pourcentage = produit.Pourcentage,
                 .Quantite_max = produit.Quantite_max,
                 .Quantite_min = produit.Quantite_min,
                 .Statut = 1
             }
            ' The list is Nothing after any SubmitChanges, so it is rebuilt before adding.
            If IsNothing(Me.listeElementsASauvegarder) Then
                Me.listeElementsASauvegarder = New List(Of ProduitCalcul)
            End If
            Me.listeElementsASauvegarder.Add(produitDonneeASauvegarder)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Queues one day-count value for the given calculation, level and step; valeur may be Nothing
    ''' and is stored as given. Returns False after logging on any exception.
    ''' </summary>
    Public Function AjouterNbJoursASauvegarder(ByVal codeCalcul As Integer, ByVal codeNiveauCI As Integer, ByVal codeEtape As Integer, ByVal valeur As Single?) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            Dim nbJoursCalculASauvegarder As New NiveauCIRobotCalcul With {
             .Code_calcul = codeCalcul,
             .Code_user = CODE_TECHNICIEN_BASE,
             .Code_region_user = CODE_REGION_BASE,
             .Code_etape_calcul = codeEtape,
             .Code_niveau_CI = codeNiveauCI,
             .Valeur = valeur,
             .Statut = 1
            }
            If IsNothing(Me.listeElementsNbJoursASauvegarder) Then
                Me.listeElementsNbJoursASauvegarder = New List(Of NiveauCIRobotCalcul)

            End If
            Me.listeElementsNbJoursASauvegarder.Add(nbJoursCalculASauvegarder)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try
        Return True
    End Function

	''' <summary>
	''' Both lists are inserted through one context and one SubmitChanges, so they are written
	''' together; with both lists empty or Nothing nothing new is submitted.
	''' </summary>
	Public Sub SubmitChanges()
		Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
		Try
			Using maBase As New Basesandeasy
				If Not IsNothing(Me.listeElementsASauvegarder) Then
					For Each produit In Me.listeElementsASauvegarder
						produit.ProduitX = Nothing
                        maBase.ProduitCalcul.InsertOnSubmit(produit)
					Next
				End If
                If Not IsNothing(Me.listeElementsNbJoursASauvegarder) Then
                    For Each nbJours In Me.listeElementsNbJoursASauvegarder
                        nbJours.Donnees = Nothing
                        maBase.NiveauCIRobotCalcul.InsertOnSubmit(nbJours)
                    Next
                End If

				maBase.SubmitChanges()

				' Clearing after the submit keeps a later call from inserting the same rows again.
				Me.listeElementsASauvegarder = Nothing
                Me.listeElementsNbJoursASauvegarder = Nothing
			End Using
		Catch ex As Exception
			Logger.ErrorMessage(ex,System.Reflection.MethodInfo.GetCurrentMethod)

			' On failure the queued rows are dropped as well, so they must be queued again before
			' retrying; the exception is then rethrown.
			Me.listeElementsASauvegarder = Nothing
            Me.listeElementsNbJoursASauvegarder = Nothing
            Throw
        End Try
	End Sub

	''' <summary>
	''' Infos with an empty ListeEtapes are skipped; each other one is saved as a copy stamped with
	''' codeCalcul and the base user and region.
	''' </summary>
	Friend Sub SauvegarderProduitCalculInfo(ListeProduitCalculInfo As List(Of ProduitCalculInfo), codeCalcul As Integer)
		Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
		Try
			Using maBase = New Basesandeasy
				For Each info In ListeProduitCalculInfo
					If info.ListeEtapes.Count > 0 Then
						Dim produitInfoASauvegarder As New ProduitCalculInfo
						' Inserting a fresh copy keeps the caller's object out of this context;
						' only its Code_calcul is changed, and that happens before the submit, so
						' it stays set even if the save fails.
						produitInfoASauvegarder.CopyFrom(info)
						produitInfoASauvegarder.Code_calcul = codeCalcul
						produitInfoASauvegarder.Code_user = CODE_TECHNICIEN_BASE
						produitInfoASauvegarder.Code_region_user = CODE_REGION_BASE
						produitInfoASauvegarder.CalculX = Nothing
						produitInfoASauvegarder.IngestibiliteX = Nothing
						produitInfoASauvegarder.ProduitX = Nothing
                        produitInfoASauvegarder.Statut = 1
                        maBase.ProduitCalculInfo.InsertOnSubmit(produitInfoASauvegarder)

                        info.Code_calcul = codeCalcul
                    End If
                Next
				' A failed save is logged and rethrown to the caller.
				Try
					maBase.SubmitChanges()
				Catch ex As Exception
					Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

					' Pending inserts and deletes are discarded before rethrowing; the outer
					' handler then logs the same exception a second time.
					GestionBase.DiscardInsertsAndDeletes()
					Throw
				End Try
			End Using
		Catch ex As Exception
			Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
			Throw
		End Try
	End Sub

	''' <summary>
	''' Only nutrients whose product code is in listeCodes are saved: with listeCodes {3, 7} and
	''' nutrients for products 3, 5 and 7, rows for 3 and 7 are inserted and the one for 5 is left
	''' out, its Code_calcul unchanged.
	''' </summary>
	Public Sub SauvegarderNutriments(ListeNutrimentsEnCours As List(Of NutrimentsRationEnCours), listeCodes As List(Of Integer), codeCalcul As Integer)
		Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

		Try
			Using maBase = New Basesandeasy
				For Each nutEnCours In ListeNutrimentsEnCours
                    If listeCodes.Contains(nutEnCours.Code_produit) Then
                        Dim nutASauvegarder As New NutrimentProduitCalcul With {
                           .Code_calcul = codeCalcul,
                           .Code_nutriment = nutEnCours.Code_nutriment,
                           .Code_produit = nutEnCours.Code_produit,
                           .Ms = nutEnCours.Ms,
                           .Valeur = nutEnCours.Valeur,
                           .Code_user = CODE_TECHNICIEN_BASE,
                           .Code_region_user = CODE_REGION_BASE,
                           .Statut = 1
                           }
                        maBase.NutrimentProduitCalcul.InsertOnSubmit(nutASauvegarder)

                        nutEnCours.Code_calcul = codeCalcul
                    End If
                Next
				Try
					maBase.SubmitChanges()
				Catch ex As Exception
					Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

					GestionBase.DiscardInsertsAndDeletes()
					Throw
				End Try
			End Using
		Catch ex As Exception
			Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
			Throw
		End Try
	End Sub

	''' <summary>
	''' True when the calculation has at least one product row whose product, for the same user and
	''' region, has mineral_carte = 1 and obsolete = 0.
	''' </summary>
	Friend Shared Function IsMineralCalculPresent(code_calcul As Integer, code_user As Integer, code_region_user As Integer) As Boolean
		Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

		Try
			Dim query = "select * from produit_calcul as pc, produit as p where pc.code_calcul = " & code_calcul & " and pc.code_user = " & code_user & " and pc.code_region_user = " & code_region_user
			query = query & " and p.code_produit = pc.code_produit and pc.code_user = p.code_user and pc.code_region_user = p.code_region_user and p.mineral_carte = 1 and p.obsolete = 0"
			Dim listeLignes = myBaseConnector.GetAllLignes(query)

			Dim isMineralPresent As Boolean = False
			For Each ligne In listeLignes
				isMineralPresent = True
			Next

			Return isMineralPresent

		Catch ex As Exception
            Return False
        End Try
	End Function

    ''' <summary>
    ''' Sets today as the last-use date of the listed products of the current user and region.
    ''' </summary>
    Public Sub SauvegarderDateModifProduit(listeCodes As List(Of Integer))
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Using maBase = New Basesandeasy
                ' ToList loads the matching products before they are changed; codes with no
                ' product for this user and region are ignored.
                For Each produitUtilise As Produit In (From source In maBase.Produit Where listeCodes.Contains(source.Code_produit) And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE).ToList()
                    produitUtilise.Date_derniere_utilisation = DateTime.Now
                Next
                maBase.SubmitChanges()
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

End Class
