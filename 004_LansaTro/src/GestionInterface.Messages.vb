''' <summary>
''' Messages the markup binds by a key Form_control, e.g. ListeProduitsJalvelio_txtListeVide: the
''' control's name without its lower-case prefix, its words split ("Liste vide"), translated.
''' </summary>
Partial Public Class GestionInterface
    Public Shared ReadOnly MessagesTraduits As New RepertoireParNom(AddressOf TexteDuMessage)

    Private Shared Function TexteDuMessage(ByVal cle As String) As Object
        Dim nom As String = cle.Substring(cle.LastIndexOf("_") + 1).TrimStart("abcdefghijklmnopqrstuvwxyz".ToCharArray)
        Dim texte As String = Left(nom, 1) & LCase(Text.RegularExpressions.Regex.Replace(Mid(nom, 2), "([A-Z])", " $1"))
        Return TraitementChaines.Traduire(texte)
    End Function
End Class
