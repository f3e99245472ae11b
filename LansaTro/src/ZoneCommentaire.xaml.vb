''' <summary>
''' Comment zone of the ration screen for one page of the print model: what is typed goes into a
''' comment of the ration (its block number is the page), saved with the ration.
''' </summary>
Public Class ZoneCommentaire

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Init(ByVal ration As Ration, ByVal noBloc As Integer, ByVal modele As Modele)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        lblTitre.Text = TraitementChaines.Traduire("Commentaire", False, False, "") & " " & (noBloc + 1) & " - " & modele.Nom
        Dim commentaire As New CommentaireCalcul With {.No_bloc = noBloc, .Texte_commentaire = ""}
        If IsNothing(ration.ListeCommentaires) Then ration.ListeCommentaires = New List(Of CommentaireCalcul)
        ration.ListeCommentaires.Add(commentaire)
        Me.DataContext = commentaire
    End Sub

End Class
