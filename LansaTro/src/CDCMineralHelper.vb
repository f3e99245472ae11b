' Sets the shared CODE_MODULE_MINERAL value: 8 or 7 when Icownic is set, depending on
' EstGestionMineralCarteEmpilementActive, and 1 otherwise.
Imports LansaTro.DAO

Public Class CDCMineralHelper

    Shared Sub SetModuleRegional()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            If ModuleRegionalViewModel.EstGestionMineralCarteEmpilementActive() Then
                CODE_MODULE_MINERAL = 8
            Else
                CODE_MODULE_MINERAL = 7
            End If
        Else
            CODE_MODULE_MINERAL = 1
        End If

    End Sub

End Class
