' Shows, for one chosen data scope, the update dates published for production and for test and the
' date held by the local base, and lets the user force an update of that scope. ChangerLocation
' reads the scope radio buttons and rewrites the header, and MAJDates and BtnValiderClick each map
' its Location to an IVerifierMAJDonnees implementation. The constructor must check a version
' button and a scope button before calling MAJDates, which otherwise returns without filling
' anything. Scope clicks re-run MAJDates, Valider forces the update and Fermer navigates to an
' empty page.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Page permettant de forcer la mise à jour d'un client
''' </summary>
Partial Public Class ForcerMAJ
    Inherits Page

    Public Sub New()
        InitializeComponent()
        TraduireForm(Me)

        ucBandeauButtons.InitValiderFermer()

        ' VERSION_TEST picks the version button checked at start; MAJDates returns early if
        ' neither version button is checked.
        If VERSION_TEST Then
            optVersionTest.IsChecked = True
        Else
            optVersionProd.IsChecked = True
        End If

        ' Checking a scope here lets ChangerLocation return MONDIAL rather than ELEVEUR, so the
        ' first MAJDates call fills the dates.
        optMondial.IsChecked = True

        Me.MAJDates()
    End Sub


#Region "Evènements boutons"
    ''' <summary>
    ''' Change la location sous la dont on veut vérifier la mise à jour
    ''' </summary>
    Private Function ChangerLocation() As Location
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' ELEVEUR is the result when no scope button is checked; MAJDates stops on it, while
        ' BtnValiderClick lets it fall to its Case Else.
        ChangerLocation = Location.ELEVEUR

        txtEntete.Text = "La date de mise à jour des tables "

        ' The tests have no Else, so each checked button overwrites the result and appends its
        ' suffix; with only optNational checked the result is NATIONAL and the header ends in "
        ' nationaux :".
        If optMondial.IsChecked Then
            ChangerLocation = Location.MONDIAL
            txtEntete.Text &= " mondiaux :"
        End If

        If optProduitMondial.IsChecked Then
            ChangerLocation = Location.PRODUITS_MONDIAUX
            txtEntete.Text &= " produits mondiaux :"
        End If

        If optTechniciensRegionaux.IsChecked Then
            ChangerLocation = Location.TECHNICIENS_REGIONAUX
            txtEntete.Text &= " techniciens clients :"
        End If

        If optNational.IsChecked Then
            ChangerLocation = Location.NATIONAL
            txtEntete.Text &= " nationaux :"
        End If

        If optRegional.IsChecked Then
            ChangerLocation = Location.REGIONAL
            txtEntete.Text &= " clients :"
        End If

        If optTechniciens.IsChecked Then
            ChangerLocation = Location.TECHNICIEN
            txtEntete.Text &= " techniciens :"
        End If
    End Function

    ''' <summary>
    ''' Va chercher les dates de mise à jour des fichiers selon si la base se trouve
    ''' dans un environnement de production ou de test
    ''' </summary>
    Private Sub MAJDates()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim versionTest As Boolean

        ' The version choice only acts as a guard here, since the loop below queries both
        ' production and test.
        If optVersionTest.IsChecked Then
            versionTest = True
        ElseIf optVersionProd.IsChecked Then
            versionTest = False
        Else
            Exit Sub
        End If

        Dim locationChoisie As Location = ChangerLocation()
        ' With no scope selected, the date boxes keep their previous text.
        If locationChoisie = Location.ELEVEUR Then Exit Sub

        Dim verifierMAJDonnees As IVerifierMAJDonnees

        ' Same mapping as in BtnValiderClick; the regional and regional-technician checkers
        ' receive CODE_REGION_BASE.
        Select Case locationChoisie
            Case Location.MONDIAL
                verifierMAJDonnees = New VerifierMAJMondiaux
            Case Location.PRODUITS_MONDIAUX
                verifierMAJDonnees = New VerifierMAJProduitsMondiaux
            Case Location.NATIONAL
                verifierMAJDonnees = New VerifierMAJNationaux
            Case Location.REGIONAL
                verifierMAJDonnees = New VerifierMAJRegionaux(CODE_REGION_BASE)
            Case Location.TECHNICIENS_REGIONAUX
                verifierMAJDonnees = New VerifierMAJTechniciensRegionaux(CODE_REGION_BASE)
            Case Location.TECHNICIEN
                verifierMAJDonnees = New VerifierMAJTechnicien
            Case Else
                verifierMAJDonnees = New VerifierMAJMondiaux
        End Select

        ' Both update types are queried on every call, so both date boxes are refreshed whichever
        ' version is selected.
        For Each typeMAJ In New Object() {New TypeMAJProduction, New TypeMAJTest}
            Dim gestionMaj = New GestionMAJDonnees(CType(typeMAJ, ITypeMAJ))

            Dim dateMAJ As Nullable(Of DateTime) = verifierMAJDonnees.RenvoieDateMajInternet(CType(typeMAJ, ITypeMAJ), False, False)
            Dim texteDateMAJ As String = dateMAJ.ToString
            ' MinValue shows "Inconnue"; a Nothing result makes the comparison Nothing, treated as
            ' False, and ToString gives an empty string, so the box is blanked.
            If dateMAJ = DateTime.MinValue Then texteDateMAJ = "Inconnue"

            ' The runtime type of the update type decides which box receives the text.
            If TypeOf typeMAJ Is TypeMAJProduction Then txtDateMajProd.Text = texteDateMAJ
            If TypeOf typeMAJ Is TypeMAJTest Then txtDateMajTest.Text = texteDateMAJ
        Next


        Dim dateMajBase = verifierMAJDonnees.RenvoieDateMajBase()
        ' The base date is written only when a value is returned; otherwise the box keeps its old
        ' text.
        If Not IsNothing(dateMajBase) Then txtDateMajBase.Text = CStr(dateMajBase.Value)

        Select Case locationChoisie
            ' The technician scope offers no test version: the test date and test button are
            ' hidden and production is checked, so BtnValiderClick will use TypeMAJProduction.
            Case Location.TECHNICIEN
                txtDateMajTest.Visibility = Visibility.Collapsed
                txtDateMajTestEntete.Visibility = Visibility.Collapsed
                optVersionTest.Visibility = Visibility.Collapsed

                optVersionProd.IsChecked = True

            Case Else
                txtDateMajTest.Visibility = Visibility.Visible
                txtDateMajTestEntete.Visibility = Visibility.Visible
                optVersionTest.Visibility = Visibility.Visible

                ' Every refresh on another scope resets the version button to the VERSION_TEST
                ' default, overwriting any manual choice.
                If VERSION_TEST Then
                    optVersionTest.IsChecked = True
                Else
                    optVersionProd.IsChecked = True
                End If
        End Select
    End Sub
