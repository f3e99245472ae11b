''' <summary>
''' Shows a button's characteristics in an editable grid and hands the edited list back to its host
''' through the Valider and Fermer events. Afficher must run first: it wraps each source item in the
''' model type that matches the screen location, remembers that location, binds the grid, then adds
''' or removes the quantity row (characteristic 6) according to characteristic 5. AfficherQuantite
''' and CacherQuantite edit the bound list in place, using the remembered location to pick the list
''' type, and then rebind the grid. Validation copies combo selections into values, stores the bound
''' list in ListeCaracteristiques, normalises the values and raises Valider only if the quantity
''' check passes.
''' </summary>
Public Class CaracteristiquesBouton

    Public Event Fermer As EventHandler

    Public Event Valider As EventHandler


    ''' <summary>
    ''' Result read by the host: the bound list after a validate click, or Nothing after a close
    ''' click.
    ''' </summary>
    Public ListeCaracteristiques As Object

    ''' <summary>
    ''' Set by Afficher; AfficherQuantite and CacherQuantite rely on it to cast the bound list to
    ''' the right generic List type, so they must not run before Afficher.
    ''' </summary>
    Private EcranModeleEnCours As Declarations.Location


    Public Sub New()

        InitializeComponent()
        ucBandeauButtons.InitValiderFermer()

    End Sub


    Public Function Afficher(ByVal listCar As Object, ByVal ecranEnCours As Declarations.Location, ByVal rationSelectionne As Integer, _
                             Optional ByVal codeEleveur As Integer = -1, Optional ByVal codeAtelier As Integer = -1, Optional ByVal qteMB As Single = -1) As Boolean
        'The name of this method is used in log.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        EcranModeleEnCours = ecranEnCours

        'mise enforme Objet
        Dim listeCarM As Object
        ' An unknown location falls back to the breeder model type, so the list type and the item
        ' type created below always match.
        Select Case ecranEnCours
            Case Declarations.Location.ELEVEUR
                listeCarM = New List(Of CaracteristiqueModeleBouton)
            Case Declarations.Location.REGIONAL
                listeCarM = New List(Of CaracteristiqueModeleRegionalBouton)
            Case Declarations.Location.NATIONAL
                listeCarM = New List(Of CaracteristiqueModeleNationalBouton)
            Case Else
                listeCarM = New List(Of CaracteristiqueModeleBouton)
        End Select


        For Each car In listCar
            Dim carM As Object
            Select Case ecranEnCours
                Case Declarations.Location.ELEVEUR
                    carM = New CaracteristiqueModeleBouton
                Case Declarations.Location.REGIONAL
                    carM = New CaracteristiqueModeleRegionalBouton
                Case Declarations.Location.NATIONAL
                    carM = New CaracteristiqueModeleNationalBouton
                Case Else
                    carM = New CaracteristiqueModeleBouton
            End Select

            ' The source values are copied before the type and defaults are derived for the row.
            carM.CopyFrom(car)
            carM.RemplitTypeCaractiristique()
            carM.RemplitValeursParDefaut()

            ' By default the grid shows the plain name; only the quantity row below may get a
            ' suffix.
            carM.CaracteristiqueX.NomAffichage = carM.CaracteristiqueX.Nom

            ' For the quantity row of a known breeder, parameter 1 of the breeder's workshop is
            ' multiplied by qteMB and shown in kg, e.g. Valeur "0.5" and qteMB 200 give CInt(100),
            ' so the name becomes "Nom ( 100 kg )".
            If codeEleveur >= 0 And carM.Code_caracteristique = 6 Then
                ' SingleOrDefault gives Nothing when no row matches and throws if more than one
                ' row matches.
                Dim paramEleveurElevage = (From source In db.ParametreAtelierElevage Where source.Code_atelier = codeAtelier And source.Code_eleveur = codeEleveur And source.Code_parametre = 1 And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE Select source).SingleOrDefault()
                If Not IsNothing(paramEleveurElevage) AndAlso Val(paramEleveurElevage.Valeur) > 0 Then
                    carM.CaracteristiqueX.NomAffichage = carM.CaracteristiqueX.Nom & " " & "( " & CInt(Val(paramEleveurElevage.Valeur) * qteMB) & TraitementChaines.Traduire(" kg") & " )"
                End If
            End If

            listeCarM.Add(carM)

        Next

        ' Clearing ItemsSource first makes the grid rebuild its rows from the new list.
        dgCaracteristiques.ItemsSource = Nothing
        dgCaracteristiques.ItemsSource = listeCarM

        'gestion de la selection du checkbox "quantité"
        For Each car In listCar

            'prise en compte de l'absence de cette caracteristique
            If car.Code_caracteristique = 5 And (car.Code_bouton = 5 Or car.Code_bouton = 26 Or car.Code_bouton = 27) Then
                ' Only the first matching characteristic 5 row decides, because of the Exit For; a
                ' value of "1" adds the quantity row, anything else removes it.
                If Not IsNothing(car.Valeur) AndAlso car.Valeur = "1" Then
                    AfficherQuantite()
                Else
                    CacherQuantite()
                End If
                Exit For

            ElseIf car.Code_caracteristique = 12 And car.Code_bouton = 14 Then

                ' A characteristic 12 row on button 14 with ration 3 makes Afficher return False
                ' so the host can react; the grid is already bound at this point.
                If Not IsNothing(rationSelectionne) AndAlso rationSelectionne = 3 Then
                    Return False
                End If
                Exit For
            End If

        Next

        ' True is also returned when neither special characteristic is in the list.
        Return True

    End Function


    Private Sub BtnValiderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        'The name of this method is used in log.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'gestion des combobox dans un datagrid
        For Each car In dgCaracteristiques.ItemsSource
            ' Combo rows keep their choice in SelectedItem, so its element number is copied into
            ' Valeur before the list is handed over.
            If car.EstComboBox Then
                car.Valeur = car.SelectedItem.No_element
            End If
        Next

        ' The list is stored before the checks below, so the host can see it even when validation
        ' stops without raising Valider.
        ListeCaracteristiques = dgCaracteristiques.ItemsSource

        'verification
        'quantite par mélange non renseignee
        Dim caradditive = (From car In dgCaracteristiques.ItemsSource Where car.Code_caracteristique = 5 Select car).SingleOrDefault()
        ' Tells whether characteristic 5 is present; only then is a zero quantity refused.
        Dim isAdditive As Boolean = Not IsNothing(caradditive)

        For Each car In ListeCaracteristiques

            'prise en compte du poids vif
            If car.Code_caracteristique = 13 Then
                ' Live weight is forced to a number and clamped to 40..200, e.g. "250" becomes 200
                ' and "abc" gives Val 0, which becomes 40.
                car.Valeur = Val(car.Valeur)
                If car.Valeur < 40 Then
                    car.Valeur = 40
                End If
                If car.Valeur > 200 Then
                    car.Valeur = 200
                End If
            End If

            ' Values longer than 50 characters are cut to their first 50.
            If Not IsNothing(car.Valeur) AndAlso car.Valeur.Length > 50 Then
                car.Valeur = Left(car.Valeur, 50)
            End If

            If isAdditive Then
                ' A quantity whose Val is 0 (empty or non-numeric text included) shows a message
                ' and leaves without raising Valider; earlier rows of the loop have already been
                ' normalised.
                If car.Code_caracteristique = 6 AndAlso Val(car.Valeur) = 0 Then

                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Quantité par mélange incorrecte !"))
                    Exit Sub
                End If
            End If
        Next

        RaiseEvent Valider(sender, e)
    End Sub


    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        'The name of this method is used in log.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Clearing the result tells the host that nothing was validated.
        ListeCaracteristiques = Nothing
        RaiseEvent Fermer(sender, e)
    End Sub


    Private Sub AfficherQuantite()
        'The name of this method is used in log.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim iec As IEnumerable = dgCaracteristiques.ItemsSource

        ' Does nothing if the quantity row is already in the list, so it is never added twice.
        Dim deja = (From car In iec Where car.Code_caracteristique = 6).SingleOrDefault()
        If Not IsNothing(deja) Then
            Exit Sub
        End If

        Dim carActifX = (From car In iec Where car.Code_caracteristique = 5).SingleOrDefault()
        'prise en compte de l'absence de cette caracteristique
        If Not IsNothing(carActifX) AndAlso _
            (carActifX.Code_bouton = 5 Or carActifX.Code_bouton = 26 Or _
               carActifX.code_bouton = 27) AndAlso _
            carActifX.Valeur = "1" Then

            ' Never reached with a true test here, since Valeur was already checked to equal "1"
            ' above.
            If carActifX.Valeur = 0 Then
                Exit Sub
            End If

            Dim carM As Object
            Select Case EcranModeleEnCours
                Case Declarations.Location.ELEVEUR
                    carM = New CaracteristiqueModeleBouton
                    ' Each location copies the model key from the characteristic 5 row and fills
                    ' the base user, region or country codes, so the new row belongs to the same
                    ' model.
                    carM.Code_modele = carActifX.Code_modele
                    carM.Code_user = CODE_TECHNICIEN_BASE
                    carM.Code_region_user = CODE_REGION_BASE
                Case Declarations.Location.REGIONAL
                    carM = New CaracteristiqueModeleRegionalBouton
                    carM.Code_modele_regional = carActifX.Code_modele_regional
                    carM.Code_region = CODE_REGION_BASE
                Case Declarations.Location.NATIONAL
                    carM = New CaracteristiqueModeleNationalBouton
                    carM.Code_modele_national = carActifX.Code_modele_national
                    carM.Code_pays = CODE_PAYS_BASE
                Case Else
                    carM = New CaracteristiqueModeleBouton
            End Select
            carM.Code_caracteristique = 6
            ' The characteristic definition is loaded from the database so the row has a name to
            ' display.
            carM.CaracteristiqueX = (From car In db.Caracteristique Where car.Code_caracteristique = 6 Select car).SingleOrDefault()
            carM.Code_bouton = carActifX.Code_bouton
            carM.EstTextBox = True
            carM.EstCheckBox = False
            carM.EstComboBox = False

            'ajout A l'index 1 (juste apres caracteristique "absence" si absence fait partie de la liste, ce qui n'est pas le cas pour la localisation nationale
            Select Case EcranModeleEnCours
                Case Declarations.Location.ELEVEUR
                    ' Index 1 is always valid here because the characteristic 5 row is already in
                    ' the list.
                    CType(iec, List(Of CaracteristiqueModeleBouton)).Insert(1, carM)
                Case Declarations.Location.REGIONAL
                    CType(iec, List(Of CaracteristiqueModeleRegionalBouton)).Insert(1, carM)
                Case Declarations.Location.NATIONAL
                    CType(iec, List(Of CaracteristiqueModeleNationalBouton)).Insert(1, carM)
                Case Else
                    CType(iec, List(Of CaracteristiqueModeleBouton)).Insert(1, carM)
            End Select

            ' List does not notify the grid of the insert, so the source is reset to force a
            ' redraw.
            dgCaracteristiques.ItemsSource = Nothing
            dgCaracteristiques.ItemsSource = iec
            dgCaracteristiques.UpdateLayout()

        End If

    End Sub


    Private Sub CacherQuantite()
        'The name of this method is used in log.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim iec As IEnumerable = dgCaracteristiques.ItemsSource

        ' Nothing to hide when the quantity row is not in the list.
        Dim existe = (From car In iec Where car.Code_caracteristique = 6).SingleOrDefault()
        If IsNothing(existe) Then
            Exit Sub
        End If

        Dim carActifX = (From car In iec Where car.Code_caracteristique = 6).SingleOrDefault()
        'prise en compte de l'absence de cette caracteristique
        If Not IsNothing(carActifX) AndAlso _
            (carActifX.Code_bouton = 5 Or carActifX.Code_bouton = 26 Or _
               carActifX.Code_bouton = 27) AndAlso _
            True Then

            Dim carM = (From car In iec Where car.Code_caracteristique = 5).SingleOrDefault()
            If Not IsNothing(carM) Then

                ' The quantity row stays while characteristic 5 is still checked; with no
                ' characteristic 5 row nothing is removed.
                If carM.Valeur = 1 Then
                    Exit Sub
                End If

                Select Case EcranModeleEnCours
                    Case Declarations.Location.ELEVEUR
                        CType(iec, List(Of CaracteristiqueModeleBouton)).Remove(carActifX)
                    Case Declarations.Location.REGIONAL
                        CType(iec, List(Of CaracteristiqueModeleRegionalBouton)).Remove(carActifX)
                    Case Declarations.Location.NATIONAL
                        CType(iec, List(Of CaracteristiqueModeleNationalBouton)).Remove(carActifX)
                    Case Else
                        CType(iec, List(Of CaracteristiqueModeleBouton)).Remove(carActifX)
                End Select

                ' As in AfficherQuantite, the grid is rebound because the removal is not notified.
                dgCaracteristiques.ItemsSource = Nothing
                dgCaracteristiques.ItemsSource = iec
                dgCaracteristiques.UpdateLayout()
            End If
        End If

    End Sub

End Class
