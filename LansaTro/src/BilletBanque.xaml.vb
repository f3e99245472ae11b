' Displays a set of economic indicators and a litre-price entry box, and keeps the price in step
' with the current ration and economic criteria. Rafraichit must run first: it stores the
' calculation data, criteria and ration that the price handlers read, binds an
' IndicateurEconomiqueView as DataContext and builds one indicator row per name. Each text change
' or key release in txtPrix goes through ChangerPrix, which cleans and reformats the text, copies
' the number into the ration and the PrixLitre property, and raises PrixLitreChanged when the
' value really changed. Losing focus or clicking the button writes the price into the matching
' economic criterion.
Partial Public Class BilletBanque
    Private donneesEnCours As DonneesCalcul
    Private criteresEconomiquesEnCours As List(Of CalculCritereEconomique)
    Private rationEnCours As Ration
    Public Event PrixLitreChanged As EventHandler
    Public Property PrixLitre As Single
    ''' <summary>
    ''' Re-entrancy guard: ChangerPrix rewrites txtPrix.Text, which fires TextChanged again, so
    ''' while this is True the nested call exits at once.
    ''' </summary>
    Private Changement As Boolean = False
    ''' <summary>
    ''' Copied from the view in Rafraichit; when True, ChangerPrix formats the price with three
    ''' decimals instead of two.
    ''' </summary>
    Private troisChiffres As Boolean = False

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

        lblSymbole.Text = SYMBOLE_MONETAIRE

        ' The button starts collapsed, so the same criterion update is reached when txtPrix loses
        ' focus.
        btnChangerPrix.Visibility = Visibility.Collapsed


    End Sub


    ''' <summary>
    ''' The references are kept in fields so that the price handlers later update the same ration
    ''' and criteria objects the caller holds.
    ''' </summary>
    Public Sub Rafraichit(ByRef newDonnees As DonneesCalcul, ByRef newCriteres As List(Of CalculCritereEconomique), ByVal codeProduction As Integer, ByRef newRationEnCours As Ration, Optional ByVal cacherPrix As Boolean = False)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        donneesEnCours = newDonnees
        criteresEconomiquesEnCours = newCriteres
        rationEnCours = newRationEnCours

        Dim ieView As New IndicateurEconomiqueView()
        ieView.Rafraichit(newDonnees, newCriteres, codeProduction, newRationEnCours, cacherPrix)

        troisChiffres = ieView.troisChiffres
        Me.DataContext = ieView

        ' Without translated names there is nothing to list, and the previous rows stay because
        ' Clear is not reached.
        If IsNothing(ieView.NomsTraduction) Then
            Exit Sub
        End If

        stkIndicateurs.Children.Clear()

        ' Names and values are paired by index, so rows are built only when both lists have the
        ' same length; otherwise the stack stays empty.
        If ieView.Valeurs.Count = ieView.NomsTraduction.Count Then
            For i As Integer = 0 To ieView.NomsTraduction.Count - 1
                Dim ligneIE As New LigneIndicateurEconomiqueCaltalin
                ligneIE.NomTraduction = ieView.NomsTraduction.Item(i)
                ligneIE.Valeur = ieView.Valeurs.Item(i)
                stkIndicateurs.Children.Add(ligneIE)
            Next
        End If

    End Sub

    Private Sub BtnChangerPrixClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnChangerPrix.Click
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim crecprix As New CalculCritereEconomique
        ' The production code picks which criterion holds the price: criterion 1 for the first
        ' group of codes, criterion 3 for the second.
        Select Case rationEnCours.Code_production
            Case 2, 3, 4, 6, 7, 8, 10, 11, 12, 56, 51, 53
                crecprix = (From crec As CalculCritereEconomique In criteresEconomiquesEnCours
                            Where crec.Code_critere_economique = 1
                                Select crec).SingleOrDefault

            Case 20, 22, 24, 26, 28, 52
                crecprix = (From crec As CalculCritereEconomique In criteresEconomiquesEnCours
                            Where crec.Code_critere_economique = 3
                                Select crec).SingleOrDefault

        End Select

        ' Parsing uses the invariant culture, matching the dot-only text that ChangerPrix
        ' produces; an empty box stays silent, while any other unparsable text shows a message.
        If Single.TryParse(txtPrix.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Nothing) Then
            crecprix.Valeur = Single.Parse(txtPrix.Text, System.Globalization.CultureInfo.InvariantCulture)
        ElseIf txtPrix.Text <> "" Then
            MsgBox(Traduire("Le prix du litre doit être numérique !"))
        Else
        End If

    End Sub

    Private Sub TxtPrixKeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtPrix.KeyUp
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ChangerPrix()

    End Sub

    Private Sub TxtPrixTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtPrix.TextChanged
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ChangerPrix()

    End Sub

    Private Sub ChangerPrix()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim changementReel As Boolean = True

        If Changement = True Then
            Exit Sub
        End If
        Changement = True
        ' Only digits and the dot are allowed; the comma is left out because the text is parsed
        ' with the invariant culture.
        Dim liste As String() = {"1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "."}
        Dim txt As String
        Dim textTest As String = txtPrix.Text
        Dim taille As String
        Dim caractereRetire As Integer
        Dim CaretTest As Integer = txtPrix.SelectionStart

        ' Each disallowed character is removed from the copy, but caractereRetire is set to 1
        ' whatever the count, so the caret moves back one place. Example: typing 'a' into '12a' at
        ' caret 3 gives '12' with the caret at 2.
        For j As Integer = 0 To txtPrix.Text.Length - 1
            taille = txtPrix.Text.Substring(j, 1)
            If Not liste.Contains(taille) Then
                textTest = textTest.Replace(taille, String.Empty)
                caractereRetire = 1
            End If
        Next

        ' Reformatting is skipped while the text ends with a dot, so the user can keep typing
        ' decimals. '1.' stays as it is; '1.239' becomes '1.24', or stays '1.239' when
        ' troisChiffres is set.
        If Microsoft.VisualBasic.Right(txtPrix.Text, 1) <> "." And txtPrix.Text <> "" Then
            If troisChiffres = True Then
                txtPrix.Text = Val(textTest).ToString("##0.###", System.Globalization.CultureInfo.InvariantCulture)
            Else
                txtPrix.Text = Val(textTest).ToString("##0.##", System.Globalization.CultureInfo.InvariantCulture)
            End If
            txtPrix.Select(Math.Max(0, CaretTest - caractereRetire), 0)
            txtPrix.UpdateLayout()
        End If

        ' Runs in both branches, so the caret is pulled back even when no reformatting happened.
        txtPrix.Select(Math.Max(CaretTest - caractereRetire, 0), 0)

        If Not IsNothing(rationEnCours) Then
            ' An empty box counts as valid and clears the price; other text that fails to parse
            ' leaves the ration untouched.
            If Double.TryParse(txtPrix.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Nothing) OrElse txtPrix.Text = "" Then
                If txtPrix.Text <> "" Then
                    ' The old value is compared before it is assigned, so a rewrite that keeps the
                    ' same number, such as '2.50' reformatted to '2.5', raises no event.
                    If rationEnCours.PrixLitre = Val(txtPrix.Text) Then
                        changementReel = False
                    End If
                    rationEnCours.PrixLitre = Val(txtPrix.Text)
                    PrixLitre = Val(txtPrix.Text)
                Else
                    ' Empty text clears the ration price but sets the property to 0; the event is
                    ' skipped when the ration price was already Nothing.
                    If IsNothing(rationEnCours.PrixLitre) Then
                        changementReel = False
                    End If
                    rationEnCours.PrixLitre = Nothing
                    PrixLitre = 0
                End If

                If changementReel Then RaiseEvent PrixLitreChanged(txtPrix, New EventArgs)

            End If
        End If
        ' Reset at the end so that the next user edit is processed.
        Changement = False
    End Sub

    ''' <summary>
    ''' Performs the same criterion update as the button handler, run when the box loses focus so
    ''' that the last typed price reaches the criteria.
    ''' </summary>
    Private Sub txtPrix_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtPrix.LostFocus
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim crecprix As New CalculCritereEconomique
        Select Case rationEnCours.Code_production
            Case 2, 3, 4, 6, 7, 8, 10, 11, 12, 56, 51, 53
                crecprix = (From crec As CalculCritereEconomique In criteresEconomiquesEnCours
                            Where crec.Code_critere_economique = 1
                                Select crec).SingleOrDefault

            Case 20, 22, 24, 26, 28, 52
                crecprix = (From crec As CalculCritereEconomique In criteresEconomiquesEnCours
                            Where crec.Code_critere_economique = 3
                                Select crec).SingleOrDefault

        End Select

        If Single.TryParse(txtPrix.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Nothing) Then
            crecprix.Valeur = Single.Parse(txtPrix.Text, System.Globalization.CultureInfo.InvariantCulture)
        ElseIf txtPrix.Text <> "" Then
            MsgBox(Traduire("Le prix du litre doit être numérique !"))
        Else
        End If

    End Sub


End Class
