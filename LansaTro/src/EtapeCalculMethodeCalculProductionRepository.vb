Public Class EtapeCalculMethodeCalculProductionRepository

    ''' <summary>
    ''' The steps of a production for a calculation method and a ration type, in step order. Each
    ''' step is a copy, so every ration fills its own steps.
    ''' </summary>
    Public Shared Function ChargeListeEtapesCalcul(codeProduction As Integer, codeMethodeCalcul As Integer, codeTypeRation As Integer) As List(Of EtapeCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return (From lien In db.GetTable(Of EtapeCalculMethodeCalculProduction)(), et In db.EtapeCalcul
                Where lien.Code_etape_calcul = et.Code_etape_calcul And lien.Code_production = codeProduction _
                  And lien.Code_methode_calcul = codeMethodeCalcul And lien.Code_type_ration = codeTypeRation
                Order By et.Numero
                Select et).ToList().Select(Function(et) CType(et.Clone(), EtapeCalcul)).ToList()
    End Function

End Class
