' Imports a calculation into the ration repository under a given breeder's id. Sauvegarder is the
' entry point: it first saves the RationAlternative and RationFinEngraissement sub-calculations by
' calling itself, so their new ids exist before the parent is built. RenvoieObjetCalcul then gives
' the parent a fresh code and links it to those ids, and the parent row is added. Only after that
' do the MettreAJourCodes overloads stamp every child list with the parent's new id, translating
' product codes where needed, before each list is added. All reads and writes go through the
' single repository field, and the passed Calcul objects are modified in place.
Imports LansaTro.Rations.Database
Imports LansaTro.Rations.Repository

Namespace Rations.Model.ExportXML

    ''' <summary>
    ''' Holds no state besides its repository, so one instance can import several calculations one
    ''' after another.
    ''' </summary>
    Public Class ImportCalcul

        ''' <summary>
        ''' Every ValiderNomCalcul and Ajouter call in this class goes through this one instance.
        ''' </summary>
        Private ReadOnly repository As RationRepository

        ''' <summary>
        ''' Creates its own RationRepository, so the class cannot be given a different repository
        ''' through this constructor.
        ''' </summary>
        Public Sub New()
            repository = New RationRepository()
        End Sub

        ''' <summary>
        ''' Returns the new calculation's id, or Nothing when the main row or one of the first eight
        ''' child lists could not be added. The same product correspondences and model
        ''' correspondence are passed down to each nested sub-calculation. The recursion ends where
        ''' a calculation has neither RationAlternative nor RationFinEngraissement.
        ''' </summary>
        Friend Overridable Function Sauvegarder(ByVal ideleveur As IdUser, ByVal calcul As Calcul, ByVal produitCorrespondanse As List(Of ImportCorrespondence), ByVal importModeleCorrespondence As ImportCorrespondence) As IdUser
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Both ids stay Nothing when a sub-ration is absent or its own save returned Nothing.
            ' In that case RenvoieObjetCalcul leaves Code_calcul_prec or Code_calcul_fin as it
            ' came from the import.
            Dim idRationAlternative As IdUser = Nothing
            Dim idRationFin As IdUser = Nothing
            ' The sub-ration is saved first so that its new id can be written into the parent
            ' before the parent row is added.
            If Not IsNothing(calcul.RationAlternative) Then
                idRationAlternative = Sauvegarder(ideleveur, calcul.RationAlternative, produitCorrespondanse, importModeleCorrespondence)
            End If

            If Not IsNothing(calcul.RationFinEngraissement) Then
                idRationFin = Sauvegarder(ideleveur, calcul.RationFinEngraissement, produitCorrespondanse, importModeleCorrespondence)
            End If

            ' Returns the same calcul object with its identity fields overwritten, so from here on
            ' calcul and monCalcul refer to the same data.
            Dim monCalcul As Calcul = RenvoieObjetCalcul(calcul, ideleveur, idRationAlternative, idRationFin, importModeleCorrespondence)
            Dim retour As IdUser = Nothing
            ' If this add fails, retour stays Nothing and none of the child lists are stamped or
            ' saved.
            If repository.AjouterRation(monCalcul) Then
                ' The id is rebuilt from the fields RenvoieObjetCalcul just wrote, so its codes
                ' match the row that was added.
                retour = New IdUser(monCalcul.Code_calcul, monCalcul.Code_user, monCalcul.Code_region_user)
                ' Children must carry the new calculation's id rather than the source's, or they
                ' would point at the original calculation. The overload is chosen by the type of
                ' each property.
                calcul.Criteres = MettreAJourCodes(calcul.Criteres, retour)
                calcul.CriteresEconomiques = MettreAJourCodes(calcul.CriteresEconomiques, retour)
                calcul.CriteresElevage = MettreAJourCodes(calcul.CriteresElevage, retour)
                ' These three lists also have their Code_produit translated through
                ' produitCorrespondanse, because products are identified by codes that can differ
                ' in the destination.
                calcul.ProduitCalcul = MettreAJourCodes(calcul.ProduitCalcul, retour, produitCorrespondanse)
                calcul.ProduitInfo = MettreAJourCodes(calcul.ProduitInfo, retour, produitCorrespondanse)
                calcul.NutrimentProduitCalcul = MettreAJourCodes(calcul.NutrimentProduitCalcul, retour, produitCorrespondanse)
                calcul.PeriodeEngraissement = MettreAJourCodes(calcul.PeriodeEngraissement, retour)
                calcul.NiveauCI = MettreAJourCodes(calcul.NiveauCI, retour)
                calcul.ActionsCalcul = MettreAJourCodes(calcul.ActionsCalcul, retour)
                calcul.Commentaire = MettreAJourCodes(calcul.Commentaire, retour)
                calcul.EffetEnvironnement = MettreAJourCodes(calcul.EffetEnvironnement, retour)
                calcul.ApportBesoin = MettreAJourCodes(calcul.ApportBesoin, retour)

                ' These four lists are stamped like the others, but their add calls below ignore
                ' the result.
                calcul.NutrimentCalcul = MettreAJourCodes(calcul.NutrimentCalcul, retour)
                calcul.Indicateur = MettreAJourCodes(calcul.Indicateur, retour)
                calcul.IndicateurEconomique = MettreAJourCodes(calcul.IndicateurEconomique, retour)
                calcul.QuantiteCalcul = MettreAJourCodes(calcul.QuantiteCalcul, retour)

                ' The first eight additions are checked in order, and the first failure returns
                ' Nothing at once. The calculation row and any lists already added stay as they
                ' are, because nothing here removes them.
                If Not repository.AjouterCriteres(calcul.Criteres) Then
                    Return Nothing
                End If
                If Not repository.AjouterCriteresEconomiques(calcul.CriteresEconomiques) Then
                    Return Nothing
                End If
                If Not repository.AjouterCriteresElevage(calcul.CriteresElevage) Then
                    Return Nothing
                End If
                If Not repository.AjouterProduit(calcul.ProduitCalcul) Then
                    Return Nothing
                End If
                If Not repository.AjouterProduitInfo(calcul.ProduitInfo) Then
                    Return Nothing
                End If
                If Not repository.AjouterNutrimentProduit(calcul.NutrimentProduitCalcul) Then
                    Return Nothing
                End If
                If Not repository.AjouterPeriodeEngraissement(calcul.PeriodeEngraissement) Then
                    Return Nothing
                End If
                If Not repository.AjouterNiveauCI(calcul.NiveauCI) Then
                    Return Nothing
                End If
                ' From here on the Boolean results are not checked, so a failed add still leaves
                ' retour as the returned id.
                repository.AjouterActionsCalcul(calcul.ActionsCalcul)
                repository.AjouterCommentaire(calcul.Commentaire)
                repository.AjouterEffetEnvironnement(calcul.EffetEnvironnement)
                repository.AjouterApportBesoin(calcul.ApportBesoin)

                repository.AjouterNutrimentCalcul(calcul.NutrimentCalcul)
                repository.AjouterIndicateur(calcul.Indicateur)
                repository.AjouterIndicateurEconomique(calcul.IndicateurEconomique)
                repository.AjouterQuantiteCalcul(calcul.QuantiteCalcul)
            End If

            ' Nothing when AjouterRation failed, otherwise the id built from the newly added
            ' calculation.
            Return retour
        End Function


        ''' <summary>
        ''' Assigns a new code and the breeder's identity to the given calcul, remaps its model, and
        ''' links its sub-rations. It then returns the same object. If any step throws, the error is
        ''' logged and Nothing is returned, and the fields set before the failure remain changed on
        ''' the object.
        ''' </summary>
        Friend Overridable Function RenvoieObjetCalcul(ByVal calcul As Calcul, ByVal idEleveur As IdUser, ByVal idRationAlternative As IdUser, ByVal idRationFinEngraissement As IdUser, ByVal importModeleCorrespondence As ImportCorrespondence) As Calcul
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                ' A new code is requested for every imported calculation, including each nested
                ' sub-ration, so a parent and its two sub-rations use three separate NewCode
                ' calls.
                Dim codeR As Integer = GestionDonnees.NewCode("CALCUL")
                ' The new id combines the fresh code with the breeder's user and region. For
                ' example, code 42 with breeder user 7 and region 3 gives an id built from 42, 7
                ' and 3.
                Dim idCalcul As IdUser = New IdUser(codeR, idEleveur.CodeUser, idEleveur.CodeRegion)
                calcul.Code_calcul = idCalcul.CodeElement
                calcul.Code_eleveur = idEleveur.CodeElement
                calcul.Code_user = idEleveur.CodeUser
                calcul.Code_region_user = idEleveur.CodeRegion
                ' The model code is replaced only when the calcul already has one and a
                ' correspondence was given. CodeSource is not compared here. For example,
                ' Code_modele 4 with CodeDestination 11 becomes 11, while a Code_modele of Nothing
                ' stays Nothing.
                If (Not IsNothing(calcul.Code_modele)) AndAlso Not IsNothing(importModeleCorrespondence) Then
                    calcul.Code_modele = importModeleCorrespondence.CodeDestination
                End If
                ' Statut is set to 1 here, and every MettreAJourCodes overload sets it to 1 on the
                ' child rows too.
                calcul.Statut = 1
                ' Code_calcul_prec takes the saved RationAlternative's new code, and
                ' Code_calcul_fin below takes the saved RationFinEngraissement's. Both ids were
                ' produced by the recursive Sauvegarder calls made before this method.
                If Not IsNothing(idRationAlternative) Then
                    calcul.Code_calcul_prec = idRationAlternative.CodeElement
                End If
                If Not IsNothing(idRationFinEngraissement) Then
                    calcul.Code_calcul_fin = idRationFinEngraissement.CodeElement
                End If

                ' The stored name is whatever ValiderNomCalcul returns for this name and the new
                ' id, not necessarily the imported name.
                Dim nomValide As String = repository.ValiderNomCalcul(calcul.Nom, idCalcul)
                calcul.Nom = nomValide
                Return calcul
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            ' Reached only after an exception, because the Try block returns on success.
            Return Nothing
        End Function


#Region "Mettre à jour les codes"


        ''' <summary>
        ''' Each list overload follows the same pattern: it overwrites Code_calcul, Code_user and
        ''' Code_region_user from the given id, sets Statut to 1, and returns the same list. An
        ''' exception, including one from a list of Nothing, is logged and the result is Nothing,
        ''' which then replaces the property in Sauvegarder.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of Database.CalculCritere), ByVal idCalcul As IdUser) As List(Of Database.CalculCritere)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                ' An empty list is returned unchanged, and its add call still runs.
                For Each element As Database.CalculCritere In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Same stamping as for CalculCritere, applied to the economic criteria list.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of Database.CalculCritereEconomique), ByVal idCalcul As IdUser) As List(Of Database.CalculCritereEconomique)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As Database.CalculCritereEconomique In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Same stamping, applied to the CalculCritereElevage rows.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of Database.CalculCritereElevage), ByVal idCalcul As IdUser) As List(Of Database.CalculCritereElevage)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As Database.CalculCritereElevage In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Used for ActionsCalcul, whose add result Sauvegarder does not check.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of CalculActionCalcul), ByVal idCalcul As IdUser) As List(Of CalculActionCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As CalculActionCalcul In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Used for ApportBesoin, which is added without checking the result.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of CalculApportBesoin), ByVal idCalcul As IdUser) As List(Of CalculApportBesoin)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As CalculApportBesoin In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Besides stamping the parent id, this overload translates each product code through the
        ''' correspondence list, one linear search per element.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of ProduitCalcul), ByVal idCalcul As IdUser, ByVal produitCorrespondanse As List(Of ImportCorrespondence)) As List(Of ProduitCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As ProduitCalcul In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                    ' The loop stops at the first match, so a code is translated only once: with
                    ' 5→12 then 12→30, a product coded 5 ends as 12. Codes with no matching entry
                    ' keep their source value.
                    For Each correspondence As ImportCorrespondence In produitCorrespondanse
                        ' Code_produit is compared with CodeSource using the = operator, so only
                        ' an exact match is translated.
                        If correspondence.CodeSource = element.Code_produit Then
                            element.Code_produit = correspondence.CodeDestination
                            Exit For
                        End If
                    Next
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' ProduitInfo gets the same stamping and first-match product translation as ProduitCalcul.
        ''' For example, the list 3→8, 3→9 turns a product coded 3 into 8.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of ProduitCalculInfo), ByVal idCalcul As IdUser, ByVal produitCorrespondanse As List(Of ImportCorrespondence)) As List(Of ProduitCalculInfo)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As ProduitCalculInfo In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                    ' An empty correspondence list leaves every Code_produit as imported.
                    For Each correspondence As ImportCorrespondence In produitCorrespondanse
                        If correspondence.CodeSource = element.Code_produit Then
                            element.Code_produit = correspondence.CodeDestination
                            Exit For
                        End If
                    Next
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Nutrient-per-product rows get their products translated the same way, so they keep
        ''' pointing at the same products as the translated ProduitCalcul rows.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of NutrimentProduitCalcul), ByVal idCalcul As IdUser, ByVal produitCorrespondanse As List(Of ImportCorrespondence)) As List(Of NutrimentProduitCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As NutrimentProduitCalcul In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                    For Each correspondence As ImportCorrespondence In produitCorrespondanse
                        If correspondence.CodeSource = element.Code_produit Then
                            element.Code_produit = correspondence.CodeDestination
                            Exit For
                        End If
                    Next
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Stamps the calculation-level nutrient rows. No product translation is done here.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of NutrimentCalcul), ByVal idCalcul As IdUser) As List(Of NutrimentCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As NutrimentCalcul In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Stamps QuantiteCalcul rows, which are added later without a result check.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of QuantiteCalcul), ByVal idCalcul As IdUser) As List(Of QuantiteCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As QuantiteCalcul In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Used for Commentaire. Each comment row gets the new calculation's id and Statut 1.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of CommentaireCalcul), ByVal idCalcul As IdUser) As List(Of CommentaireCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As CommentaireCalcul In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' The only single-object overload, used for EffetEnvironnement. It sets the same four
        ''' fields on that one object instead of on a list.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal element As EffetEnvironnementCalcul, ByVal idCalcul As IdUser) As EffetEnvironnementCalcul
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                ' A missing environmental effect is passed through as Nothing instead of raising
                ' an error, so an absent EffetEnvironnement is not logged as a failure.
                If IsNothing(element) Then
                    Return Nothing
                End If
                element.Code_calcul = idCalcul.CodeElement
                element.Code_user = idCalcul.CodeUser
                element.Code_region_user = idCalcul.CodeRegion
                element.Statut = 1
                Return element
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Stamps the PeriodeEngraissement rows, whose add result is checked in Sauvegarder.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of CalculPeriodeEngraissement), ByVal idCalcul As IdUser) As List(Of CalculPeriodeEngraissement)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As CalculPeriodeEngraissement In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Stamps the NiveauCI rows, the last list whose failed add makes Sauvegarder return
        ''' Nothing.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of NiveauCIRobotCalcul), ByVal idCalcul As IdUser) As List(Of NiveauCIRobotCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As NiveauCIRobotCalcul In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Used for Indicateur, whose add result is not checked.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of IndicateurCalcul), ByVal idCalcul As IdUser) As List(Of IndicateurCalcul)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As IndicateurCalcul In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Used for IndicateurEconomique, the last list stamped and added in Sauvegarder.
        ''' </summary>
        Private Function MettreAJourCodes(ByVal liste As List(Of CalculLigneIndicateurEconomique), ByVal idCalcul As IdUser) As List(Of CalculLigneIndicateurEconomique)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each element As CalculLigneIndicateurEconomique In liste
                    element.Code_calcul = idCalcul.CodeElement
                    element.Code_user = idCalcul.CodeUser
                    element.Code_region_user = idCalcul.CodeRegion
                    element.Statut = 1
                Next
                Return liste
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return Nothing
        End Function
#End Region

    End Class
End Namespace
