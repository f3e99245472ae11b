' A WPF page that lets the user edit an equation, checks it and then either stores it in the
' database or hands it back to the calling page. Init must run after construction: it records the
' context (parent page, production, nutrient, satisfaction state, calculation option and phase),
' fills the header and loads the expressions allowed for the equation type. Double-clicking an
' expression appends its name to the equation text. Validation normalises the text and checks its
' syntax and then its terms. If the text changed, types 2 and 3 replace database rows and types 4
' and 5 pass it to the parent page.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Automation
Imports System.Data.Linq.SqlClient

Partial Public Class EquationValidation
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Holds the normalised text from the last validation, which is compared with EquationSource to
    ''' decide whether anything is written.
    ''' </summary>
    Private EquationEnCours As String
    Private EquationSource As String
    ''' <summary>
    ''' Declared as Object, so ChargerListeValeurs and SetEquation are resolved late-bound at run
    ''' time, and the caller must expose whichever ones its equation type uses.
    ''' </summary>
    Private ParentPage As Object
    Private productionEnCours As Production
    Private nutrimentEnCours As Nutriment
    Private optionCalulEnCours As Integer
    Private phaseEnCours As Phase
    ''' <summary>
    ''' Defaults to -1, which ChargerEnTetePage shows as "Equation"; type 3 equations also use it as
    ''' a row key.
    ''' </summary>
    Private codeEtatSatisfaction As Integer 'BO ou MO voit
    ''' <summary>
    ''' Selects both the expression list and the save branch: 2 for mineral rows, 3 for oligo rows,
    ''' 4 and 5 for handing back to the parent.
    ''' </summary>
    Private typeEquation As Integer
    Private listeElement As List(Of String)
    Private listeElementParam As List(Of String)
    Private listeExpression As List(Of VariableEquationTypeEquation)
    Private nbElement As Integer

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        'Traduire le formulaire
        GestionApplication.TraduireForm(Me)

        'Init boutons
        ucBandeauButtons.InitValiderFermer()

        ' ToList runs the query at once and fills the shared list with every expression row for
        ' the current application code.
        Declarations.ListeExpressions = (From eq In Declarations.db.VariableEquationTypeEquation
                                     Where eq.Code_application_jalvelio = Declarations.GestionInterfaces.ApplicationJalveLio.Code_application
                                     Select eq).ToList

    End Sub


    ''' <summary>
    ''' Production and nutrim are optional only when a header is given, because an empty header
    ''' reads their names.
    ''' </summary>
    Public Sub Init(page As Object, eq As String, codeTypeEquation As Integer, Optional production As Production = Nothing, Optional nutrim As Nutriment = Nothing, Optional etatSatisf As Integer = -1, Optional optionCal As Integer = -1, Optional header As String = "", Optional phase As Phase = Nothing)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ParentPage = page
        EquationSource = eq
        EquationEnCours = EquationSource
        productionEnCours = production
        nutrimentEnCours = nutrim
        optionCalulEnCours = optionCal
        phaseEnCours = phase
        codeEtatSatisfaction = etatSatisf
        txtEquation.Text = EquationSource
        txtEquation.Focus()
        ' Must be set before ChargerExpressions, which loads its list by this type.
        typeEquation = codeTypeEquation
        ChargerExpressions()

        If header = "" Then
            Me.ChargerEnTetePage(productionEnCours.Nom, nutrimentEnCours, codeEtatSatisfaction)
        Else
            Me.txtEnTete.Text = header
        End If


        Me.txtExpression.Text = Traduire("Expressions disponibles")


    End Sub



    Private Sub ChargerExpressions()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        listeExpression = GestionEquations.ChargerlisteExpression(typeEquation)


        ' Translates each description in place on the loaded objects, so the list view displays
        ' translated text.
        For Each expression As VariableEquationTypeEquation In listeExpression
            expression.VariableEquationX.Description = Traduire(expression.VariableEquationX.Description)
        Next

        Me.lvExpression.ItemsSource = listeExpression
        Me.lvExpression.Visibility = Visibility.Visible

    End Sub

    Private Sub ChargerEnTetePage(production As String, nutriment As Nutriment, etat As String)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim libEtat As String = ""

        ' Maps the state code to a label, for example 3 gives "Optimum"; any other value leaves
        ' the label empty, so the header ends after the nutrient name.
        Select Case etat
            Case -1
                libEtat = Traduire("Equation")
            Case 1
                libEtat = Traduire("Carence")
            Case 2
                libEtat = Traduire("Subcarence")
            Case 3
                libEtat = Traduire("Optimum")
            Case 4
                libEtat = Traduire("Vigilance")
            Case 5
                libEtat = Traduire("Danger")
            Case 6
                libEtat = Traduire("Maxi danger")
        End Select

        ' The nutrient name is already a translation and is used as is, while the production name
        ' goes through Traduire.
        Me.txtEnTete.Text = Traduire("Production") & " : " & _
               Traduire(production) & " " & _
               Traduire("Nutriment") & " : " & nutriment.NomTraduction & " " & libEtat


    End Sub

    Private Sub BtnOkClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim equationSaisie As String
        Dim equationASauvegarder As String

        Try

            ' Uppercases and strips all spaces and line breaks, so " a + b" followed by a new line
            ' becomes "A+B" before any check.
            equationSaisie = UCase(Trim(Me.txtEquation.Text))
            equationSaisie = Replace(equationSaisie, " ", "")
            equationSaisie = Replace(equationSaisie, Chr(10), "")
            equationSaisie = Replace(equationSaisie, Chr(13), "")
            equationASauvegarder = equationSaisie

            ' An empty equation skips both checks, so clearing the box is accepted and saved as
            ' empty text when the source was not empty.
            If equationSaisie <> "" Then
                If Not GestionEquations.AnalyseSyntaxique(equationASauvegarder) Then
                    FunctionsApplication.MsgBox(Traduire("Expression syntaxiquement incorrecte !"))
                    Me.txtEquation.Focus()
                    Exit Sub
                End If

                ' The semantic check returns -1 only when every term is known; any other value
                ' rejects the text and keeps the window open.
                If GestionEquations.AnalyseSemantique(equationASauvegarder, typeEquation) <> -1 Then
                    FunctionsApplication.MsgBox(Traduire("Terme inconnu dans cette expression !"))
                    Me.txtEquation.Focus()
                    Exit Sub
                End If
            End If

            EquationEnCours = equationSaisie

            ' Compares against the raw original text, so a stored equation with lowercase letters
            ' or spaces counts as changed and is rewritten.
            If EquationEnCours <> EquationSource Then


                Select Case typeEquation
                    Case 2 'Equation mineraux
                        ' Removes existing rows for this production, nutrient, calculation option
                        ' and phase, submitting before the insert so only the new row remains;
                        ' phaseEnCours must be set.
                        Declarations.db.EquationBesoinMineral.DeleteAllOnSubmit(From eq As EquationBesoinMineral In Declarations.db.EquationBesoinMineral
                     Where eq.Code_production = productionEnCours.Code_production _
                 And eq.Code_nutriment = nutrimentEnCours.Code_nutriment _
                 And eq.Code_option_calcul_mineral = optionCalulEnCours _
                 And eq.Code_phase = phaseEnCours.Code_phase)

                        Declarations.db.SubmitChanges()

                        Dim eqMineraux As New EquationBesoinMineral
                        eqMineraux.Code_nutriment = nutrimentEnCours.Code_nutriment
                        eqMineraux.Code_option_calcul_mineral = optionCalulEnCours
                        eqMineraux.Code_production = productionEnCours.Code_production
                        eqMineraux.Code_type_equation = 2
                        eqMineraux.Equation = EquationEnCours
                        eqMineraux.Code_phase = phaseEnCours.Code_phase
                        eqMineraux.Statut = 1
                        Declarations.db.EquationBesoinMineral.InsertOnSubmit(eqMineraux)
                        Declarations.db.SubmitChanges()

                        ParentPage.ChargerListeValeurs()

                    Case 3 'Equation oligo
                        ' Oligo rows are keyed by production, nutrient and satisfaction state
                        ' only, with no phase or option.
                        Declarations.db.EquationBesoinOligo.DeleteAllOnSubmit(From eq As EquationBesoinOligo In Declarations.db.EquationBesoinOligo
                     Where eq.Code_production = productionEnCours.Code_production _
                 And eq.Code_nutriment = nutrimentEnCours.Code_nutriment _
                 And eq.Code_etat_satisfaction = codeEtatSatisfaction)

                        Declarations.db.SubmitChanges()

                        Dim eqOligo As New EquationBesoinOligo
                        eqOligo.Code_nutriment = nutrimentEnCours.Code_nutriment
                        eqOligo.Code_etat_satisfaction = codeEtatSatisfaction
                        eqOligo.Code_production = productionEnCours.Code_production
                        eqOligo.Code_type_equation = 3
                        eqOligo.Equation = EquationEnCours
                        eqOligo.Statut = 1
                        Declarations.db.EquationBesoinOligo.InsertOnSubmit(eqOligo)
                        Declarations.db.SubmitChanges()

                        ParentPage.ChargerListeValeurs()

                    ' These types write nothing here; the parent page receives the equation and
                    ' handles it.
                    Case 4, 5
                        ParentPage.SetEquation(EquationEnCours)

                End Select

            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Drops pending inserts and deletes so the shared data context does not carry them
            ' into a later SubmitChanges; the window still closes afterwards.
            GestionBase.DiscardInsertsAndDeletes()
        End Try

        ' Reached after saving and after an error, but not after a failed check, whose Exit Sub
        ' leaves the page open for correction.
        CType(Me.Parent, Window).Close()

    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Closing without saving still asks the parent to reload for types 2 and 3; types 4 and 5
        ' need nothing.
        Select Case typeEquation

            Case 2, 3
                ParentPage.ChargerListeValeurs()

            Case 4, 5
        End Select

        ' Assumes the page is hosted directly as the content of a Window.
        CType(Me.Parent, Window).Close()

    End Sub

    Private Sub LvExpressionMouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lvExpression.MouseDoubleClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If Not IsNothing(lvExpression.SelectedItem) Then
            Dim _selection As VariableEquationTypeEquation = lvExpression.SelectedItem
            ' Appends the name at the end of the text, not at the caret, and adds no operator or
            ' separator.
            Me.txtEquation.Text = Me.txtEquation.Text & _selection.VariableEquationX.Nom
        End If

    End Sub

End Class