#End Region

#Region "Evènements radio boutons"
    ''' <summary>
    ''' Change la location sous la dont on veut vérifier la mise à jour
    ''' </summary>
    Private Sub OptLocationClick(sender As Object, e As RoutedEventArgs) Handles optMondial.Click, _
                                                                                optProduitMondial.Click, _
                                                                                optNational.Click, _
                                                                                optRegional.Click, _
                                                                                optTechniciensRegionaux.Click, _
                                                                                optTechniciens.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Re-reads the scope, so the header, the dates and the test controls follow the new
        ' choice.
        MAJDates()
    End Sub

    ''' <summary>
    ''' Bouton pour fermer la page
    ''' </summary>
    Private Sub BtnFermerClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

    ''' <summary>
    ''' Valider une mise à jour forcée d'un fichier
    ''' </summary>
    Private Sub BtnValiderClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim locationChoisie As Location = ChangerLocation()

        Dim gestionMaj As GestionMAJDonnees

        ' Any state other than production checked leads to TypeMAJTest.
        If optVersionProd.IsChecked Then
            gestionMaj = New GestionMAJDonnees(New TypeMAJProduction)
        Else
            gestionMaj = New GestionMAJDonnees(New TypeMAJTest)
        End If
        
        Dim verifierMAJDonnees As IVerifierMAJDonnees

        Select Case locationChoisie
            Case Location.MONDIAL
                verifierMAJDonnees = New VerifierMAJMondiaux
            Case Location.PRODUITS_MONDIAUX
                verifierMAJDonnees = New VerifierMAJProduitsMondiaux
            Case Location.NATIONAL
                verifierMAJDonnees = New VerifierMAJNationaux
            Case Location.REGIONAL
                verifierMAJDonnees = New VerifierMAJRegionaux(CODE_REGION_BASE)
            Case Location.TECHNICIENS_REGIONAUX
                verifierMAJDonnees = New VerifierMAJTechniciensRegionaux(CODE_REGION_BASE)
            Case Location.TECHNICIEN
                verifierMAJDonnees = New VerifierMAJTechnicien
            Case Else
                verifierMAJDonnees = New VerifierMAJMondiaux
        End Select

        ' The scope checker's ForcerMaj runs first, then GestionMAJDonnees runs for the chosen
        ' version: VerifierMAJTechnicien(False) for technicians, VerifierMAJTxt for every other
        ' scope.
        verifierMAJDonnees.ForcerMaj()

        Select Case locationChoisie
            Case Location.TECHNICIEN
                gestionMaj.VerifierMAJTechnicien(False)
            Case Else
                gestionMaj.VerifierMAJTxt()
        End Select

    End Sub
#End Region


End Class
