' Builds the about page: the constructor translates the form, fills in the version line and
' chooses which logo to show from the presentation code. The mouse handlers open web pages in the
' default browser and show a hand cursor while the pointer is over the clickable images. The OK
' button leaves the page by navigating to the blank page supplied by ApplicationJalveLio.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class APropos

    Private WithEvents _ad As System.Deployment.Application.ApplicationDeployment

    Public Sub New()
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        ' The version line joins translated fragments, the display name and the version string.
        ' The date in brackets is the creation time of the running assembly's file on disk, shown
        ' in short date format.
        txtVersion.Text = TraitementChaines.Traduire("Logiciel ", False, False, "") & Declarations.NOM_APPLI_AFFICHAGE & TraitementChaines.Traduire(" version ", False, False, "") & Declarations.VersionApplicationTxt & " (" & System.IO.File.GetCreationTime(System.Reflection.Assembly.GetExecutingAssembly().Location).ToShortDateString() & ")"
        ' Code 1 shows the Cynobex logo and code 2 the Syvatro logo; any other value falls back
        ' to the company logo file in REP_INI.
        Select Case Declarations.GestionInterfaces.ApplicationJalveLio.Code_presentation
            Case 1
                imgCynobex.Visibility = Visibility.Visible
                imgSyvatro.Visibility = Visibility.Collapsed
                imgLogo.Visibility = Visibility.Collapsed
            Case 2
                imgCynobex.Visibility = Visibility.Collapsed
                imgSyvatro.Visibility = Visibility.Visible
                imgLogo.Visibility = Visibility.Collapsed
            Case Else
                imgCynobex.Visibility = Visibility.Collapsed
                imgSyvatro.Visibility = Visibility.Collapsed
                ' Dir returns an empty string when the file is missing. The JPG is therefore
                ' preferred, the BMP is used only when no JPG exists, and with neither file the
                ' logo stays collapsed.
                If Dir(Declarations.REP_INI & "\" & Declarations.LOGO_SOCIETE & ".JPG", FileAttribute.Normal) <> "" Then
                    imgLogo.Source = CType(FunctionsApplication.LoadImageFromFile(Declarations.REP_INI & "\" & Declarations.LOGO_SOCIETE & ".JPG"), ImageSource)
                    imgLogo.Visibility = Visibility.Visible
                ElseIf Dir(Declarations.REP_INI & "\" & Declarations.LOGO_SOCIETE & ".BMP", FileAttribute.Normal) <> "" Then
                    imgLogo.Source = CType(FunctionsApplication.LoadImageFromFile(Declarations.REP_INI & "\" & Declarations.LOGO_SOCIETE & ".BMP"), ImageSource)
                    imgLogo.Visibility = Visibility.Visible
                Else
                    imgLogo.Visibility = Visibility.Collapsed
                End If
        End Select
    End Sub

    Private Sub BtnOKClick(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        ' NavigationService is only available when the page is hosted in a navigation container
        ' such as a frame or navigation window.
        NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

    Private Sub Image1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Image1.MouseDown
        ' Process.Start with a web address hands it to the shell, which opens the default browser.
        System.Diagnostics.Process.Start("http://www.editeur-logiciel.example")

    End Sub

    Private Sub Image1_MouseLeave(sender As Object, e As MouseEventArgs) Handles Image1.MouseLeave
        ' Mouse.OverrideCursor applies to the whole application, so it must be reset here or the
        ' hand cursor would remain everywhere.
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub Image1_MouseMove(sender As Object, e As MouseEventArgs) Handles Image1.MouseMove
        ' The hand cursor is set on every move rather than only on enter.
        Mouse.OverrideCursor = Cursors.Hand
    End Sub

    Private Sub imgCynobex_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles imgCynobex.MouseDown
        ' Only presentation codes 1 and 2 open a page. For any other code the click does nothing,
        ' which matches the enter handler showing the hand cursor only for those codes.
        Select Case Declarations.GestionInterfaces.ApplicationJalveLio.Code_presentation
            Case 1
                System.Diagnostics.Process.Start("http://www.client-nutrition.example")
            Case 2
                System.Diagnostics.Process.Start("http://www.client-elevage.example")
        End Select

    End Sub

    Private Sub imgCynobex_MouseEnter(sender As Object, e As MouseEventArgs) Handles imgCynobex.MouseEnter
        Select Case Declarations.GestionInterfaces.ApplicationJalveLio.Code_presentation
            Case 1, 2
                Mouse.OverrideCursor = Cursors.Hand
        End Select

    End Sub

    Private Sub imgCynobex_MouseLeave(sender As Object, e As MouseEventArgs) Handles imgCynobex.MouseLeave
        Mouse.OverrideCursor = Nothing

    End Sub

End Class
