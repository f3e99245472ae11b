' Data holder for one formula line, grouping the base, the formula, its mixes, nutrients, usage
' modes, product snapshot and presentation with a name and a code. It contains no logic.
' Presentation reads and writes the public _presentation property, so both names refer to the same
' value.
Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.Repository

Namespace Evremex
    Public Class EvremexLigne
        Public Property Base As Evremex.Model.Base
        Public Property Formule As Evremex.Model.Formule
        Public Property ListeMixes As List(Of Evremex.Model.Mix)
        Public Property ListeNutriments As List(Of Evremex.Model.Nutriment)
        Public Property ListeModeEmploie As List(Of Evremex.Model.ModeEmploi)
        Public Property Produit As ProduitSnapshot

        Public Property _presentation As Evremex.Model.Presentation
        Public Property Presentation() As Evremex.Model.Presentation
            Get
                Return _presentation
            End Get
            Set(ByVal value As Evremex.Model.Presentation)
                _presentation = value

            End Set
        End Property

        Public Property Nom As String
        Public Property Code_gescom() As String

    End Class

End Namespace
