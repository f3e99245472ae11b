''' <summary>
''' Messages the markup binds by a key Form_control, e.g. ListeProduitsJalvelio_txtListeVide: the
''' control's name without its lower-case prefix, read as words ("Liste vide"), translated.
''' </summary>
Partial Public Class GestionInterface
    Public Shared ReadOnly MessagesTraduits As New RepertoireParNom(Function(cle) TraitementChaines.Traduire(RepertoireParNom.Libelle(
        cle.Substring(cle.LastIndexOf("_") + 1).TrimStart("abcdefghijklmnopqrstuvwxyz".ToCharArray))))
End Class
