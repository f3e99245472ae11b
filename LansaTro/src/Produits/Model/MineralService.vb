' Decides which mineral handling applies. RenvoieTypeMineral maps a product's optimisation flag
' and the global CODE_MODULE_MINERAL to a TypeMineral. RenvoieTypeMineralDisponible derives the
' type the running application offers from its application code and its regional module switches.
Namespace Produits.Model


   Public Class MineralService

      Public Shared Function RenvoieTypeMineral(mineralOptimisation As Boolean) As TypeMineral
         If mineralOptimisation = False Then
            Return TypeMineral.MineralProduit
         Else
            ' Only values 7, 8 and 1 select a specific type. Any other module code falls back to
            ' MineralProduit, as does a product without optimisation.
            Select Case CODE_MODULE_MINERAL
               Case 7
                  Return TypeMineral.MineralALaCarte
               Case 8
                  Return TypeMineral.EmpilementOptions
               Case 1
                  Return TypeMineral.Evremex
               Case Else
                  Return TypeMineral.MineralProduit
            End Select
         End If
      End Function

      Public Shared Function RenvoieTypeMineralDisponible() As TypeMineral
         EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

         Select Case GestionInterfaces.ApplicationJalveLio.Code_application
            Case 1
               If ModuleRegionalViewModel.EstEvreMexActive() = True Then
                  Return TypeMineral.Evremex
               Else
                  Return TypeMineral.Aucun
               End If
            Case 2
               ' Empilement is tested first, so EmpilementOptions wins when both card modules are
               ' active.
               If ModuleRegionalViewModel.EstGestionMineralCarteEmpilementActive = True Then
                  Return TypeMineral.EmpilementOptions
               ElseIf ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive = True Then
                  Return TypeMineral.MineralALaCarte
               Else
                  Return TypeMineral.Aucun
               End If

            Case Else
               Return TypeMineral.Aucun
         End Select

      End Function
   End Class
End Namespace
