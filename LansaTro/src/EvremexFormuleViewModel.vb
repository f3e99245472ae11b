Imports System.Data.Linq.SqlClient

Public Class EvremexFormuleViewModel

#Region "Méthodes"
    ''' <summary>
    ''' The Integer result is 0 when no formula has that name. SingleOrDefault throws if several
    ''' formulas share the name.
    ''' </summary>
    Public Shared Function RenvoieCodeFormule(mix1 As EvremexMix, mix2 As EvremexMix, mix3 As EvremexMix) As Integer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nomFormule = RenvoieNomFormule(mix1, mix2, mix3)
        Dim codeFormule = (From source In db.EvremexFormule Where source.Formule = nomFormule Select source.Code_evremex_formule).SingleOrDefault()
        Return codeFormule
    End Function

    ''' <summary>
    ''' The name always has exactly three codes. Missing mixes are dropped, the rest are sorted, and
    ''' 0 pads the end. Example: mixes 12, Nothing, 5 give "5-12-0".
    ''' </summary>
    Public Shared Function RenvoieNomFormule(mix1 As EvremexMix, mix2 As EvremexMix, mix3 As EvremexMix) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nomFormule = ""
        ' liste triée des codes
        Dim listeCodesMix As New List(Of Integer)
        Dim listeMix As EvremexMix() = {mix1, mix2, mix3}
        For Each mix In listeMix
            If Not IsNothing(mix) Then
                listeCodesMix.Add(mix.Code_evremex_mix)
            End If
        Next
        ' Sorting makes the same set of mixes produce the same name whatever the argument order.
        listeCodesMix.Sort()

        ' creation du nom
        For i As Integer = 0 To 2
            If listeCodesMix.Count - 1 >= i Then
                nomFormule += listeCodesMix(i) & "-"

            Else
                nomFormule += "0-"

            End If
        Next
        ' Removes the trailing dash, so "5-12-0-" becomes "5-12-0".
        nomFormule = Left(nomFormule, nomFormule.Length - 1) ' on enleve le dernier tiret

        Return nomFormule
    End Function

    ' Renvoie des listes d'entiers représentant les formules
    Public Shared Function GetListeElements() As List(Of List(Of Integer))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'récupère toutes les formules possibles
        'on utilise au max 3 mélanges pour réaliser une formule
        Dim listeFormules As List(Of EvremexFormule) = (From source In db.EvremexFormule Select source).ToList()

        'formatage des formules
        Return FormuleToList(listeFormules)

    End Function

    ''' <summary>
    ''' Distinct is needed because a formula can be linked to the workshop by several
    ''' EvremexModeEmploi rows.
    ''' </summary>
    Public Shared Function GetListeElements(codeAtelier As Integer) As List(Of List(Of Integer))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'récupère toutes les formules possibles d'un atelier donné
        'on utilise au max 3 mélanges pour réaliser une formule
        Dim listeFormules As List(Of EvremexFormule) = (From source In db.EvremexFormule, sourceAtelier In db.EvremexModeEmploi Where source.Code_evremex_formule = sourceAtelier.Code_evremex_formule And sourceAtelier.Code_atelier = codeAtelier Select source).Distinct().ToList()

        Return FormuleToList(listeFormules)
    End Function

    'renvoie la liste d'une formule sous forme d'entiers
    Private Shared Function FormuleToList(listeFormules As List(Of EvremexFormule)) As List(Of List(Of Integer))

        'formatage des formules
        Dim retour As New List(Of List(Of Integer))
        Dim stringSurDecoupe As String() ' tableau avec les mélanges séparés du nom de la formule

        ' This reverses RenvoieNomFormule: "5-12-0" becomes {5, 12}, and the padding zeros are
        ' dropped. Integer.Parse throws if any part of the name is not numeric.
        For Each formule In listeFormules
            stringSurDecoupe = formule.Formule.Split("-"c)
            'pour chaque formule, on stocke toutes les combinaisons de evremexes dans une liste, qu'on stock ds une autre liste
            Dim listeInterm As New List(Of Integer)
            'on enleve les 0 générés par le modèle de recipe
            For Each chaine As String In stringSurDecoupe
                Dim i = Integer.Parse(chaine)
                'on enlève les 0
                If i <> 0 Then
                    listeInterm.Add(i)
                End If
            Next
            'on ajoute la formule à la liste retour
            retour.Add(listeInterm)
        Next

        Return retour
    End Function
#End Region


    ''' <summary>The same from the mixes' codes, a code of Nothing standing for a missing mix.</summary>
    Public Shared Function RenvoieCodeFormule(codeMix1 As Integer?, codeMix2 As Integer?, codeMix3 As Integer?) As Integer
        Dim mixes = {codeMix1, codeMix2, codeMix3}.Select(Function(c) If(c.HasValue, New EvremexMix With {.Code_evremex_mix = c.Value}, Nothing)).ToArray()
        Return RenvoieCodeFormule(mixes(0), mixes(1), mixes(2))
    End Function

End Class
