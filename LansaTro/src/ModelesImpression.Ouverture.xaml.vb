' Loads the open print template's button layout into three page canvases. Ouvrir reads the
' template's button rows from db at its level (breeder, regional or national), or, when a template
' to copy is passed, reads that template's rows and rebuilds them as rows of the current screen's
' level. Each row becomes a UcBouton whose size and position are stored as percentages of
' ActualCanvas and converted to pixels. Mouse handlers are wired to each view, and per-canvas
' counts, zindex and Ouvert are set last, after all views are placed.
Imports LansaTro.Itineraires
Imports WinSCP
Imports System.Windows.Markup
Imports LansaTro.Classes
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class ModelesImpression
    Inherits Page

    Sub Ouvrir(Optional modeleCopie As Object = Nothing, Optional typeModeleCopie As Declarations.Location = Declarations.Location.ELEVEUR)
        Dim Liste As Object
        Dim objet As Object
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        txtNom.Text = ModeleEnCours.Nom
        chkImageFond.IsChecked = ModeleEnCours.Image_fond
        MiseAJoursImageFond()
        ' Clearing all three canvases first keeps a second call from stacking a new set of views
        ' on top of the previous one.
        Canvas1.Children.Clear()
        Canvas2.Children.Clear()
        Canvas3.Children.Clear()
        Try
            Dim modele As Object = ModeleEnCours
            ' When copying, the source template and its level replace the current ones, so the
            ' button filter below is computed against the copy's own level.
            Dim ecran As Declarations.Location = EcranModeleEnCours
            If Not IsNothing(modeleCopie) Then
                modele = modeleCopie
                ecran = typeModeleCopie
            End If
            ' Every query below keeps only rows whose Code_bouton is in this list, so buttons
            ' outside it are never shown.
            Dim listeDesBoutonsDispo As List(Of Integer) = GetListeBoutonsDispo(ecran, modele)

            If IsNothing(modeleCopie) Then
                Select Case EcranModeleEnCours
                    Case Declarations.Location.ELEVEUR
                        ' Rows are restricted to the base technician and region codes as well as
                        ' the template code.
                        Liste = (From mymb In db.ModeleBouton
                            Where mymb.Code_modele = CType(ModeleEnCours, Modele).Code_modele And mymb.Code_user = Declarations.CODE_TECHNICIEN_BASE And mymb.Code_region_user = Declarations.CODE_REGION_BASE And listeDesBoutonsDispo.Contains(mymb.Code_bouton)).ToList
                    Case Declarations.Location.REGIONAL
                        Liste = (From mymb In db.ModeleRegionalBouton
                                 Where mymb.Code_modele_regional = CType(ModeleEnCours, ModeleRegional).Code_modele_regional And mymb.Code_region = Declarations.CODE_REGION_BASE And listeDesBoutonsDispo.Contains(mymb.Code_bouton)).ToList
                    Case Declarations.Location.NATIONAL
                        Liste = (From mymb In db.ModeleNationalBouton
                                 Where mymb.Code_modele_national = CType(ModeleEnCours, ModeleNational).Code_modele_national And mymb.Code_pays = Declarations.CODE_PAYS_BASE And listeDesBoutonsDispo.Contains(mymb.Code_bouton)).ToList
                    Case Else
                        Liste = Nothing
                End Select

            Else
                Dim maListe As Object
                Select Case typeModeleCopie
                    Case Declarations.Location.ELEVEUR
                        maListe = (From mymb In db.ModeleBouton
                                   Where mymb.Code_modele = CType(modeleCopie, Modele).Code_modele And mymb.Code_user = Declarations.CODE_TECHNICIEN_BASE And mymb.Code_region_user = Declarations.CODE_REGION_BASE And listeDesBoutonsDispo.Contains(mymb.Code_bouton)).ToList
                    Case Declarations.Location.REGIONAL
                        maListe = (From mymb In db.ModeleRegionalBouton
                                   Where mymb.Code_modele_regional = CType(modeleCopie, ModeleRegional).Code_modele_regional And mymb.Code_region = Declarations.CODE_REGION_BASE And listeDesBoutonsDispo.Contains(mymb.Code_bouton)).ToList
                    Case Declarations.Location.NATIONAL
                        maListe = (From mymb In db.ModeleNationalBouton
                                   Where mymb.Code_modele_national = CType(modeleCopie, ModeleNational).Code_modele_national And mymb.Code_pays = Declarations.CODE_PAYS_BASE And listeDesBoutonsDispo.Contains(mymb.Code_bouton)).ToList
                    Case Else
                        maListe = Nothing
                End Select

                ' The target list type follows the current screen's level, not the copied
                ' template's level, so a regional template copied into a breeder screen yields
                ' ModeleBouton rows.
                Select Case EcranModeleEnCours
                    Case Declarations.Location.ELEVEUR
                        Liste = New List(Of ModeleBouton)
                    Case Declarations.Location.REGIONAL
                        Liste = New List(Of ModeleRegionalBouton)
                    Case Declarations.Location.NATIONAL
                        Liste = New List(Of ModeleNationalBouton)
                    Case Else
                        Liste = Nothing
                End Select
                If Not IsNothing(maListe) Then
                    For Each laliste In maListe
                        Dim objnew
                        ' Properties are matched by name: each source property that also exists on
                        ' the target type is copied, and the rest are ignored.
                        Dim list As PropertyInfo() = laliste.GetType().GetProperties()
                        Select Case EcranModeleEnCours
                            Case Declarations.Location.ELEVEUR
                                objnew = New ModeleBouton
                            Case Declarations.Location.REGIONAL
                                objnew = New ModeleRegionalBouton
                            Case Declarations.Location.NATIONAL
                                objnew = New ModeleNationalBouton
                            Case Else
                                objnew = Nothing
                        End Select

                        For Each field As PropertyInfo In list
                            ' A failing SetValue, for example from a type mismatch, is swallowed,
                            ' so one property does not stop the others from being copied.
                            Try
                                Dim chotemp = objnew.GetType().GetProperty((field.Name))
                                If Not IsNothing(chotemp) Then chotemp.SetValue(objnew, field.GetValue((laliste), Nothing), Nothing)
                            Catch ex As Exception
                            End Try
                        Next
                        ' The ownership keys are overwritten with the base constants, so the
                        ' copied rows belong to the current technician, region or country and not
                        ' to the source.
                        Select Case EcranModeleEnCours
                            Case Declarations.Location.ELEVEUR
                                objnew.Code_user = Declarations.CODE_TECHNICIEN_BASE
                                objnew.Code_region_user = Declarations.CODE_REGION_BASE
                            Case Declarations.Location.REGIONAL
                                objnew.Code_region = Declarations.CODE_REGION_BASE
                            Case Declarations.Location.NATIONAL
                                objnew.Code_pays = Declarations.CODE_PAYS_BASE
                        End Select
                        Liste.Add(objnew)
                    Next
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            ' After a logged failure an empty list is used, so the loop below draws nothing
            ' instead of failing.
            Liste = New List(Of Object)
        End Try

        For Each objet In Liste
            Dim bzz As Object = objet
            Dim monBoutonVue As New UcBouton
            Dim bouton As BoutonApplicationJalvelio = Nothing

            Try
                ' Both codes are read through late binding, because the row may be any of the
                ' three button types; any failure is logged and leaves bouton as Nothing, which
                ' skips the row.
                Dim codeBoutonTemp As Integer = bzz.Code_bouton
                Dim codeilluTemp As Integer = bzz.Code_illustration
                bouton = BoutonViewModel.GetBoutonApplicationJalvelioByCode(codeBoutonTemp, codeilluTemp)
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            End Try

            If Not IsNothing(bouton) Then
                If IsNothing(modeleCopie) Then
                    ' No_page is passed on so the characteristics are looked up for the page the
                    ' row is placed on.
                    GetListCaracteristique(bouton.Code_bouton, bouton.Code_illustration, monBoutonVue, , typeModeleCopie, , objet.No_page)
                Else
                    GetListCaracteristique(bouton.Code_bouton, bouton.Code_illustration, monBoutonVue, modeleCopie, typeModeleCopie, , objet.No_page)
                End If

                monBoutonVue.bouton = bouton
                monBoutonVue.Background = bouton.Image
                monBoutonVue.DataContext = bouton

                Dim imagesource As Image = New Image
                ' A button without an image keeps an empty source, but its width and height are
                ' still computed.
                If Not IsNothing(bouton.Image) Then imagesource.Source = bouton.Image.ImageSource
                ' RenvoieLargeur and RenvoieHauteur are used as percentages of the canvas size;
                ' for example, 40 on an 800-wide canvas gives 40 * 800 / 100 = 320 pixels.
                imagesource.Width = RenvoieLargeur(bouton) * ActualCanvas.Width / 100
                imagesource.Height = RenvoieHauteur(bouton) * ActualCanvas.Height / 100

                monBoutonVue.Image = imagesource
                monBoutonVue.Name = "Bouton" + bouton.Code_bouton.ToString + "_" + bouton.Code_illustration.ToString

                ' Pages 0, 1 and 2 go to Canvas1, Canvas2 and Canvas3; a row with any other page
                ' number is built but added to no canvas.
                If objet.No_page = 0 Then
                    Canvas1.Children.Add(monBoutonVue)
                ElseIf objet.No_page = 1 Then
                    Canvas2.Children.Add(monBoutonVue)
                ElseIf objet.No_page = 2 Then
                    Canvas3.Children.Add(monBoutonVue)
                End If

                monBoutonVue.Echelle = objet.Echelle
                ' Echelle is a percentage: 150 gives a factor of 1.5, so a 320-pixel image becomes
                ' a 480-pixel-wide view.
                Dim echelleTemp As Single = objet.Echelle / 100

                monBoutonVue.Height = monBoutonVue.Image.Height * echelleTemp
                monBoutonVue.Width = monBoutonVue.Image.Width * echelleTemp
                ' Positions are also stored as percentages; Xpos 25 on an 800-wide canvas places
                ' the view at 25 * 800 / 100 = 200 pixels from the left.
                monBoutonVue.Xpos = objet.Xpos * ActualCanvas.Width / 100
                monBoutonVue.Ypos = objet.Ypos * ActualCanvas.Height / 100
                Canvas.SetLeft(monBoutonVue, monBoutonVue.Xpos)
                Canvas.SetTop(monBoutonVue, monBoutonVue.Ypos)
                Canvas.SetBottom(monBoutonVue, monBoutonVue.Ypos + monBoutonVue.Height)
                Canvas.SetRight(monBoutonVue, monBoutonVue.Xpos + monBoutonVue.Width)

                ' Each view gets its own handlers for dragging, wheel, hover and right-click, so
                ' editing works per button.
                AddHandler monBoutonVue.MouseMove, AddressOf BoutonMouseMove
                AddHandler monBoutonVue.MouseUp, AddressOf BoutonMouseUp
                AddHandler monBoutonVue.MouseLeftButtonDown, AddressOf BoutonMouseDown
                AddHandler monBoutonVue.MouseWheel, AddressOf BoutonMouseWheel
                AddHandler monBoutonVue.MouseLeave, AddressOf BoutonMouseLeave
                AddHandler monBoutonVue.MouseEnter, AddressOf BoutonMouseEnter
                AddHandler monBoutonVue.MouseRightButtonDown, AddressOf BoutonRightButtonMouseDown

                ' The brush comes from the page's resources; FindResource throws if the key cannot
                ' be found.
                monBoutonVue.Foreground = CType(FindResource("IsPressedBrush"), ImageBrush)
                monBoutonVue.MinWidth = 0.3

            End If
        Next


        For Each c As Canvas In New Canvas() {Canvas1, Canvas2, Canvas3}
            ' Each canvas's Tag records how many views it holds once loading is done.
            c.Tag = c.Children.Count
        Next

        ' zindex starts at the total number of views across the three canvases.
        zindex = Canvas1.Children.Count + Canvas2.Children.Count + Canvas3.Children.Count

        ' The layout handler is attached only after the canvases are filled, and Ouvert is set
        ' last, so both see a complete layout.
        AddHandler lbButtons.LayoutUpdated, AddressOf ContainerLoaded
        Ouvert = True

    End Sub

End Class
