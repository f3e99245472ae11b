''' <summary>
''' The indicators of a ration: those shown, those saved with the calculation and those of the
''' comparison screen.
''' </summary>
Public Class IndicateursViewModel
    Implements ICloneable

    Public Property ListeIndicateur As New List(Of IndicateurCalcul)
    Public Property ListeIndicateurASauvegarder As New List(Of IndicateurCalcul)
    Public Property ListeIndicateurComparaison As New List(Of IndicateurCalcul)

    ''' <summary>The milk price indicator (PrixDuLait) of the list when it holds one, else prixLitre as given.</summary>
    Public Function GetPrixLitre(prixLitre As Single?) As Single?
        Dim prix = ListeIndicateur.Where(Function(ind) ind.Code_indicateur = CodesIndicateurs.PrixDuLait).FirstOrDefault
        If IsNothing(prix) Then Return prixLitre
        Return prix.Valeur
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class
