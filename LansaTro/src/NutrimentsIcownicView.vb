'-----------------------------------------
Public Class NutrimentsIcownicView

    ''' <summary>
    ''' Collapsed when the production code is 13 or when MSTI is zero, otherwise Visible.
    ''' </summary>
    Public Property Affiche As Windows.Visibility
    #Region "Glucides"
    Public Property MAT As String
    Public Property Amidon As String
    Public Property Cellulose As String
    #End Region
    ''' <summary>
    ''' Fills the three glucide strings by looking up each nutrient code in the list, so the order
    ''' of the list does not matter.
    ''' </summary>
    Sub Init(codeProduction As Integer, nutriments As List(Of NutrimentCalcul), MSTI As Single)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Code production
        Select Case codeProduction
            Case 13
                Me.Affiche = Windows.Visibility.Collapsed
            Case Else
                Me.Affiche = Windows.Visibility.Visible

        End Select
        ' This check comes after the Select, so a zero MSTI hides the view whatever the production
        ' code is.
        If MSTI = 0 Then Me.Affiche = Windows.Visibility.Collapsed
        ' SingleOrDefault gives Nothing when the code is absent, but throws if the list holds two
        ' entries with the same code.
        Dim nutriment = (From source In nutriments
                        Where source.Code_nutriment = BiblioNutrimentsEnum.Matieres_azotees_totales
                         Select source).SingleOrDefault


        ' A missing entry and a missing Valeur are treated alike and give an empty string, so the
        ' view shows a blank instead of zero.
        If IsNothing(nutriment) OrElse IsNothing(nutriment.Valeur) Then
            Me.MAT = ""
        Else
            Me.MAT = Arrondi(nutriment.Valeur)
        End If
        Dim nutriment1 = (From source In nutriments
                          Where source.Code_nutriment = BiblioNutrimentsEnum.Amidon
                          Select source).SingleOrDefault
        If IsNothing(nutriment1) OrElse IsNothing(nutriment1.Valeur) Then
            Me.Amidon = ""
        Else
            Me.Amidon = Arrondi(nutriment1.Valeur)
        End If
        Dim nutriment3 = (From source In nutriments
                          Where source.Code_nutriment = BiblioNutrimentsEnum.Cellulose
                          Select source).SingleOrDefault
        If IsNothing(nutriment3) OrElse IsNothing(nutriment3.Valeur) Then
            Me.Cellulose = ""
        Else
            Me.Cellulose = Arrondi(nutriment3.Valeur)
        End If
    End Sub
End Class
'----------------------------------
