' Code-behind for a WPF control that shows the permitted production for a ration and lets the user
' edit a PL value in txtPL. Rafraichit keeps the ration and binds a freshly built
' ProductionPermiseView. Key-up and text-changed both go through ChangerPL, which strips invalid
' characters, reformats the text, puts the caret back and raises PLChanged when the value differs
' from the ration's base PL. The Changement flag stops the nested TextChanged that ChangerPL's own
' text writes trigger. RecalculPL writes the parsed text into a criterion chosen by the ration's
' production code.
Imports System.Windows.Controls
Imports System.Windows

Partial Public Class ProductionPermise


    ''' <summary>
    ''' Last ration given to Rafraichit; while it is Nothing, ChangerPL never raises PLChanged and
    ''' RecalculPL writes into a throwaway criterion.
    ''' </summary>
    Private rationEnCours As Ration


    Public Event PLChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)


    Public Sub New()

        InitializeComponent()

    End Sub


    Public Sub Rafraichit(ByVal newRation As Ration, Optional ByVal comparaison As Boolean = False)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.rationEnCours = newRation

        ' A new view model is built on each refresh, so bindings move to a fresh object instead of
        ' updating the previous one.
        Dim productionPermiseViewModel As New ProductionPermiseView()
        productionPermiseViewModel.Rafraichit(newRation, comparaison)
        Me.DataContext = productionPermiseViewModel

    End Sub


#Region "Edition de PL"

    Private Sub TxtPLKeyUp(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles txtPL.KeyUp

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ChangerPL()

    End Sub


    Private Sub TxtPLTextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtPL.TextChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ChangerPL()

    End Sub


    ''' <summary>
    ''' Re-entry guard: ChangerPL sets txtPL.Text, which fires TextChanged and calls ChangerPL
    ''' again; the nested call returns at once. Every branch below clears it again.
    ''' </summary>
    Dim Changement As Boolean = False

    Private Sub ChangerPL()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim lResult As Boolean = True
        If Me.Changement Then
            Return
        Else
            Me.Changement = True
        End If

        Dim caraOK() As String = {"1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "."}
        Dim nouveauTexte As String = txtPL.Text
        Dim loMatch As String
        Dim lnPasCarPasse As Integer = txtPL.SelectionStart
        Dim lnDecalage As Integer
        ' Replace removes every occurrence of a bad character, but lnDecalage is only set to 1, so
        ' the caret moves back one place: "12a3" with the caret at 3 becomes "123" with the caret
        ' at 2.
        For i As Integer = 0 To txtPL.Text.Length - 1
            loMatch = txtPL.Text.Substring(i, 1)
            If Not caraOK.Contains(loMatch) Then
                nouveauTexte = nouveauTexte.Replace(loMatch, String.Empty)
                lnDecalage = 1
            End If
        Next

        ' Typing back the base ration's PL value skips reformatting and the event entirely.
        If Not IsNothing(Me.rationEnCours) AndAlso Not IsNothing(Me.rationEnCours.CriteresViewModel) AndAlso Not IsNothing(Me.rationEnCours.CriteresViewModel.criteresProduction) AndAlso Val(txtPL.Text) = Me.rationEnCours.CriteresViewModel.criteresProduction.PLRationDeBase Then

            ' récup de la veleur par defaut du pl de base et ignorer les modif

            Me.Changement = False

        Else

            ' A trailing "." is left alone so the user can keep typing decimals; otherwise the
            ' text is reformatted to one decimal, e.g. "12.34" becomes "12.3".
            If Right(txtPL.Text, 1) <> "." And txtPL.Text <> "" Then

                txtPL.Text = Format(Val(nouveauTexte), "##0.#")
                'C'est pour que le texte ne soit pas suivi d'un blanc
                txtPL.Select(Math.Max(0, lnPasCarPasse - lnDecalage), 0)
                txtPL.UpdateLayout()

            End If

            txtPL.Select(Math.Max(lnPasCarPasse - lnDecalage, 0), 0)

            If IsNothing(rationEnCours) OrElse IsNothing(rationEnCours.CriteresViewModel) OrElse IsNothing(rationEnCours.CriteresViewModel.criteresProduction) Then

                Me.Changement = False

            Else

                ' Only numeric or empty text goes on; empty text raises nothing.
                If Not IsNothing(rationEnCours.CriteresViewModel.criteresProduction.PLRationDeBase) AndAlso (IsNumeric(txtPL.Text) OrElse txtPL.Text = "") Then

                    If txtPL.Text <> "" Then
                        If rationEnCours.CriteresViewModel.criteresProduction.PLRationDeBase = Val(txtPL.Text) Then
                            lResult = False
                        End If
                        ' The criterion is updated before PLChanged is raised, so any handler of
                        ' the event sees the new value.
                        RecalculPL()
                    Else
                        lResult = False
                    End If

                    If lResult Then
                        RaiseEvent PLChanged(txtPL, New RoutedEventArgs())
                    End If

                End If
                Me.Changement = False

            End If

        End If

    End Sub


    ''' <summary>
    ''' Focus loss pushes the final text into the criterion, including after ChangerPL's early
    ''' branch for a base-equal value.
    ''' </summary>
    Private Sub txtPL_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles txtPL.LostFocus

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        RecalculPL()

    End Sub


    Private Sub RecalculPL()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim calculCritere As New CalculCritere

        ' For the listed production codes the target is the ration's criterion with code 21, else
        ' code 2; for other codes the value lands in the local CalculCritere and is discarded.
        If Not IsNothing(rationEnCours) AndAlso (rationEnCours.Code_production = 2 OrElse rationEnCours.Code_production = 3 OrElse rationEnCours.Code_production = 4 OrElse rationEnCours.Code_production = 6 OrElse rationEnCours.Code_production = 7 OrElse rationEnCours.Code_production = 8 OrElse rationEnCours.Code_production = 10 OrElse rationEnCours.Code_production = 11 OrElse rationEnCours.Code_production = 12 OrElse rationEnCours.Code_production = 56 OrElse rationEnCours.Code_production = 51) Then 'Diet - Refactoring éviter d'utiliser les resources a cause du lenteur 
            Dim calculCriterePL = (From crec In rationEnCours.CriteresViewModel.ListeCalculCritere Where crec.Code_critere = 21 Select crec).SingleOrDefault
            If IsNothing(calculCriterePL) Then
                calculCriterePL = (From crec In rationEnCours.CriteresViewModel.ListeCalculCritere Where crec.Code_critere = 2 Select crec).SingleOrDefault
            End If
            calculCritere = calculCriterePL
        End If

        ' Non-numeric, non-empty text shows a translated message; empty text changes nothing.
        If IsNumeric(txtPL.Text) Then
            calculCritere.Valeur = Single.Parse(txtPL.Text)
        Else
            If txtPL.Text <> "" Then
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("La valeur doit être numérique !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Else
            End If
        End If
    End Sub


#End Region




End Class
