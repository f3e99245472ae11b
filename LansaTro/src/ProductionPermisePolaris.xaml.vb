' A WPF user control shows one production value of the current ration, with a picto, and lets the
' user edit that value in txtPL. Rafraichit stores the ration and binds a fresh
' ProductionPermiseIcownicView as DataContext. Both KeyUp and TextChanged run ChangerPL, which
' filters the text, compares it with the ration's stored value from RenvoieValeurCritere, writes
' it through RecalculPL, and can raise PLChanged. The Changement flag stops ChangerPL from
' re-entering when it rewrites txtPL itself. RenvoieCritere and RenvoieValeurCritere both choose
' their source from the same two groups of Code_production values.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class ProductionPermiseIcownic

#Region " Declarations "

    ''' <summary>
    ''' Ration set by Rafraichit; until then ChangerPL and RecalculPL return at once.
    ''' </summary>
    Dim rationEnCours As Ration
    ''' <summary>
    ''' Re-entry guard for ChangerPL, True only while a pass is rewriting txtPL.
    ''' </summary>
    Dim Changement As Boolean = False

#End Region

#Region " Evenements "
    ''' <summary>
    ''' Raised with txtPL as sender once a new value has been written through RecalculPL.
    ''' </summary>
    Public Event PLChanged(sender As Object, e As RoutedEventArgs)
#End Region

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Must be called before editing is useful, since all the other methods read rationEnCours from
    ''' here.
    ''' </summary>
    Public Sub Rafraichit(_rationEnCours As Ration)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        rationEnCours = _rationEnCours

        Dim vueProductionPermise As New ProductionPermiseIcownicView

        vueProductionPermise.Rafraichit(rationEnCours, Nothing) 'On indique Nothing puisqu'on ne traite pas le Critère
        imgPicto.Source = FunctionsApplication.LoadImageFromFile(vueProductionPermise.ImageSource)
        Me.DataContext = vueProductionPermise

    End Sub

    Private Sub TxtPLKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtPL.KeyUp

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ChangerPL()

    End Sub

    Private Sub TxtPLTextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtPL.TextChanged

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ChangerPL()

    End Sub

    ''' <summary>
    ''' Filters, reformats and commits the typed value, then notifies listeners.
    ''' </summary>
    Private Sub ChangerPL()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If IsNothing(rationEnCours) Then Exit Sub
        If IsNothing(rationEnCours.CriteresViewModel) Then Exit Sub
        If IsNothing(rationEnCours.CriteresViewModel.criteresProduction) Then Exit Sub

        Dim msgBoxDisplayed As Boolean = True

        ' The null checks sit before this guard, so an early exit there never leaves Changement
        ' set to True.
        If Changement = True Then Exit Sub

        ' Set before txtPL.Text is changed below, so the TextChanged raised by that change returns
        ' at the guard above; each exit after this point resets it to False.
        Changement = True

        '*******************************************************************************
        Dim ListeCaracteresAutorises() As String = {"1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "."}
        Dim Nouveau As String = txtPL.Text
        Dim Lucien As String
        Dim CurseurBis As Integer = txtPL.SelectionStart
        Dim Curseur As Integer
        Dim PLrationEnCours As Single
        '*******************************************************************************

        For i As Integer = 0 To txtPL.Text.Length - 1
            ' Each character is tested on its own; Replace then removes every copy of a rejected
            ' character from Nouveau.
            Lucien = txtPL.Text.Substring(i, 1)
            If Not ListeCaracteresAutorises.Contains(Lucien) Then
                Nouveau = Nouveau.Replace(Lucien, String.Empty)
                ' Only marks that something was removed, so the caret moves back one place however
                ' many characters went. Example: "1a2" with the caret at 3 becomes "12" with the
                ' caret at 2.
                Curseur = 1
            End If
        Next

        If Nouveau <> txtPL.Text Then
            txtPL.Text = Nouveau
            txtPL.[Select](Math.Max(0, CurseurBis - Curseur), 0)
        End If

        ' Stored value for this production type; it is 0 when Code_production is in neither group.
        PLrationEnCours = RenvoieValeurCritere()

        '*******************************************************************************
        'Champs numérique
        '*******************************************************************************
        If Not IsNumeric(txtPL.Text) Then
            Changement = False
            Exit Sub
        Else
            ' An unchanged value needs no write and no event.
            If Single.Parse(txtPL.Text) = PLrationEnCours Then
                Changement = False
                Exit Sub
            Else
                '*******************************************************************************
                'Evite que la zone de saisie ne ce vide quand on met un '.'
                '*******************************************************************************
                If Not Right(txtPL.Text, 1) = "." And txtPL.Text <> "" Then
                    ' Normalises the number, e.g. "007" gives "7" and "12.34" gives "12.3". Text
                    ' that ends in "." such as "12." skips this, so the point just typed is kept.
                    txtPL.Text = Format(Val(Nouveau), "##0.#")
                    txtPL.[Select](Math.Max(0, CurseurBis - Curseur), 0)
                    txtPL.UpdateLayout()
                End If
                '*******************************************************************************

                txtPL.[Select](Math.Max((CurseurBis - Curseur), 0), 0)

                '*******************************************************************************
                'rustine
                '*******************************************************************************
                If IsNothing(rationEnCours) OrElse IsNothing(rationEnCours.CriteresViewModel) OrElse IsNothing(rationEnCours.CriteresViewModel.criteresProduction) Then
                    Changement = False
                    Exit Sub
                End If
                '*******************************************************************************

                '*******************************************************************************
                If Not IsNothing(PLrationEnCours) Then
                    If IsNumeric(txtPL.Text) OrElse txtPL.Text = "" Then
                        If txtPL.Text <> "" Then

                            If PLrationEnCours = Val(txtPL.Text) Then
                                msgBoxDisplayed = False 'batch twice
                            End If

                            RecalculPL()

                        Else
                            msgBoxDisplayed = False 'batch twice
                        End If
                        ' Still True only when non-empty text was committed and Val gave a
                        ' different number from the stored one.
                        If msgBoxDisplayed = True Then
                            RaiseEvent PLChanged(txtPL, New RoutedEventArgs)
                        End If
                    End If
                End If
                Changement = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Losing focus commits the current text even when no key event did.
    ''' </summary>
    Private Sub txtPL_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtPL.LostFocus
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        RecalculPL()

    End Sub

    ''' <summary>
    ''' Writes the typed value into the criterion from RenvoieCritere and, when a fattening period
    ''' is present, into its chosen period's GMQ.
    ''' </summary>
    Private Sub RecalculPL()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        If IsNothing(rationEnCours) Then Exit Sub

        Dim calcCri As CalculCritere = RenvoieCritere()

        If IsNumeric(txtPL.Text) Then
            calcCri.Valeur = Single.Parse(txtPL.Text)

            'Récupération du GMQ pour backward
            If Not IsNothing(rationEnCours.PeriodeEngraissementViewModel) AndAlso Not IsNothing(rationEnCours.PeriodeEngraissementViewModel.Donnees) Then
                ' CInt rounds to the nearest whole number, ties to even, so 12.5 gives 12 and 13.5
                ' gives 14.
                rationEnCours.PeriodeEngraissementViewModel.Donnees.PeriodeChoisi.GMQ = CInt(Single.Parse(txtPL.Text))
            End If

        Else
            ' Empty text is taken as no entry and gives no message.
            If txtPL.Text <> "" Then
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("La valeur doit être numérique !"))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the criterion that receives the typed value. For a code in neither group it returns
    ''' the new, unlinked CalculCritere created below.
    ''' </summary>
    Public Function RenvoieCritere() As CalculCritere

        ' This default survives only when Code_production matches neither group.
        Dim res As New CalculCritere
        '*******************************************************************************
        If rationEnCours.Code_production = 2 OrElse rationEnCours.Code_production = 3 OrElse rationEnCours.Code_production = 4 OrElse rationEnCours.Code_production = 6 OrElse rationEnCours.Code_production = 7 OrElse rationEnCours.Code_production = 8 OrElse rationEnCours.Code_production = 53 OrElse rationEnCours.Code_production = 10 OrElse rationEnCours.Code_production = 11 OrElse rationEnCours.Code_production = 12 OrElse rationEnCours.Code_production = 56 OrElse rationEnCours.Code_production = 51 Then
            'PL
            res = rationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(crec) crec.Code_critere = CalculCritere.eCodeCritere.Production_Permise_PL).Select(Function(crec) crec).SingleOrDefault

            ' Within the first group, the GMQ criterion is used when no Production_Permise_PL
            ' criterion exists. If both are missing, Nothing is returned.
            If IsNothing(res) Then
                res = rationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(crec) crec.Code_critere = CodesCriteres.GMQ).Select(Function(crec) crec).SingleOrDefault
            End If


        ElseIf rationEnCours.Code_production = 28 OrElse rationEnCours.Code_production = 26 OrElse rationEnCours.Code_production = 24 OrElse rationEnCours.Code_production = 52 OrElse rationEnCours.Code_production = 20 OrElse rationEnCours.Code_production = 22 Then
            'GMQ en Prod

            res = rationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(crec) crec.Code_critere = CalculCritere.eCodeCritere.Production_Permise_GMQ).Select(Function(crec) crec).SingleOrDefault

        End If

        Return res

    End Function

    ''' <summary>
    ''' Reads the reference value from criteresProduction: PLRationDeBase for the first code group
    ''' and GMQ for the second.
    ''' </summary>
    Public Function RenvoieValeurCritere() As Single

        Dim res As Single
        '*******************************************************************************
        If rationEnCours.Code_production = 2 OrElse rationEnCours.Code_production = 3 OrElse rationEnCours.Code_production = 4 OrElse rationEnCours.Code_production = 6 OrElse rationEnCours.Code_production = 7 OrElse rationEnCours.Code_production = 8 OrElse rationEnCours.Code_production = 53 OrElse rationEnCours.Code_production = 10 OrElse rationEnCours.Code_production = 11 OrElse rationEnCours.Code_production = 12 OrElse rationEnCours.Code_production = 56 OrElse rationEnCours.Code_production = 51 Then
            'PL
            res = rationEnCours.CriteresViewModel.criteresProduction.PLRationDeBase

        ElseIf rationEnCours.Code_production = 28 OrElse rationEnCours.Code_production = 26 OrElse rationEnCours.Code_production = 24 OrElse rationEnCours.Code_production = 52 OrElse rationEnCours.Code_production = 20 OrElse rationEnCours.Code_production = 22 Then
            'GMQ en Prod
            res = rationEnCours.CriteresViewModel.criteresProduction.GMQ


        End If

        ' Stays at the Single default of 0 for a code in neither group.
        Return res

    End Function

End Class
