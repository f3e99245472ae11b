' Provides an entry panel for four sieving percentages that must add up to 100. The fields are
' filled either from a caller's list through Init or from the sieving nutrients of a set of
' products through ChargerTamisageProduits. Both paths go through SetTamisage, which also records
' the list as the restore point. When the panel becomes visible, the current field contents are
' snapshotted. Closing restores that snapshot before raising Fermer, while validating checks the
' sum, stores the parsed values in resultat and raises Valider. Fields 1 to 4 correspond to
' nutrient codes 136 down to 133, an order shared by the labels, the loading loop and the list
' indexes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Public Class SaisieTamisage
    Public Event Fermer As EventHandler
    Public Event Valider As EventHandler
    ''' <summary>
    ''' Set only by a successful validation, just before Valider is raised, so Valider handlers can
    ''' read it; it holds four entries, with Nothing for an empty field.
    ''' </summary>
    Public resultat As List(Of Double?)

    ''' <summary>
    ''' Restore point used when closing, set by SetTamisage and SaveState; a Nothing value means
    ''' closing clears all four fields.
    ''' </summary>
    Private tamisage As New List(Of Double?)

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez toute initialisation après l'appel InitializeComponent().
        Me.ucBandeauButtons.InitValiderFermer()

    End Sub

    ''' <summary>
    ''' Labels come from the translated names of nutrient codes 133 to 136 in reverse order: 136
    ''' titles field 1 and 133 titles field 4, matching the index order used elsewhere. When db is
    ''' Nothing, the labels keep their existing text.
    ''' </summary>
    Private Sub SaisieTamisage_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not IsNothing(db) Then
            Dim listeElements As List(Of Nutriment) = NutrimentRepository.GetListeElementsByCodes(New Integer() {133, 134, 135, 136}.ToList())
            For Each element As Nutriment In listeElements
                Select Case element.Code_nutriment
                    Case 133
                        Me.lblTamisage4.Text = element.NomTraduction
                    Case 134
                        Me.lblTamisage3.Text = element.NomTraduction
                    Case 135
                        Me.lblTamisage2.Text = element.NomTraduction
                    Case 136
                        Me.lblTamisage1.Text = element.NomTraduction
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Restoring first discards edits made since the panel was shown, so Fermer listeners find the
    ''' earlier values back in the fields.
    ''' </summary>
    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        RestoreState()
        RaiseEvent Fermer(sender, e)
    End Sub

    Public Sub BtnValiderClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim tam1 As Single
        Dim tam2 As Single
        Dim tam3 As Single
        Dim tam4 As Single
        ' And, not AndAlso, runs every TryParse; the result is False if any one of them fails.
        Dim tousNumeriques As Boolean = Single.TryParse(txtTamisage1.Text, tam1) And Single.TryParse(txtTamisage2.Text, tam2) And Single.TryParse(txtTamisage3.Text, tam3) And Single.TryParse(txtTamisage4.Text, tam4)
        ' All four fields must parse; an empty or non-numeric field shows the message. The
        ' tolerance lets 25.005 + 25 + 25 + 25 = 100.005 pass, while 100.02 is refused.
        If (Not tousNumeriques OrElse Math.Abs(tam1 + tam2 + tam3 + tam4 - 100) > 0.01) Then
            ' The message is built from the current label texts, so it names the four fractions as
            ' the user sees them.
            Dim texteErreur As String = Traduire("Attention, ", False, False, "") + lblTamisage1.Text + " + " + lblTamisage2.Text + " + "
            texteErreur += lblTamisage3.Text + " + " + lblTamisage4.Text + Traduire(" doit être égal à 100", False, False, "")

            MsgBox(texteErreur, MsgBoxStyle.OkOnly, Nothing)
        Else
            ' GetTamisage parses the text again as Double; every field parsed above, so no entry
            ' here is Nothing.
            resultat = GetTamisage()
            RaiseEvent Valider(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Clears the fields only; the restore point in tamisage is kept, so a later close brings the
    ''' earlier values back.
    ''' </summary>
    Public Sub MiseAJoursTamisage()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        For Each ctrl As TextBox In {txtTamisage1, txtTamisage2, txtTamisage3, txtTamisage4}
            ctrl.Text = ""
        Next
    End Sub

    ''' <summary>
    ''' Shows the given list, makes it the restore point and focuses the first field; a non-Nothing
    ''' list needs at least four entries.
    ''' </summary>
    Public Sub Init(valeur As System.Collections.Generic.List(Of Double?))
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        SetTamisage(valeur)

        txtTamisage1.Focus()
    End Sub

    ''' <summary>
    ''' Returns four entries in field order: an empty field gives Nothing, and any other text goes
    ''' through Double.Parse.
    ''' </summary>
    Public Function GetTamisage() As List(Of Double?)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim resultat As New List(Of Double?)

        For Each txtLigne As TextBox In {txtTamisage1, txtTamisage2, txtTamisage3, txtTamisage4}
            If (txtLigne.Text <> "") Then
                resultat.Add(Double.Parse(txtLigne.Text))
            Else
                resultat.Add(Nothing)
            End If
        Next

        Return resultat

    End Function

    ''' <summary>
    ''' Preloads the fields only when every product carries the same sieving values. The first
    ''' product fixes valeur in code order 136, 135, 134, 133, with Nothing where a code is missing.
    ''' A later product sets diff when one of its codes differs from valeur or has no value there,
    ''' or when it lacks a code that valeur holds. Example: products A and B both with 30, 30, 20,
    ''' 20 give those values; if B has 25 for code 133, the fields are cleared instead.
    ''' </summary>
    Public Sub ChargerTamisageProduits(listeProduits As System.Collections.Generic.List(Of ProduitCalcul), listeNutriments As List(Of NutrimentsRationEnCours))
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim valeur As New List(Of Double?)
        Dim diff As Boolean = False 'Il existe au moins une différence entre les produits. Nécessité de saisir un nouveau tamisage.
        If Not IsNothing(listeProduits) AndAlso Not IsNothing(listeNutriments) Then
            For Each produit As ProduitCalcul In listeProduits
                ' Keeps only this product's rows with codes 133 to 136.
                Dim listeTamisagesPourProduit As List(Of NutrimentsRationEnCours) = listeNutriments.Where(Function(source) source.Code_produit = produit.Code_produit And {133, 134, 135, 136}.Contains(source.Code_nutriment)).Select(Function(source) source).ToList()

                Dim premierProduit As Boolean = False
                If valeur.Count = 0 Then premierProduit = True
                If Not diff Then
                    For coeffT = 0 To 3 'boucle sur tamisage
                        If Not diff Then
                            Dim estPresent As Boolean = False
                            For Each tamisage As NutrimentsRationEnCours In listeTamisagesPourProduit
                                ' coeffT 0 to 3 maps to codes 136 to 133, that is, to fields 1 to
                                ' 4.
                                If tamisage.Code_nutriment = 136 - coeffT Then
                                    If premierProduit Then
                                        valeur.Add(tamisage.Valeur)
                                    Else
                                        ' And binds tighter than Or, so either a differing value
                                        ' or a value where the first product had none counts as a
                                        ' difference.
                                        If Not IsNothing(valeur(coeffT)) AndAlso valeur(coeffT) <> tamisage.Valeur Or IsNothing(valeur(coeffT)) Then
                                            diff = True
                                            ' Leaves only the row loop; the If Not diff checks
                                            ' then skip the remaining codes and products.
                                            Exit For
                                        End If

                                    End If
                                    estPresent = True
                                End If

                            Next
                            If Not estPresent Then 'Le cas où le premier produit ne possède pas toutes les valeurs pour le tamisage. Mode arret normal.
                                If premierProduit Then
                                    valeur.Add(Nothing)
                                Else
                                    If Not IsNothing(valeur(coeffT)) Then
                                        diff = True
                                        ' This Exit For leaves the coeffT loop directly.
                                        Exit For
                                    End If
                                End If

                            End If
                        End If
                    Next coeffT

                End If

            Next
        End If

        ' The count check also rejects an empty product list and a first product with duplicate
        ' rows for a code, which adds more than four entries.
        If Not IsNothing(valeur) AndAlso valeur.Count = 4 AndAlso Not diff Then
            SetTamisage(valeur)
        Else
            SetTamisage(Nothing)
        End If
        txtTamisage1.Focus()
        ' Select(0, 0) puts the caret at the start without selecting any text.
        txtTamisage1.Select(0, 0)

    End Sub


    ''' <summary>
    ''' Writes entries 0 to 3 to fields 1 to 4, leaving a field blank for Nothing; a Nothing list
    ''' clears every field. Either way, the list becomes the restore point.
    ''' </summary>
    Private Sub SetTamisage(Optional valeur As System.Collections.Generic.List(Of Double?) = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim texteAffiner As String

        If Not IsNothing(valeur) Then
            For coeffT = 0 To 3 'boucle sur tamisage
                If IsNothing(valeur(coeffT)) Then
                    texteAffiner = ""
                Else
                    texteAffiner = valeur(coeffT).ToString()
                End If
                Select Case coeffT
                    Case 0
                        txtTamisage1.Text = texteAffiner
                    Case 1
                        txtTamisage2.Text = texteAffiner
                    Case 2
                        txtTamisage3.Text = texteAffiner
                    Case 3
                        txtTamisage4.Text = texteAffiner
                End Select
            Next
        Else
            For Each ctrl As TextBox In {txtTamisage1, txtTamisage2, txtTamisage3, txtTamisage4}
                ctrl.Text = ""
            Next
        End If
        tamisage = valeur
    End Sub

    Private Sub SaisieTamisageIsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The event fires both on showing and on hiding; the Visibility check limits the snapshot
        ' to the moment the control's Visibility is Visible.
        If Me.Visibility = Windows.Visibility.Visible Then
            SaveState()
        End If
    End Sub

    Private Sub SaveState()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        tamisage = GetTamisage()
    End Sub
    Private Sub RestoreState()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        SetTamisage(tamisage)
    End Sub

    ''' <summary>
    ''' Enter moves focus through fields 1 to 4 and then to the validate button, with one handler
    ''' for each field.
    ''' </summary>
    Private Sub TxtTamisage1KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtTamisage1.KeyDown
        If e.Key = Key.Enter Then
            txtTamisage2.Focus()
        End If
    End Sub

    Private Sub TxtTamisage2KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtTamisage2.KeyDown
        If e.Key = Key.Enter Then
            txtTamisage3.Focus()
        End If
    End Sub

    Private Sub TxtTamisage3KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtTamisage3.KeyDown
        If e.Key = Key.Enter Then
            txtTamisage4.Focus()
        End If
    End Sub

    Private Sub TxtTamisage4KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtTamisage4.KeyDown
        If e.Key = Key.Enter Then
            Me.ucBandeauButtons.btnValider.Focus()
        End If
    End Sub


End Class
