' Checks and evaluates text formulas made of numbers, variable names, the operators + - * / ^,
' comparisons, the functions COS, SIN, TAN, EXP, LOG, SQR and ENT, and a three-part
' SI(condition;then;else). IsolePremierElement and SepareElements cut a formula into top-level
' tokens. IdentifieExpression then picks the operator to split on and returns its operands as
' strings. AnalyseSyntaxique and Evalue recurse on those operands until each is a single number or
' name. AnalyseSemantique separately checks that every name in a formula belongs to the expression
' list for a given equation type, and Evalue reports failures through the shared flag
' Declarations.ERREUR_EVAL rather than through its result.
Option Explicit On
Imports System.Reflection
Module GestionEquations
    ''' <summary>
    ''' Filters the shared Declarations.ListeExpressions on the equation type code and copies the
    ''' matches into a new list, so an unknown code gives an empty list.
    ''' </summary>
    Function ChargerlisteExpression(codeTypeEquation As Integer) As List(Of VariableEquationTypeEquation)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim ListeVariables = From varEq In Declarations.ListeExpressions Where varEq.Code_type_equation = codeTypeEquation Select varEq
        Dim listeExpressionsFiltrees As List(Of VariableEquationTypeEquation) = ListeVariables.ToList
        Return listeExpressionsFiltrees
    End Function
    ''' <summary>
    ''' Returns the zero-based index of the first name that is not allowed for the equation type,
    ''' counted within the names found by ExtraitTousLesParametres. Returns -1 when every name is
    ''' allowed or the formula has no names. For "A+2*B" where only A is allowed, the names are A
    ''' and B and the result is 1.
    ''' </summary>
    Function AnalyseSemantique(chaine As String, codeTypeEquation As Integer) As Integer
        Dim elt As List(Of String)
        Dim cptElement As Integer
        Dim erreurSemantique As Integer

        elt = ExtraitTousLesParametres(chaine)
        cptElement = 0
        erreurSemantique = -1
        ' Stops as soon as erreurSemantique leaves -1, so only the first rejected name is
        ' reported.
        While erreurSemantique = -1 And cptElement < elt.Count
            If Not EstUnElementAutorise(elt(cptElement), codeTypeEquation) Then
                erreurSemantique = cptElement
            End If
            cptElement += 1
        End While
        Return erreurSemantique
    End Function
    ''' <summary>
    ''' Compares the name with VariableEquationX.Nom of each expression of the type, ignoring case.
    ''' The list is reloaded on every call, so AnalyseSemantique filters the shared list once per
    ''' name.
    ''' </summary>
    Function EstUnElementAutorise(elt As String, codeTypeEquation As Integer) As Boolean
        Dim listeExpression As List(Of VariableEquationTypeEquation)
        listeExpression = ChargerlisteExpression(codeTypeEquation)
        Dim lelt As String
        Dim existe As Boolean
        Dim i As Integer

        lelt = UCase(elt)

        existe = False
        i = 0
        While Not existe And i < listeExpression.Count
            If UCase(listeExpression(i).VariableEquationX.Nom) = UCase(lelt) Then existe = True
            i += 1
        End While
        Return existe

    End Function
    ''' <summary>
    ''' Collects the variable names of a formula in order, duplicates included. It skips function
    ''' names (upper case, followed by a space or "("), operators, parentheses and ";", and drops
    ''' numeric terms. For "COS(X)+2*Y" it skips COS and "(", keeps X, skips ")" and "+", drops 2
    ''' and keeps Y.
    ''' </summary>
    Function ExtraitTousLesParametres(chaine As String) As List(Of String)
        Dim terme As String
        Dim ch As String
        Dim pos As Integer
        Dim leRet As New List(Of String)
        terme = ""
        ch = chaine

        While ch <> ""
            pos = CommenceParUneFonction(ch)
            If pos <> 0 Then
                ch = Mid(ch, pos + 1)
            Else

                ' The helpers return Integers, and any nonzero result counts as a match here.
                If EstUnOperateur(Left(ch, 1)) Or EstUneParenthese(Left(ch, 1)) Or (Left(ch, 1) = ";") Then
                    ch = Mid(ch, 2)
                Else
                    terme = ""
                    Dim carac = Left(ch, 1)
                    While ch <> "" And carac <> " " And EstUneParenthese(carac) = 0 And EstUnOperateur(carac) = 0 And carac <> ";"
                        terme = terme + carac
                        ch = Mid(ch, 2)
                        carac = Left(ch, 1)
                    End While
                    ' Val returns 0 for a name, so only terms with a nonzero Val, and the literal
                    ' "0", are treated as numbers and left out: "X" is kept, "2.5" is not.
                    If (Val(terme) = 0) And terme <> "0" Then
                        leRet.Add(terme)
                    End If
                    ' Drops the delimiter that ended the term; it is never a name, so no name is
                    ' lost.
                    ch = Mid(ch, 2)
                End If

            End If
        End While
        Return leRet
    End Function
    ''' <summary>
    ''' Removes one outer pair of parentheses in place, but only when the opening parenthesis at
    ''' position 1 closes at the last character. "(A+B)" becomes "A+B" and gives True. "(A)+(B)"
    ''' stays unchanged because the depth falls to zero at position 3, before the end. Unbalanced or
    ''' empty strings also give False. Callers loop on it to peel nested pairs.
    ''' </summary>
    Function SupprimeParentheses(ByRef chaine As String) As Boolean
        Dim parenthese As Integer
        Dim i As Integer
        Dim n As Integer
        parenthese = 0
        Dim leRet As Boolean

        n = Len(chaine)
        leRet = False
        i = 1

        If Left(chaine, 1) = "(" Then
            leRet = True

            While leRet And i <= n
                parenthese = parenthese + EstUneParenthese(Mid(chaine, i, 1))
                ' Depth zero before the last character means the first parenthesis closed early.
                ' At the last character i is incremented instead, which ends the loop.
                If i < n And parenthese = 0 Then
                    leRet = False
                Else
                    i += 1
                End If
            End While
            ' Covers strings whose depth never returns to zero, such as "((A)".
            If parenthese <> 0 Then leRet = False
        End If

        If leRet Then
            chaine = Mid(chaine, 2, n - 2)
        End If
        Return leRet
    End Function
    ''' <summary>
    ''' Returns the change in nesting depth a character causes, +1 for "(" and -1 for ")", so
    ''' callers can sum it over a string.
    ''' </summary>
    Function EstUneParenthese(carac As String) As Integer
        If carac = "(" Then
            Return 1
        Else
            If carac = ")" Then
                Return -1
            Else
                Return 0
            End If
        End If
    End Function
    ''' <summary>
    ''' Validates a formula by recursion. It uppercases the text, peels outer parentheses and lets
    ''' IdentifieExpression split it, then accepts it when the split succeeds and every part is
    ''' valid in turn. An empty string is accepted, which lets the unused condition and right
    ''' operand of a function call, or an empty SI condition, pass.
    ''' </summary>
    Function AnalyseSyntaxique(chaine As String)
        Dim Condition As String = ""
        Dim MembreDroit As String = ""
        Dim MembreGauche As String = ""
        Dim operateur As String = ""
        Dim res As Boolean


        chaine = UCase(chaine)
        ' Peels every enclosing pair, so "((A+B))" becomes "A+B" before splitting.
        While SupprimeParentheses(chaine)

        End While

        If chaine = "" Then
            Return True
        Else
            res = IdentifieExpression(chaine, operateur, Condition, MembreGauche, MembreDroit)
            If res Then
                If operateur = "EVAL" Then
                    Return True
                Else
                    ' And does not short-circuit, so all three parts are always checked. A
                    ' function call leaves the condition and right operand empty.
                    Return (AnalyseSyntaxique(Condition) And AnalyseSyntaxique(MembreGauche) And AnalyseSyntaxique(MembreDroit))
                End If

            Else
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' Splits a formula into an operator and operand strings, all passed back ByRef. A lone number
    ''' or name gives EVAL with the value in mg, and SI(...) gives SI with condition, mg and md from
    ''' IsoleElementsCondition. A function followed by one group gives the function name with the
    ''' group in mg, and otherwise the chosen binary operator gives mg and md. Returns False when
    ''' the formula cannot be tokenised or an operand is missing.
    ''' </summary>
    Function IdentifieExpression(ByRef chaine As String, ByRef operateur As String, ByRef condition As String, ByRef mg As String, ByRef md As String) As Boolean


        Dim res As Boolean

        res = True
        mg = "" : md = "" : condition = ""
        operateur = ""

        Dim Ch1 As String = chaine
        Dim n1 As Integer
        Dim n2 As Integer
        Dim priorite As Integer
        Dim i As Integer
        Dim ope As Integer
        Dim elements As New List(Of String)
        Dim nbElt As Integer
        ' SepareElements reports zero elements when any token cannot be isolated, which rejects
        ' the whole formula here.
        elements = SepareElements(Ch1, 0, nbElt, elements)
        If nbElt = 0 Then
            res = False
        Else
            If nbElt > 1 Then
                ' SI must be followed by exactly one element, its parenthesised argument list.
                ' Other functions count as calls only when the name and its argument make up the
                ' whole expression, so "COS(X)+1" goes to the operator search instead.
                If elements(0) = "SI" Or (EstUneFonction(elements(0)) And nbElt = 2) Then
                    If elements(0) = "SI" Then
                        operateur = "SI"
                        If nbElt <> 2 Then
                            res = False
                        Else
                            res = IsoleElementsCondition(elements(1), condition, mg, md)
                        End If
                    Else
                        operateur = elements(0)
                        mg = elements(1)
                    End If

                Else
                    ' Looks for the operator with the lowest precedence: comparisons 1, + and - 2,
                    ' * and / 3, ^ 4. Because the tests use >=, a later operator of the same level
                    ' replaces an earlier one, so "A-B-C" splits at the second "-" into mg "A-(B)"
                    ' and md "(C)" and is computed left to right. The loop ends at the first
                    ' comparison, so among comparisons the leftmost is chosen.
                    n1 = -1
                    priorite = 5
                    n2 = 0
                    While n2 < nbElt And priorite > 1
                        If elements(n2) = "^" And priorite >= 4 Then
                            n1 = n2
                            priorite = 4
                        Else
                            If (elements(n2) = "*" Or elements(n2) = "/") And priorite >= 3 Then
                                n1 = n2
                                priorite = 3
                            Else
                                If (elements(n2) = "+" Or elements(n2) = "-") And priorite >= 2 Then
                                    n1 = n2
                                    priorite = 2
                                Else
                                    If (elements(n2) = ">" Or elements(n2) = ">=" Or elements(n2) = "<" Or elements(n2) = "<=" Or elements(n2) = "=") And priorite >= 1 Then
                                        n1 = n2
                                        priorite = 1
                                    End If
                                End If
                            End If
                        End If
                        n2 += 1
                    End While
                    If n1 >= 0 Then
                        operateur = elements(n1)
                        If n1 > 0 Then
                            mg = elements(0)
                        Else
                            ' With the operator in first place, as in "-A", the left operand
                            ' becomes "0" so the expression reads 0-A.
                            mg = "0"
                        End If
                        ope = n1 - 1
                        ' Operands lose one outer pair and are wrapped again in parentheses unless
                        ' they are function names, so the group after a name is rebuilt as
                        ' "COS(X)". "A*B+C" gives mg "A*(B)" and md "(C)".
                        For i = 1 To ope
                            If EstUnOperateur(elements(i)) Then
                                mg = mg + elements(i)
                            Else

                                SupprimeParentheses(elements(i))
                                If EstUneFonction(elements(i)) Then
                                    mg = mg + elements(i)
                                Else
                                    mg = mg + "(" + elements(i) + ")"
                                End If
                            End If
                        Next i

                    End If
                    For i = n1 + 1 To nbElt - 1
                        If EstUnOperateur(elements(i)) Then
                            md = md + elements(i)
                        Else
                            SupprimeParentheses(elements(i))
                            If EstUneFonction(elements(i)) Then
                                md = md + elements(i)
                            Else
                                md = md + "(" + elements(i) + ")"
                            End If
                        End If
                    Next
                    ' When no operator was found, n1 stays -1 and mg stays empty, so juxtaposed
                    ' elements such as "A(B)" are rejected.
                    If md = "" Or mg = "" Then res = False
                End If
            Else
                ' A single element must be a number or a name; an operator or a bare function name
                ' is rejected.
                If EstUnOperateur(elements(0)) Or EstUneFonction(elements(0)) Then
                    res = False
                Else
                    ' Val reads a leading number, so "3X" has Val 3 but is not numeric and is
                    ' rejected. Anything with Val 0, names included, becomes an EVAL leaf.
                    If Val(elements(0)) <> 0 Then
                        If IsNumeric(elements(0)) Then
                            operateur = "EVAL"
                            mg = elements(0)
                        Else
                            res = False
                        End If
                    Else
                        operateur = "EVAL"
                        mg = elements(0)
                    End If
                End If

            End If

        End If
        Return res
    End Function
    ''' <summary>
    ''' Removes one outer pair, then splits the SI argument list at ";" signs that are not nested in
    ''' parentheses, into the condition, the then-branch mg and the else-branch md.
    ''' "(A&gt;0;1;SI(B;2;3))" gives condition "A&gt;0", mg "1" and md "SI(B;2;3)". Text after a
    ''' third top-level ";" is ignored. Both branches must be non-empty, but the condition may be
    ''' empty.
    ''' </summary>
    Function IsoleElementsCondition(chaine As String, ByRef condition As String, ByRef mg As String, ByRef md As String) As Boolean
        SupprimeParentheses(chaine)
        Dim caraLu As String
        Dim res As Boolean
        condition = "" : mg = "" : md = ""
        res = True
        Dim i As Integer
        Dim maxi As Integer
        Dim nbparenthese As Integer
        i = 1
        maxi = Len(chaine)
        ' The loop stops at a top-level ";" or past the end, where Mid returns an empty string.
        While (Mid(chaine, i, 1) <> ";" Or nbparenthese <> 0) And i <= maxi
            caraLu = Mid(chaine, i, 1)
            If caraLu = "(" Then
                nbparenthese += 1
            Else
                If caraLu = ")" Then
                    nbparenthese -= 1
                End If
            End If
            condition = condition + caraLu
            i += 1
        End While
        ' Steps over the ";" that ended the previous part and resets the depth for the next part.
        i += 1
        nbparenthese = 0
        While (Mid(chaine, i, 1) <> ";" Or nbparenthese <> 0) And i <= maxi
            caraLu = Mid(chaine, i, 1)
            If caraLu = "(" Then
                nbparenthese += 1
            Else
                If caraLu = ")" Then
                    nbparenthese -= 1
                End If
            End If
            mg = mg + caraLu
            i += 1
        End While
        i += 1
        nbparenthese = 0
        While (Mid(chaine, i, 1) <> ";" Or nbparenthese <> 0) And i <= maxi
            caraLu = Mid(chaine, i, 1)
            If caraLu = "(" Then
                nbparenthese += 1
            Else
                If caraLu = ")" Then
                    nbparenthese -= 1
                End If
            End If
            md = md + caraLu
            i += 1
        End While
        If md = "" Or mg = "" Then res = False
        Return res
    End Function
    ''' <summary>
    ''' Returns the length of the first token, not the token itself. It tries, in order, a function
    ''' name, a two-character comparison, a single operator, a parenthesised group and a name. 0
    ''' means no token, as with an unbalanced group or a leading space.
    ''' </summary>
    Function IsolePremierElement(chaine As String) As Integer
        'Cette fonction extrait le premier élément d'une formule
        'Il peut s'agir
        '-  d'une fonction (exemple : cos(3.14))
        '- d'un nombre
        '- d'une variable
        '- d'un opérateur entre deux éléments
        '

        'Variables locales
        Dim pos As Integer
        Dim nbPar As Integer
        Dim LonChaine As Integer
        Dim opeDouble As Boolean

        'On récupère la longueur de la chaine à analyser
        LonChaine = Len(chaine)

        'Cas 1 : chaine commence par une fonction (sin, cos... va- t- il falloir être standardiste en FR et en ANGLAIS ?)
        pos = CommenceParUneFonction(chaine)
        If pos <> 0 Then
            Return pos
        End If
        'si on avait une fonction on serait déjà sorti.

        'Cas 2 : Chaine commence par un opérateur double (il y en a que 2 ...)
        opeDouble = EstUnOperateur2(Left(chaine, 2))
        ' ">=" and "<=" are tested before single operators; otherwise ">" would be taken alone and
        ' "=" left as the next token.
        If opeDouble Then
            Return 2
        End If
        'si on est ici on n'avait pas d'opérateur double, on peut continuer

        'Cas 3 : la chaine commence par un opérateur simple. Si oui on le retourne
        pos = EstUnOperateur(Left(chaine, 1))
        If pos <> 0 Then
            Return 1
        End If
        'si on ici alors ce n'était pas opérateur simple. on continue l'analyse

        If Left(chaine, 1) = "(" Then
            'la chaine commence par une parenthese, on récupère l'élément entre parenthese
            pos = 2
            nbPar = 1 'on a une  paranthese à l'ouverture est à la fermeture
            While nbPar <> 0 And pos <= LonChaine
                'à chaque fois qu'on rencontre une parenthese ouvrante on incrèmente nbPar
                'à chaque fois qu'on rencontre une parenthese fermante on décrèmente nbPar
                'si nbPar est non nul on incrémente pos (pour aller voir si on trouve une autre parenthese)
                nbPar = nbPar + EstUneParenthese(Mid(chaine, pos, 1))
                If nbPar <> 0 Then
                    pos = pos + 1
                End If
            End While
            ' pos stops on the matching ")", so it equals the group length including both
            ' parentheses: "(A+B)*C" gives 5.
            If nbPar <> 0 Then
                Return 0
            Else
                Return pos
            End If
        End If

        If Left(chaine, 1) <> " " Then
            'la chaine commence par une variable. On récupère le nom de la variable. 
            'Le nom de variable est forcément suivi d'un espace, d'une parenthese ou d'un opérateur
            pos = 1

            ' Past the end Mid returns an empty string, and InStr finds an empty string at
            ' position 1. EstUnOperateur is therefore nonzero there too, and the scan ends.
            While EstUnOperateur((Mid(chaine, pos, 1))) = 0 And (Mid(chaine, pos, 1)) <> " " And (Mid(chaine, pos, 1)) <> "(" And (Mid(chaine, pos, 1)) <> ")" And pos <= LonChaine
                pos = pos + 1
            End While
            ' The scan stops on an operator, space, "(" or ")", so AB+C gives 2.
            Return pos - 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns the 1-based position of the text in the operator list, or 0, and callers treat any
    ''' nonzero value as true. Because InStr searches for a substring, a longer text such as "&gt;="
    ''' also matches.
    ''' </summary>
    Function EstUnOperateur(carac As String) As Integer
        Return InStr("<>=/*-+^", carac)
    End Function


    Function EstUnOperateur2(carac As String) As Boolean
        If carac = ">=" Or carac = "<=" Then
            Return True
        Else
            Return False
        End If


    End Function
    ''' <summary>
    ''' Unlike CommenceParUneFonction, this comparison ignores case, and it also accepts SI.
    ''' </summary>
    Function EstUneFonction(chaine As String) As Boolean

        Select Case UCase(chaine)
            Case "SI"
                Return True
            Case "COS"
                Return True
            Case "SIN"
                Return True
            Case "TAN"
                Return True
            Case "EXP"
                Return True
            Case "LOG"
                Return True
            Case "SQR"
                Return True
            Case "ENT"
                Return True
            Case Else
                Return False
        End Select
    End Function
    Function CommenceParUneFonction(chaine As String) As Integer
        'Cette fonction regarde si la chaine commence par une fonction
        'et retourne le nombre de caractères de la fonction
        'cad :
        '- 2 caractères si on a la fonction SI
        '- 3 caractères pour toutes les autres fonctions
        '
        '
        If Left(chaine, 2) = "SI" And (Mid(chaine, 3, 1) = " " Or Mid(chaine, 3, 1) = "(") Then
            Return 2
        End If
        Select Case Left(chaine, 3)
            Case "COS"
                GoTo f3
            Case "SIN"
                GoTo f3
            Case "TAN"
                GoTo f3
            Case "EXP"
                GoTo f3
            Case "LOG"
                GoTo f3
            Case "SQR"
                GoTo f3
            Case "ENT"
                GoTo f3
            Case Else
                Return 0
        End Select
