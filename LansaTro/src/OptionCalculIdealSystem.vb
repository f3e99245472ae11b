''' <summary>
''' Implements IOptionCalcul with fixed answers: IdealSystem is True, the logo is printed and the
''' comparison scale is 98. The PP value comes from LaitUFL alone, and the coverage method is always
''' UFL_MAT. Each method logs its own name before returning.
''' </summary>
Public Class OptionCalculIdealSystem
   Implements IOptionCalcul

   Public Function IdealSystem() As Boolean? Implements IOptionCalcul.IdealSystem
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())

       Dim id As New Nullable(Of Boolean)(True)

       Return id
   End Function

   Public Function ImprimerLogo() As Boolean Implements IOptionCalcul.ImprimerLogo
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
       Return True
   End Function

   Public Function RenvoieEchelleComparaison() As Integer Implements IOptionCalcul.RenvoieEchelleComparaison
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
       Return 98
   End Function

   Public Function RenvoieValeurPP(listeIndicateursCalcul As IndicateursCalcul) As Single? Implements IOptionCalcul.RenvoieValeurPP
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
       ' Only LaitUFL counts here, whereas OptionCalculStandard takes the minimum of three values.
       ' A Nothing argument would raise a NullReferenceException.
       Return New Nullable(Of Single)(listeIndicateursCalcul.LaitUFL)
   End Function

   Public Function RenvoieMethodeCalcul(quel_besoin As Integer?) As Declarations.OptionCouverture Implements IOptionCalcul.RenvoieMethodeCalcul
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())

       ' quel_besoin is ignored, so every requested need maps to UFL_MAT.
       Return Declarations.OptionCouverture.UFL_MAT

   End Function

End Class
