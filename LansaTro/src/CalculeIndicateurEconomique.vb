' Declares an empty class with only a parameterless constructor, no state and no computation.
Imports LansaTro.WcfServiceIxnotecTest

Public Class CalculeIndicateurEconomique


#Region "Propriétés"
#End Region

#Region "Constructeur"
  Public Sub New()

  End Sub
#End Region
End Class
