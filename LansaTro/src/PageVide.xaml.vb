''' <summary>
''' Shows the start page's logo and turns mouse presses on its images into interface events. When
''' the page loads, the logo comes either from the presentation code of ApplicationJalveLio or from
''' an image file in the REP_INI folder. After that, each MouseDown handler on an image raises the
''' matching IPageVide event with no arguments, and the reaction is left to whatever code subscribes
''' through the interface. PageVideLornenia inherits all of this unchanged.
''' </summary>
Public Class PageVide
    Implements IPageVide

#Region "Constructeur"

    ''' <summary>
    ''' InitializeComponent builds the named images from the XAML, so it must run before the Loaded
    ''' handler touches imgLogo, imgCynobex or imgSyvatro.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub

#End Region

#Region "Evènements"

    ''' <summary>
    ''' These events carry no arguments, so a subscriber learns only which image was pressed. The
    ''' handlers below drop the mouse button and position held in MouseButtonEventArgs.
    ''' </summary>
    Public Event BtnEleveurClick() Implements IPageVide.BtnEleveurClick
    Public Event BtnProduitClick() Implements IPageVide.BtnProduitClick
    Public Event BtnRationClick() Implements IPageVide.BtnRationClick
    Public Event BtnRoadBookClick() Implements IPageVide.BtnRoadBookClick
    Public Event BtnEpuisetteClick() Implements IPageVide.BtnEpuisetteClick
    Public Event BtnEvremexClick() Implements IPageVide.BtnEvremexClick
    Public Event BtnExitClick() Implements IPageVide.BtnExitClick
    Public Event BtnGestionRationsClick() Implements IPageVide.BtnGestionRationsClick
    Public Event BtnChargementMelangeuseClick() Implements IPageVide.BtnChargementMelangeuseClick
    Public Event BtnHistoriquesClick() Implements IPageVide.BtnHistoriquesClick
    Public Event BtnRationVideClick() Implements IPageVide.BtnRationVideClick
    Public Event BtnMineralALaCarteClick() Implements IPageVide.BtnMineralALaCarteClick
    Public Event BtnTransfertProduitClick() Implements IPageVide.BtnTransfertProduitClick
    Public Event BtnProduitVideClick() Implements IPageVide.BtnProduitVideClick
    Public Event BtnProduitRegionalClick() Implements IPageVide.BtnProduitRegionalClick
    Public Event BtnProduitNationalClick() Implements IPageVide.BtnProduitNationalClick
    Public Event BtnProduitMondialClick() Implements IPageVide.BtnProduitMondialClick

#End Region

#Region "Chargement de la page"

    ''' <summary>
    ''' The three images share the grid cell, so each branch sets all three visibilities and only
    ''' one logo shows. Code_presentation 1 picks imgCynobex, 2 picks imgSyvatro, and any other
    ''' value looks for a logo file.
    ''' </summary>
    Private Sub PageVideLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' This is evaluated on every Loaded, so a page that is unloaded and loaded again picks its
        ' logo afresh. For example, Code_presentation 3 falls to Case Else and starts the logo
        ' file search.
        Select Case Declarations.GestionInterfaces.ApplicationJalveLio.Code_presentation
            Case 1
                imgCynobex.Visibility = Windows.Visibility.Visible
                imgSyvatro.Visibility = Windows.Visibility.Collapsed
                imgLogo.Visibility = Windows.Visibility.Collapsed
            Case 2
                imgCynobex.Visibility = Windows.Visibility.Collapsed
                imgSyvatro.Visibility = Windows.Visibility.Visible
                imgLogo.Visibility = Windows.Visibility.Collapsed
            Case Else
                imgCynobex.Visibility = Windows.Visibility.Collapsed
                imgSyvatro.Visibility = Windows.Visibility.Collapsed
                ' Dir$ returns an empty string when no file matches, so a non-empty result means
                ' the file exists. Extensions are tried in the order JPG, BMP, PNG, and the first
                ' one found wins. For example, with both LOGO_SOCIETE.BMP and LOGO_SOCIETE.PNG in
                ' REP_INI and no JPG, the BMP is shown.
                If (Dir$(Declarations.REP_INI & "\" & Declarations.LOGO_SOCIETE & ".JPG") <> "") Then
                    imgLogo.Source = LoadImageFromFile(Declarations.REP_INI & "\" & Declarations.LOGO_SOCIETE & ".JPG")
                    imgLogo.Visibility = Windows.Visibility.Visible
                Else
                    If (Dir$(Declarations.REP_INI & "\" & Declarations.LOGO_SOCIETE & ".BMP") <> "") Then
                        imgLogo.Source = LoadImageFromFile(Declarations.REP_INI & "\" & Declarations.LOGO_SOCIETE & ".BMP")
                        imgLogo.Visibility = Windows.Visibility.Visible
                    Else
                        If (Dir$(Declarations.REP_INI & "\" & Declarations.LOGO_SOCIETE & ".PNG") <> "") Then
                            imgLogo.Source = LoadImageFromFile(Declarations.REP_INI & "\" & Declarations.LOGO_SOCIETE & ".PNG")
                            imgLogo.Visibility = Windows.Visibility.Visible
                        Else
                            ' When none of the three formats is found, all three images stay
                            ' collapsed and the cell shows no logo.
                            imgLogo.Visibility = Windows.Visibility.Collapsed
                        End If
                    End If
                End If
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' MouseDown is not filtered by button, so a press of any mouse button on imgEleveur raises the
    ''' event. The same holds for each handler below.
    ''' </summary>
    Private Sub BtnEleveueMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgEleveur.MouseDown
        RaiseEvent BtnEleveurClick()
    End Sub

    Private Sub BtnProduitMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgProduit.MouseDown
        RaiseEvent BtnProduitClick()
    End Sub

    Private Sub BtnRationMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgCalculRation.MouseDown
        RaiseEvent BtnRationClick()
    End Sub

    Private Sub BtnRoadBookMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgRoadBooks.MouseDown
        RaiseEvent BtnRoadBookClick()
    End Sub

    Private Sub BtnEpuisetteMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgEpuisette.MouseDown
        RaiseEvent BtnEpuisetteClick()
    End Sub

    Private Sub BtnCristalRationMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgEvremex.MouseDown
        RaiseEvent BtnEvremexClick()
    End Sub

    ''' <summary>
    ''' Pressing imgQuitter only raises BtnExitClick. Any closing of the page or application is left
    ''' to the subscriber.
    ''' </summary>
    Private Sub BtnQuitterMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgQuitter.MouseDown
        RaiseEvent BtnExitClick()
    End Sub
End Class

''' <summary>
''' The start page of the Lornenia editions: the plain PageVide.
''' </summary>
Public Class PageVideLornenia
    Inherits PageVide
End Class
