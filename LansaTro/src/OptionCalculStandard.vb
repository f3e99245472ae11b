''' <summary>
''' Implements IOptionCalcul with fixed answers: IdealSystem is False, no logo is printed and the
''' comparison scale is 78. The PP value is the smallest of the three milk figures, and the coverage
''' method depends on the requested need. Each method logs its own name first.
''' </summary>
Public Class OptionCalculStandard
   Implements IOptionCalcul

   Public Function IdealSystem() As Boolean? Implements IOptionCalcul.IdealSystem
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
       Return New Nullable(Of Boolean)(False)
   End Function

   Public Function ImprimerLogo() As Boolean Implements IOptionCalcul.ImprimerLogo
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
       Return False
   End Function

   Public Function RenvoieEchelleComparaison() As Integer Implements IOptionCalcul.RenvoieEchelleComparaison
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
       Return 78
   End Function

   Public Function RenvoieValeurPP(listeIndicateursCalcul As IndicateursCalcul) As Single? Implements IOptionCalcul.RenvoieValeurPP
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
       ' For example, LaitUFL 30, LaitPDIE 25 and LaitPDIN 28 return 25, the most limiting of the
       ' three values.
       Return New Nullable(Of Single)(Math.Min(Math.Min(listeIndicateursCalcul.LaitUFL, listeIndicateursCalcul.LaitPDIE), listeIndicateursCalcul.LaitPDIN))
   End Function

   Public Function RenvoieMethodeCalcul(quel_besoin As Integer?) As Declarations.OptionCouverture Implements IOptionCalcul.RenvoieMethodeCalcul
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())

       ' Needs 1, 2 and 3 select distinct coverage pairs.
       Select Case quel_besoin
           Case 1
               Return Declarations.OptionCouverture.UFL_PDIN
           Case 2
               Return Declarations.OptionCouverture.UFL_PDIE
           Case 3
               Return Declarations.OptionCouverture.PDIN_PDIE
           ' 4 and any value other than 1 to 3 give UFL_PDIN, the same as need 1.
           Case Else '4 or anything else
               Return Declarations.OptionCouverture.UFL_PDIN
       End Select

   End Function

End Class