' All seven three-letter names share this check on the fourth character. At the end of the string
' Mid returns an empty string, so a trailing bare name gives 0.
f3:
        If (Mid(chaine, 4, 1) = " " Or Mid(chaine, 4, 1) = "(") Then
            Return 3
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Recursively cuts the string into tokens with IsolePremierElement, appends them to resultat
    ''' and returns the same list. noPremElt counts the tokens taken so far, and nbElement ends as
    ''' the total. If any token cannot be isolated, the deepest call sets nbElement to 0 even though
    ''' earlier tokens stay in the list. "A+(B)" yields A, +, (B) and 3.
    ''' </summary>
    Function SepareElements(chaine As String, noPremElt As Integer, ByRef nbElement As Integer, resultat As List(Of String)) As List(Of String)
        Dim taille As Integer

        taille = IsolePremierElement(chaine)
        If taille = 0 Then
            nbElement = 0
            Return resultat
        End If

        resultat.Add(Left(chaine, taille))
        noPremElt = noPremElt + 1
        nbElement = noPremElt
        If Len(chaine) > taille Then
            resultat = SepareElements(Right(chaine, Len(chaine) - taille), noPremElt, nbElement, resultat)

        End If
        Return resultat
    End Function
    ''' <summary>
    ''' Converts a leaf to a number: first as a decimal with a dot (en-GB), then with a comma
    ''' (fr-FR). Only digits and a decimal point are allowed, so a sign or an exponent makes both
    ''' parses fail. Anything else is treated as the name of a property of variables and read
    ''' through FunctionsApplication.GetPropertyValue.
    ''' </summary>
    Function RenvoieValeurEvaluee(terme As String, variables As VariablesCalcul) As Single
        Dim leRet As Single
        If Not Single.TryParse(terme, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.CreateSpecificCulture("en-GB"), leRet) Then
            If Not Single.TryParse(terme, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.CreateSpecificCulture("fr-FR"), leRet) Then
                leRet = CSng(FunctionsApplication.GetPropertyValue(variables, terme))
            End If
        End If
        If IsNothing(leRet) Then
            leRet = 0
        End If

        Return leRet

    End Function
    ''' <summary>
    ''' Evaluates a formula with the same split as AnalyseSyntaxique but without uppercasing, so
    ''' function names and SI are recognised only in upper case. Each operand string is evaluated by
    ''' a recursive call. Errors set Declarations.ERREUR_EVAL and return 0. Once the flag is set
    ''' every later call returns 0 at once, and nothing in this module clears it.
    ''' </summary>
    Function Evalue(chaine As String, variables As VariablesCalcul) As Single
        'fonction récursive qui renvoie la valeur evaluee d'une equation
        Dim operateur As String = ""
        Dim mg As String = ""
        Dim md As String = ""
        Dim condition As String = ""

        Dim testDiv0 As Single

        If Declarations.ERREUR_EVAL Then
            Return 0
        End If

        While SupprimeParentheses(chaine)
            'On supprime toutes les couples de parentheses
        End While

        ' An empty operand evaluates to 0, so an empty SI condition selects the else branch.
        If chaine = "" Then
            Return 0
        Else


            If IdentifieExpression(chaine, operateur, condition, mg, md) Then
                Select Case operateur
                    Case "EVAL"
                        Return RenvoieValeurEvaluee(mg, variables)
                    Case "SI"
                        ' Any nonzero condition selects mg, and comparisons give -1 for true.
                        ' "SI(A>0;1;2)" with A = 3 returns 1.
                        If Evalue(condition, variables) <> 0 Then
                            Return Evalue(mg, variables)
                        Else
                            Return Evalue(md, variables)
                        End If
                    Case "SIN"
                        Return CSng(Math.Sin(Evalue(mg, variables)))
                    Case "COS"
                        Return CSng(Math.Cos(Evalue(mg, variables)))
                    Case "TAN"
                        Return CSng(Math.Tan(Evalue(mg, variables)))
                    Case "EXP"
                        Return CSng(Math.Exp(Evalue(mg, variables)))
                    Case "ENT"
                        Return CSng(Math.Floor(Evalue(mg, variables)))
                    Case "LOG"
                        testDiv0 = Evalue(mg, variables)
                        If testDiv0 > 0 Then
                            Return CSng(Math.Log(testDiv0))
                        Else
                            ' The logarithm of zero or a negative value is flagged as an error;
                            ' the Select then ends and 0 is returned.
                            Declarations.ERREUR_EVAL = True
                        End If
                    Case "SQR"
                        testDiv0 = Evalue(mg, variables)
                        If testDiv0 >= 0 Then
                            Return CSng(Math.Sqrt(testDiv0))
                        Else
                            Declarations.ERREUR_EVAL = True
                        End If
                    Case "+"
                        Return (Evalue(mg, variables) + Evalue(md, variables))
                    Case "-"
                        Return (Evalue(mg, variables) - Evalue(md, variables))
                    Case "/"
                        ' The divisor is evaluated first, and a zero divisor is flagged instead of
                        ' dividing.
                        testDiv0 = Evalue(md, variables)
                        If testDiv0 <> 0 Then
                            Return (Evalue(mg, variables) / testDiv0)
                        Else
                            Declarations.ERREUR_EVAL = True

                        End If
                    Case "*"
                        Return (Evalue(mg, variables) * Evalue(md, variables))
                    Case ">"
                        ' CInt of a Boolean gives -1 for True and 0 for False, so "2>1" evaluates
                        ' to -1.
                        Return CInt(Evalue(mg, variables) > Evalue(md, variables))
                    Case "<"
                        Return CInt(Evalue(mg, variables) < Evalue(md, variables))
                    Case ">="
                        Return CInt(Evalue(mg, variables) >= Evalue(md, variables))
                    Case "<="
                        Return CInt(Evalue(mg, variables) <= Evalue(md, variables))
                    Case "="
                        Return CInt(Evalue(mg, variables) = Evalue(md, variables))
                    Case "^"
                        ' Rejects a zero base with a zero or negative exponent: "0^2" gives 0,
                        ' while "0^0" and "0^-1" set the error flag. Both operands are evaluated
                        ' again for the power itself.
                        If Evalue(md, variables) > 0 Or Evalue(mg, variables) <> 0 Then
                            Return CSng(Math.Pow(Evalue(mg, variables), Evalue(md, variables)))
                        Else
                            Declarations.ERREUR_EVAL = True
                        End If
                End Select
            Else
                ' A formula that IdentifieExpression cannot split is an error as well.
                Declarations.ERREUR_EVAL = True
            End If
        End If
        ' Reached after any error branch, giving 0 as the result.
        Return 0
    End Function
End Module
