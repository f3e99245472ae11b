' Keeps the current epuisette's average parameters in step with its per-animal table. The list
' passed in is stored on EpuisetteEnCours, then six parameters are looked up by code in
' ListeParametres, and each is given the rounded mean of the matching animal column. A parameter
' whose mean is non-zero is locked for editing. When the table is empty or Nothing, all six are
' unlocked again and keep their last values.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports LansaTro.Declarations

Partial Public Class EpuisetteViewModel

#Region "Methodes"


    ''' <summary>
    ''' Receives the grid's current rows. The same list instance becomes the epuisette's table, so
    ''' later changes to its items are seen through both.
    ''' </summary>
    Public Sub SetListeDonneesAnimal(donnees As List(Of DonneeAnimalEpuisette))
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        EpuisetteEnCours.ListeTableauEpuisette = donnees 'A chaque fois qu’un changement est fait dans le DataGrid, on met à jour la liste contenue dans l’objet Epuisette

        'Dans les parametres, on met à jour les valeurs moyennes
        Dim itemEntreeParam = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = CodesParametres.PoidsEntree Select par).SingleOrDefault
        ' Each lookup yields Nothing when no parameter has the code, and SingleOrDefault throws if
        ' two parameters share one.
        Dim itemSortieParam = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = CodesParametres.PoidsVifVente Select par).SingleOrDefault
        Dim itemCarcasseParam = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = CodesParametres.PoidsCarcasseObjectif Select par).SingleOrDefault
        Dim itemRendementParam = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = CodesParametres.RendementCarcasse Select par).SingleOrDefault
        Dim itemDureeParam = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = CodesParametres.DureeDePresence Select par).SingleOrDefault
        Dim itemGMQParam = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = CodesParametres.GMQ Select par).SingleOrDefault

        ' Testing the stored list is the same as testing donnees, which was just assigned. The
        ' non-empty check matters because Average throws on an empty sequence.
        If Not IsNothing(EpuisetteEnCours.ListeTableauEpuisette) AndAlso EpuisetteEnCours.ListeTableauEpuisette.Count > 0 Then

            ' Math.Round uses banker's rounding, so entry weights 250 and 251 average 250.5 and
            ' are stored as 250. EstEnabled becomes True only when the rounded mean is 0, so the
            ' field stays editable while the column holds no weights.
            If Not IsNothing(itemEntreeParam) Then itemEntreeParam.Valeur = Math.Round(Val(donnees.Average(Function(poids) poids.Poids_debut))) : itemEntreeParam.EstEnabled = Val(itemEntreeParam.Valeur) = 0
            If Not IsNothing(itemSortieParam) Then itemSortieParam.Valeur = Math.Round(Val(donnees.Average(Function(poids) poids.Poids_vente))) : itemSortieParam.EstEnabled = Val(itemSortieParam.Valeur) = 0
            If Not IsNothing(itemCarcasseParam) Then itemCarcasseParam.Valeur = Math.Round(Val(donnees.Average(Function(poids) poids.Poids_carcasse))) : itemCarcasseParam.EstEnabled = Val(itemCarcasseParam.Valeur) = 0
            ' Only the yield keeps one decimal: a mean of 56.74 is stored as 56.7.
            If Not IsNothing(itemRendementParam) Then itemRendementParam.Valeur = Math.Round(Val(donnees.Average(Function(poids) poids.Rendement)), 1) : itemRendementParam.EstEnabled = Val(itemRendementParam.Valeur) = 0
            If Not IsNothing(itemDureeParam) Then itemDureeParam.Valeur = Math.Round(Val(donnees.Average(Function(poids) poids.Duree_presence))) : itemDureeParam.EstEnabled = Val(itemDureeParam.Valeur) = 0
            If Not IsNothing(itemGMQParam) Then itemGMQParam.Valeur = Math.Round(Val(donnees.Average(Function(poids) poids.GMQ))) : itemGMQParam.EstEnabled = Val(itemGMQParam.Valeur) = 0

        Else   'Si on enlevele dernier animal manuellement, on remet a present au autres parametres

            ' Values computed earlier are left in place; only editing is restored.
            If Not IsNothing(itemEntreeParam) Then itemEntreeParam.EstEnabled = True
            If Not IsNothing(itemSortieParam) Then itemSortieParam.EstEnabled = True
            If Not IsNothing(itemCarcasseParam) Then itemCarcasseParam.EstEnabled = True
            If Not IsNothing(itemRendementParam) Then itemRendementParam.EstEnabled = True
            If Not IsNothing(itemDureeParam) Then itemDureeParam.EstEnabled = True
            If Not IsNothing(itemGMQParam) Then itemGMQParam.EstEnabled = True
        End If
    End Sub
#End Region

End Class
