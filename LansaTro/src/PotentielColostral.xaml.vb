''' <summary>
''' Colostral potential of the ration, shown as the picture of its level, with the choice of a
''' trace-element supply that the screen copies onto the ration through ApportsOligoChanged.
''' </summary>
Public Class PotentielColostral

    Public Event ApportsOligoChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        InitializeComponent()
        chkApportsOligo.Content = TraitementChaines.Traduire("Apport d'oligo-éléments", False, False, "")
    End Sub

    Public Sub SetApportsOligo(ByVal apports As Boolean?)
        ' Setting the box raises no Click, so only the user's choice raises ApportsOligoChanged.
        chkApportsOligo.IsChecked = apports.GetValueOrDefault
    End Sub

    Public Function GetApportsOligo() As Boolean
        Return chkApportsOligo.IsChecked.GetValueOrDefault
    End Function

    ''' <summary>
    ''' Hides the choice (the comparison screens only show the potential).
    ''' </summary>
    Public Sub CacherChoix()
        chkApportsOligo.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Shows the picture of the potential level; hidden when the ration brings no UFL and no MAT
    ''' or when no picture stands for the level.
    ''' </summary>
    Public Sub Rafraichit(ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim donnees As DonneesCalcul = ration.EtapeEnCours.Donnees
        Dim cheminImage As String = Declarations.REP_APPLI + "/Images/Indicateurs/"
        If GestionInterfaces.ApplicationJalveLio.Code_presentation = EnumsApplication.CodesPresentation.Syvatro Then
            cheminImage += "Potentiel_predistrum"
        Else
            cheminImage += "Potentiel_colostral"
        End If
        cheminImage &= Val(donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.PotentielColostral) & ".jpg"

        If (donnees.Apports.UFL = 0 And donnees.Apports.SystemeProteique.MAT = 0) OrElse Not IO.File.Exists(cheminImage) Then
            imgPotentiel.Source = Nothing
            imgPotentiel.Visibility = Visibility.Collapsed
        Else
            imgPotentiel.Source = New Imaging.BitmapImage(New Uri(cheminImage, UriKind.Absolute))
            imgPotentiel.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub ChkApportsOligoClick(sender As Object, e As RoutedEventArgs) Handles chkApportsOligo.Click
        RaiseEvent ApportsOligoChanged(Me, EventArgs.Empty)
    End Sub

End Class
