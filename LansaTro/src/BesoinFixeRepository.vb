''' <summary>
''' Row of BESOIN_FIXE: a need given as a fixed value for a nutrient, production, race and level.
''' </summary>
<Table(Name:="BESOIN_FIXE")>
Public Class BesoinFixe
    <Column(IsPrimaryKey:=True)> Public Property Code_nutriment As Integer
    <Column(IsPrimaryKey:=True)> Public Property Code_production As Integer
    <Column(IsPrimaryKey:=True)> Public Property Code_race As Integer
    <Column(IsPrimaryKey:=True)> Public Property Code_niveau As Integer
    <Column()> Public Property Valeur As Single
End Class

Public Class BesoinFixeRepository
    ''' <summary>The fixed need of the nutrient for the production, race and level; 0 when none is given.</summary>
    Public Shared Function GetBesoin(codeNutriment As Integer, codeProduction As Integer, codeRace As Integer, codeNiveau As Integer) As Single
        Try
            Return (From b In db.GetTable(Of BesoinFixe)()
                    Where b.Code_nutriment = codeNutriment And b.Code_production = codeProduction And b.Code_race = codeRace And b.Code_niveau = codeNiveau
                    Select b.Valeur).FirstOrDefault
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return 0
        End Try
    End Function
End Class
