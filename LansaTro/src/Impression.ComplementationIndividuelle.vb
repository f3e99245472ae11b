' Prints the individual supplementation page for multiparous or primiparous animals into the
' shared PDF canvas. The button code picks the calculation step of the current ration, and the
' button's page settings are read from the database to get a meal quantity and a reference stage
' label. The font size is shrunk to fit the longest product name. The robot table is printed
' first, and its height is passed to the main table printer so that table is placed after it. Any
' exception is logged and the page is left as drawn so far.
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Reflection.MethodBase


Partial Module Impression



#Region "Impression complémentation individuelle primipares et multipares"

    ''' <summary>
    ''' The output depends on the shared RationEnCours, db, canvas and bf_helv, so those must be
    ''' ready before this is called.
    ''' </summary>
    Private Sub ImprimerComplementationIndividuelle(myBouton As ModeleBouton, noPage As Integer)
        Logger.EcritFunctionName(GetCurrentMethod())

        Try

            Dim etapeMultiCalcul As EtapeCalcul
            ' Button code 6 reads calculation step 7. Every other code reads step 8.
            If myBouton.Code_bouton = 6 Then ' COMPLEMENTATION MULTIPARES
                etapeMultiCalcul = RationEnCours.ListeEtapesCalcul.Where(Function(rat) rat.Numero = 7).Select(Function(rat) rat).SingleOrDefault
            Else ' COMPLEMENTATION PRIMIPARES
                etapeMultiCalcul = RationEnCours.ListeEtapesCalcul.Where(Function(rat) rat.Numero = 8).Select(Function(rat) rat).SingleOrDefault
            End If

            Dim nbProduitsMultiCalcul As Integer = 0

            ' Without a matching step nothing is printed, not even the logo.
            If IsNothing(etapeMultiCalcul) Then
                Return
            Else
                If Not IsNothing(etapeMultiCalcul) AndAlso etapeMultiCalcul.ListeNiveauCI.Count > 1 AndAlso Not IsNothing(etapeMultiCalcul.ListeNiveauCI(1)) Then
                    ' The count is capped at three products plus one extra column. For example,
                    ' five CI products give 4, and zero products give 1, which stops the print
                    ' below.
                    nbProduitsMultiCalcul = Math.Min(RationEnCours.CIViewModel.ListeProduitsCI.Count, 3) + 1
                End If
                If nbProduitsMultiCalcul = 1 Then
                    Return
                End If
            End If

            Dim codeMultiVariable As String = db.CaracteristiqueModeleBouton.Where(Function(car) car.Code_bouton = myBouton.Code_bouton And _
            car.Code_modele = myBouton.Code_modele And _
            car.Code_user = CODE_TECHNICIEN_BASE And car.Code_region_user = CODE_REGION_BASE And car.Code_caracteristique = 8 And _
            car.No_page = noPage).Select(Function(car) car.Valeur).SingleOrDefault()

            Dim multiStade As String = db.CaracteristiqueListe.Where(Function(car) car.Code_caracteristique = 8 And car.No_element = codeMultiVariable).Select(Function(car) car.Libelle_element).SingleOrDefault
            Dim QuantiteRepasMultiComp As Single = 0
            If Not IsNothing(multiStade) Then
                ' The label is parsed by cutting off as many trailing characters as "litres" has
                ' and reading the leading number with Val. For example, "3 litres" keeps "3 " and
                ' gives 3.
                QuantiteRepasMultiComp = Val(Left$(multiStade, multiStade.Length - "litres".Length))
            End If
            ' A label that is missing or unreadable falls back to 2.5.
            If QuantiteRepasMultiComp = 0 Then QuantiteRepasMultiComp = 2.5

            Dim codeMultiVariableReference As String = db.CaracteristiqueModeleBouton.Where(Function(car) car.Code_bouton = myBouton.Code_bouton And _
            car.Code_modele = myBouton.Code_modele And _
            car.Code_user = CODE_TECHNICIEN_BASE And car.Code_region_user = CODE_REGION_BASE And car.Code_caracteristique = 19 And _
            car.No_page = noPage).Select(Function(car) car.Valeur).SingleOrDefault()

            ' Characteristic 19 gives the reference stage label that ImprimerTableCI receives.
            Dim multiStadeReference As String = db.CaracteristiqueListe.Where(Function(car) car.Code_caracteristique = 19 And car.No_element = codeMultiVariableReference).Select(Function(car) car.Libelle_element).SingleOrDefault

            Dim codeMultiReproVariableReference As String = db.CaracteristiqueModeleBouton.Where(Function(car) car.Code_bouton = myBouton.Code_bouton And _
            car.Code_modele = myBouton.Code_modele And _
            car.Code_user = CODE_TECHNICIEN_BASE And car.Code_region_user = CODE_REGION_BASE And car.Code_caracteristique = 19 And _
            car.No_page = noPage).Select(Function(car) car.Valeur).SingleOrDefault()

            Dim multiReproStadeReference As String = db.CaracteristiqueListe.Where(Function(car) car.Code_caracteristique = 19 And car.No_element = codeMultiReproVariableReference).Select(Function(car) car.Libelle_element).SingleOrDefault

            If myBouton.Code_bouton = 6 Then
                ImprimerLogo(myBouton, Traduire("COMPLEMENTATION INDIVIDUELLE MULTIPARES", False, False, ""), 0, True)

            Else
                ImprimerLogo(myBouton, Traduire("COMPLEMENTATION INDIVIDUELLE PRIMIPARES", False, False, ""), 0, True)

            End If

            Dim stadeGris As String = ""
            Dim nbAlimentsGris As Integer = 0

            ' The starting font size scales with the button scale. With Ech = 1 it starts at 8.
            Dim tailleMaxi As Single = 8 * myBouton.Ech
            If Not IsNothing(etapeMultiCalcul) AndAlso etapeMultiCalcul.ListeNiveauCI.Count > 1 AndAlso Not IsNothing(etapeMultiCalcul.ListeNiveauCI(1)) Then
                For Each produitCalc As ProduitCalcul In etapeMultiCalcul.ListeNiveauCI(1).Donnees.ListeProduitCalcul
                    ' Using >= means that when names tie for length, the later product's name is
                    ' used for sizing.
                    If produitCalc.ProduitX.Nom.Length >= stadeGris.Length Then
                        stadeGris = produitCalc.ProduitX.Nom
                    End If
                Next
                nbAlimentsGris = etapeMultiCalcul.ListeNiveauCI(1).Donnees.ListeProduitCalcul.Count
            End If

            canvas.SetFontAndSize(bf_helv, tailleMaxi)
            ' The usable width spans three columns of 17 × Ech mm minus a 1.5 mm margin. With Ech
            ' = 1 that is 49.5 mm.
            Dim largeurMaxi As Single = 17 * myBouton.Ech * 3 - 1.5
            ' The font shrinks in steps of 0.1 until the longest name, measured in millimetres, is
            ' narrower than the limit. Both tables then use this one size.
            While Utilities.PointsToMillimeters(canvas.GetEffectiveStringWidth(stadeGris, True)) >= largeurMaxi
                tailleMaxi -= 0.1
                canvas.SetFontAndSize(bf_helv, tailleMaxi)

            End While

            If Not IsNothing(etapeMultiCalcul) Then
                ' The returned robot-table height lets ImprimerTableCI place its table below it.
                Dim hauteurRobot As Single = ImprimerTableCIRobot(myBouton, etapeMultiCalcul, nbProduitsMultiCalcul, tailleMaxi)
                ImprimerTableCI(myBouton, etapeMultiCalcul, nbProduitsMultiCalcul, multiStadeReference, QuantiteRepasMultiComp, Traduire("Complémentation / Production", False, False, ""), tailleMaxi, True, hauteurRobot)


            End If


        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller goes on with the rest of the
            ' document.
            Logger.ErrorMessage(ex, GetCurrentMethod())
        End Try

    End Sub

#End Region

End Module
