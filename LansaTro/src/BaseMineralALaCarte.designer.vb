Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions

Partial Public Class BaseMineralALaCarte
    Inherits System.Data.Linq.DataContext

    Public Calcul As System.Data.Linq.Table(Of Calcul)
    Public EvremexCDC As System.Data.Linq.Table(Of EvremexCDC)
    Public EvremexCDCProduit As System.Data.Linq.Table(Of EvremexCDCProduit)
    Public EvremexCDCProduitNutriment As System.Data.Linq.Table(Of EvremexCDCProduitNutriment)
    Public EvremexCDCRegional As System.Data.Linq.Table(Of EvremexCDCRegional)
    Public EvremexCDCNutriment As System.Data.Linq.Table(Of EvremexCDCNutriment)
    Public EvremexCDCNutrimentRegional As System.Data.Linq.Table(Of EvremexCDCRegionalNutriment)
    Public EvremexCDCProductionRegional As System.Data.Linq.Table(Of EvremexCDCRegionalProduction)
    Public EvremexCDCRegionalProduitRegional As System.Data.Linq.Table(Of EvremexCDCRegionalProduitRegional)
    Public EvremexCDCNational As System.Data.Linq.Table(Of EvremexCDCNational)
    Public EvremexCDCNutrimentNational As System.Data.Linq.Table(Of EvremexCDCNationalNutriment)
    Public EvremexCDCProductionNational As System.Data.Linq.Table(Of EvremexCDCNationalProduction)
    Public EvremexConditionnement As System.Data.Linq.Table(Of LansaTro.Evremex.DAO.EvremexConditionnement)
    Public EvremexConditionnementRegional As System.Data.Linq.Table(Of EvremexConditionnementRegional)
    Public EvremexMargeRegional As System.Data.Linq.Table(Of EvremexMargeRegional)
    Public EvremexPresentation As System.Data.Linq.Table(Of LansaTro.Evremex.DAO.EvremexPresentation)
    Public EvremexPresentationRegional As System.Data.Linq.Table(Of EvremexPresentationRegional)
    Public EvremexTarifRegional As System.Data.Linq.Table(Of LansaTro.Evremex.DAO.EvremexTarifRegional)
    Public EvremexTonnageRegional As System.Data.Linq.Table(Of EvremexTonnageRegional)
    Public EvremexUsine As System.Data.Linq.Table(Of LansaTro.Evremex.DAO.EvremexUsine)
    Public EvremexZoneRegional As System.Data.Linq.Table(Of EvremexZoneRegional)

    Public Sub New()
        MyBase.New(Declarations.REPERTOIRE_BASE & "\" & Declarations.NOM_BASE)
    End Sub

End Class
