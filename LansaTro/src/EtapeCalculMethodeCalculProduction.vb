''' <summary>
''' Maps ETAPE_CALCUL_METHODE_CALCUL_PRODUCTION: a calculation step used by a production with a
''' calculation method and a ration type (0 where the ration type is not set).
''' </summary>
<Table(Name:="ETAPE_CALCUL_METHODE_CALCUL_PRODUCTION")>
Public Class EtapeCalculMethodeCalculProduction

    <Column(IsPrimaryKey:=True)>
    Public Property Code_etape_calcul As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_methode_calcul As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_production As Integer
    <Column(IsPrimaryKey:=True)>
    Public Property Code_type_ration As Integer

End Class
