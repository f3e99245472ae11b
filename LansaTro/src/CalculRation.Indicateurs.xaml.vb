' Shows the ration calculation page's criteria tooltips and indicator panels, and opens its
' secondary pages. Hovering the three criteria grids builds a tooltip from the criterion's name
' and its Min/Max bounds. Buttons open detail, crystal-system and OptipHibre pages in a modal
' WindowVide owned by the main window, each initialised with this page and RationEnCours. The
' refresh handlers run on the RationChanged and ProduitChanged events of RationEnCours. Indicator
' panels are refreshed only while the current step number is 4, 5 or 6, and the Icownic flag
' chooses between two control sets, each driven by the indicator codes in
' IndicateurViewModel.ListeIndicateur.
Imports LansaTro.TraitementChaines
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Data.Linq.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports LansaTro.Declarations
Imports LansaTro.SerializeManager

Partial Public Class CalculRation
    Inherits System.Windows.Controls.Page

#Region "Déclarations"
#End Region

#Region "Programmes de base"

    ''' <summary>
    ''' Shared MouseMove handler for the breeding, production and economic criteria grids. It resets
    ''' the cursor to an arrow, finds the row under the pointer and, depending on the row's type,
    ''' builds the sender grid's tooltip. Members such as Min, Max and the code fields are read
    ''' late-bound, because the row can be any of three criterion types.
    ''' </summary>
    Private Sub DgCriteresMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles dgCriteresElevage.MouseMove _
        , dgCriteresProduction.MouseMove, dgCriteresEconomiques.MouseMove


        Dim i As Integer
        Dim ligneEnCours

        ' OriginalSource is the innermost element under the pointer, so its DataContext is the
        ' object bound to that cell or row.
        ligneEnCours = e.OriginalSource.DataContext

        'Mets le pointeur de la souris par default 
        Mouse.OverrideCursor = Cursors.Arrow

        ' Nothing or the ration itself means no criterion row is under the pointer, so the tooltip
        ' is cleared and the arrow cursor is kept.
        If IsNothing(ligneEnCours) OrElse ligneEnCours.Equals(RationEnCours) Then
            sender.ToolTip = String.Empty
            Exit Sub
        End If

        Dim nom As String = ""
        If TypeOf ligneEnCours Is CalculCritereElevage Then
            ' Checkbox rows exit without touching the tooltip, so whatever text the grid already
            ' had stays.
            If ligneEnCours.EstCheckBox Then Exit Sub
            i = ligneEnCours.Code_critere_elevage
            ' The Help cursor marks criterion 10 always, and criterion 8 only when the production
            ' code is 10; the tooltip text is built the same way in both cases.
            If (i = 8 AndAlso RationEnCours.Code_production = 10) Or i = 10 Then Mouse.OverrideCursor = Cursors.Help

            nom = RenvoieNom(i, "CRITERE_ELEVAGE", "", "", "", False, True, False, "")
        End If

        If TypeOf ligneEnCours Is CalculCritere Then
            If ligneEnCours.EstTypeRation Then Exit Sub

            i = ligneEnCours.Code_critere
            nom = RenvoieNom(i, "CRITERE", "", "", "", False, True, False, "")

            ' c is true for criterion codes 4 and 5; the Help cursor is then shown only for the
            ' four BL production codes. Code_production is read through .Value, so it must have a
            ' value whenever a production criterion row is hovered.
            Dim c As Boolean = (i = 5 Or i = 4)
            If c _
                And {CodesProductions.BLDL, CodesProductions.BLML, CodesProductions.BL2Mois, CodesProductions.BLFL}.Contains(RationEnCours.Code_production.Value) Then _
                Mouse.OverrideCursor = Cursors.Help
        End If

        If TypeOf ligneEnCours Is CalculCritereEconomique Then
            i = ligneEnCours.Code_critere_economique
            nom = RenvoieNom(i, "CRITERE_ECONOMIQUE", "", "", "", False, True, False, "")
        End If

        ' A row of none of the three types, or an empty name from RenvoieNom, leaves the tooltip
        ' unchanged.
        If nom = "" Then Exit Sub

        ' AndAlso binds tighter than OrElse, so this message is shown when both bounds are
        ' Nothing, or when both equal zero. For example, Min=0 and Max=0 give the "no bounds"
        ' text, while Min=2 and Max=Nothing fall through to the open-ended form below.
        If IsNothing(ligneEnCours.Min) AndAlso IsNothing(ligneEnCours.Max) OrElse (ligneEnCours.Min = 0 And ligneEnCours.Max = 0) Then
            sender.ToolTip = nom & " : " & Traduire("Il n'y a pas de bornes", False, False, "")
            Exit Sub
        End If

        ' Only a missing Max gives the open-ended "(min- ... )" form. Each bound goes through Val,
        ' then CSng, then Arrondi before being appended to the text.
        If IsNothing(ligneEnCours.Max) Then
            sender.ToolTip = nom & " : " & Traduire("Bornes de la valeur", False, False, "") & " (" & Arrondi(CSng(Val(ligneEnCours.Min))) & "- ... )"
        Else
            sender.ToolTip = nom & " : " & Traduire("Bornes de la valeur", False, False, "") & " (" & Arrondi(CSng(Val(ligneEnCours.Min))) & "-" & Arrondi(CSng(Val(ligneEnCours.Max))) & ")"
        End If

    End Sub

    ''' <summary>
    ''' Opens the ration detail in a modal window. With Icownic, the page also learns whether the
    ''' click came from the label (pIcownic True) rather than from a button. Otherwise, the
    ''' PUBLICATION_CDC_OPTIPHIBRE flag picks between the two non-Icownic detail pages.
    ''' </summary>
    Private Sub BtnDetailRationClick(ByVal sender As System.Object, ByVal e As System.Object) Handles btnDetailRation.Click, btnDetailRationIcownic.Click, lblDetailRation.MouseLeftButtonDown

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim MyElt As Page
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            MyElt = New DetailRationIcownic

            Dim pIcownic As Boolean = False
            If sender Is lblDetailRation Then pIcownic = True

            'info : Détail Ration Icownic
            DirectCast(MyElt, DetailRationIcownic).Init(Me, RationEnCours, pIcownic)
        Else
            If PUBLICATION_CDC_OPTIPHIBRE Then
                MyElt = New DetailRation2019
                DirectCast(MyElt, DetailRation2019).Init(Me, RationEnCours)
            Else
                MyElt = New DetailRation
                DirectCast(MyElt, DetailRation).Init(Me, RationEnCours)
            End If
        End If

        ' ShowDialog blocks this handler until the window closes. Setting Owner keeps the dialog
        ' above the main window.
        Dim MyWin As New WindowVide With {.Owner = Declarations.MyMainWindow, .Content = MyElt}
        MyWin.ShowDialog()

    End Sub

    ''' <summary>
    ''' Page is declared As Object, so Init is resolved late-bound at run time; both page types must
    ''' expose an Init taking this page and the ration.
    ''' </summary>
    Private Sub BtnCristalSystemClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCristalSystem.Click, btnCristalSystemIcownic.Click

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim Page As Object

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Page = New CrystalSystemIcownic
        Else
            Page = New RationCrystalSystem
        End If

        'info : Initialisation du Rationnement
        Page.Init(Me, RationEnCours)

        Dim MyWin As New WindowVide With {.Owner = Declarations.MyMainWindow, .Content = Page}
        MyWin.ShowDialog()

    End Sub

    ''' <summary>
    ''' Follows the same modal pattern as the other buttons, with a single page type and no Icownic
    ''' branch.
    ''' </summary>
    Private Sub BtnOptipHibreClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOptipHibre.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim MyElt As OptipHibre
        MyElt = New OptipHibre

        MyElt.Init(Me, RationEnCours)

        Dim MyWin As New WindowVide With {.Owner = Declarations.MyMainWindow, .Content = MyElt}
        MyWin.ShowDialog()

    End Sub

    ''' <summary>
    ''' Runs on ProduitChanged and always refreshes step 4 with step 4's cumulated product list,
    ''' whatever step is current.
    ''' </summary>
    Public Sub RafrachitDataGrid() Handles RationEnCours.ProduitChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        RafraichitEtape4(RationEnCours.GetEtapeByNumero(4).Donnees.ListeProduitCumulee)

    End Sub

    ''' <summary>
    ''' Runs on RationChanged. Only steps 4, 5 and 6 refresh the indicators; for example, step 3 or
    ''' step 7 does nothing here.
    ''' </summary>
    Public Sub RafrachitIndicateurs(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RationEnCours.RationChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If RationEnCours.EtapeEnCours.Numero > 3 And RationEnCours.EtapeEnCours.Numero < 7 Then

            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                RafraichitIndicateursIcownic()
            Else
                RafraichitIndicateursCaltalin()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Refreshes the non-Icownic panel in order: the balance grid, the contributions/needs control,
    ''' the economic indicator, and then one control per indicator in the ration's list.
    ''' </summary>
    Private Sub RafraichitIndicateursCaltalin()
        'intérêt de la manip = mettre à jour le nom si mis à jour dans notes
        ucProduitRation.dgBilanRation.ItemsSource = Nothing

        ucProduitRation.dgBilanRation.ItemsSource = RationEnCours.BilanRation

        ucApportsBesoins.Rafraichit(RationEnCours.EtapeEnCours.Donnees, RationEnCours.CorrectionViewModel.CorrectionsCalcul, RationEnCours.Code_production.Value, RationEnCours)
        ''info : Affichage des indicateurs
        indiBilletBanque.Rafraichit(RationEnCours.EtapeEnCours.Donnees, RationEnCours.CriteresViewModel.ListeCalculCritereEconomique, RationEnCours.Code_production.Value, RationEnCours, RationEnCours.EcranRationAlternative Or RationEnCours.EcranPlanRationnement)

        ' Codes with an empty Case (4, 5, 10, 17 and 23 to 34) are matched but refresh nothing,
        ' and unlisted codes are ignored. Codes 20 and 21 share the MGR control, and code 13
        ' refreshes two controls.
        For Each indicateur In RationEnCours.IndicateurViewModel.ListeIndicateur

            Select Case indicateur.Code_indicateur
                Case 1 ' GL
                    indiGLUF4.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 2 'MA
                    indiMAF4.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 3 'GR
                    indiGR.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 20, 21 'MGR
                    indiMGR.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 22  'MGP
                    indiMGP.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 6  'MPR
                    indiMPR.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 7  'MPI
                    indiMPI.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 8  'Production permise
                    ' Some indicator controls take only the ration and read everything else from
                    ' it, instead of receiving the step data and the code.
                    indiProductionPermise.Rafraichit(RationEnCours, False)
                Case 9  'GpH
                    indiGpH.Rafraichit(RationEnCours)
                Case 10  'TFV
                Case 11  'Toni
                    indiToni.Rafraichit(RationEnCours)
                Case 12  'Ideal Pro
                    indiIdealPro.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 13  'Tenor
                    indiTenor.Rafraichit(RationEnCours)
                    indiGMQvache.Rafraichit(RationEnCours)
                Case 14  'Effi Chimique
                    indiEFFI4.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 51  'Baca
                    indiBaca.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 15  'Verilait
                    ''MODIF -Verilait
                    indiVerilait.Rafraichit(RationEnCours, RationEnCours.EtapeEnCours.Donnees)
                Case 16  'ECMMSI
                    indiECMMSI.Rafraichit(RationEnCours)
                Case 17  'Dorgeville
                Case 18  'Colostrale
                    indiPotentielColostral.Rafraichit(RationEnCours)
                Case 19  'Appétit
                    indiAppetit.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 35  'Efficacité Matérielle
                    indiEffiMat.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 4
                Case 5  'Déficit Annuel
                Case 23
                Case 24
                Case 25
                Case 26
                Case 27
                Case 28
                Case 29
                Case 30
                Case 31
                Case 32
                Case 33
                Case 34

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Icownic counterpart. It refreshes the fixed summary controls unconditionally, then
    ''' dispatches on indicator codes; a code without a Case is skipped.
    ''' </summary>
    Private Sub RafraichitIndicateursIcownic()
        'intérêt de la manip = mettre à jour le nom si mis à jour dans notes
        ucProduitRation.dgBilanRation.ItemsSource = Nothing
        ucProduitRation.dgBilanRation.ItemsSource = RationEnCours.BilanRation

        ucApportsBesoinsIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, RationEnCours.CorrectionViewModel.CorrectionsCalcul, RationEnCours.Code_production.Value, RationEnCours)
        ucRappelObjectifs.Rafraichit(RationEnCours)
        ucNutrimentsIcownic.Rafraichit(RationEnCours)
        ucVerilait.Rafraichit(RationEnCours, RationEnCours.EtapeEnCours.Donnees)
        ucEfficacite.Rafraichit(RationEnCours, False)
        ' The economic summary receives Nothing as its second argument, unlike the non-Icownic
        ' economic indicator, which gets the economic criteria list.
        ucBilanEconomique.Rafraichit(RationEnCours, Nothing)
        ucProductionPermise.Rafraichit(RationEnCours)

        For Each indicateur In RationEnCours.IndicateurViewModel.ListeIndicateur

            ' Codes 1, 3, 6, 7, 20 and 22 map to different controls here than in the Caltalin
            ' panel. Code 21 has no Case here, although it drives the MGR chart there.
            Select Case indicateur.Code_indicateur
                Case 1 ' GL Flash
                    ucGLFlashIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 47 ' GL Rumi
                    ucGLRumIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 3 ' GL Pass
                    ucGLPassIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 49 'Lysine diPRO
                    ucLysDiIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 48 'MA Flash
                    ucMAFlashIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 6 'MA Rumi
                    ucMARumIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 7 'MA Pass
                    ucMAPassIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 50 'Methionine diPRO
                    ucMetDiIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 20 'MG Rumi
                    ucMGRumIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 22  'MG Pass
                    ucMGPassIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 51  'Baca
                    ucBACAIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 52  'Synchro Rum
                    ucSynchroRuminaleIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)
                Case 44  'Risque acido
                    ucRisqueAcidogeneIcownic.Rafraichit(RationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, RationEnCours, False)

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Picks the animal pictogram from the production's workshop code. Codes without a Case, such
    ''' as 8 or 14, leave the previous image in place. ProductionX must not be Nothing when this
    ''' runs.
    ''' </summary>
    Private Sub ChangerImageDeFond()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Select Case RationEnCours.ProductionX.Code_atelier
            Case 1 'vache laitière
                imgAnimal.Source = LoadImageFromFile("/Images/Picto/VacheLaitiere60.jpg")
            Case 2 'génisse laitière
                imgAnimal.Source = LoadImageFromFile("/Images/Picto/GenisseLaitiere60.jpg")
            Case 3 'bovin viande
                imgAnimal.Source = LoadImageFromFile("/Images/Picto/BovinViande60.jpg")
            Case 4 'brebis laitière
                imgAnimal.Source = LoadImageFromFile("/Images/Picto/BrebisLaitiere60.jpg")
            Case 5 'chevre laitière
                imgAnimal.Source = LoadImageFromFile("/Images/Picto/ChevreLaitiere60.jpg")
            Case 6 'vache allaitante
                imgAnimal.Source = LoadImageFromFile("/Images/Picto/VacheAllaitante60.jpg")
            Case 7 'brebis viande
                imgAnimal.Source = LoadImageFromFile("/Images/Picto/BrebisViande60.jpg")
            Case 15 'agneau-engraissement
                imgAnimal.Source = LoadImageFromFile("/Images/Picto/AgneauEngraissement60.jpg")
            Case 13 'chevrette-engraissement
                imgAnimal.Source = LoadImageFromFile("/Images/Picto/Chevrettes60.jpg")
        End Select

    End Sub


#End Region

End Class
