' Gives LINQ to SQL access to the Evremex database. Each public Table(Of T) field stands for one
' mapped entity, and the DataContext base fills these fields when an instance is constructed, so
' queries can use them directly. The parameterless constructor opens the database named by
' REPERTOIRE_BASE and NOM_BASE. The other constructor takes any file name or connection string
' that DataContext accepts. Disposal goes through this class's own Dispose pair, which closes the
' connection once and marks the instance as disposed.
Imports System.Data.Linq
Imports LansaTro.Model
Imports LansaTro.Evremex.DAO

Namespace Evremex.Repository
    Public Class EvremexDataContext
        Inherits DataContext
        Implements IDisposable

        Public Atelier As Table(Of Atelier)
        Public AtelierEleveur As Table(Of AtelierEleveur)
        Public Calcul As Table(Of Calcul)
        Public EvremexBase As Table(Of EvremexBase)
        Public EvremexBaseRegional As Table(Of EvremexBaseRegional)
        Public EvremexConditionnement As Table(Of EvremexConditionnement)
        Public EvremexFormule As Table(Of EvremexFormule)
        Public EvremexFormuleMixRegional As Table(Of EvremexFormuleMixRegional)
        Public EvremexFormuleRegional As Table(Of EvremexFormuleRegional)
        Public EvremexFormuleNutriment As Table(Of EvremexFormuleNutriment)
        Public EvremexFormuleRegionalNutriment As Table(Of EvremexFormuleRegionalNutriment)
        Public EvremexMix As Table(Of EvremexMix)
        Public EvremexMixRegional As Table(Of EvremexMixRegional)
        Public EvremexModeEmploi As Table(Of EvremexModeEmploi)
        Public EvremexModeEmploiRegional As Table(Of EvremexModeEmploiRegional)
        Public EvremexPresentation As Table(Of EvremexPresentation)
        Public EvremexRecette As Table(Of EvremexRecette)
        Public EvremexRecetteparametresNutriment As Table(Of EvremexRecetteParametresNutriment)
        Public EvremexRecetteParametres As Table(Of EvremexRecetteParametres)
        Public EvremexRecetteRegional As Table(Of EvremexRecetteRegional)
        Public EvremexRecetteRegionalMix As Table(Of EvremexRecetteRegionalMix)
        Public EvremexTarifRegional As Table(Of EvremexTarifRegional)
        Public EvremexUsine As Table(Of EvremexUsine)
        Public Eleveur As Table(Of Eleveur)
        Public Nutriment As Table(Of Nutriment)
        Public NutrimentApplicationJALVELIO As Table(Of NutrimentApplicationJALVELIO)
        Public NutrimentApplicationJALVELIORegion As Table(Of NutrimentApplicationJALVELIORegion)
        Public NutrimentModuleRegional As Table(Of NutrimentModuleRegional)
        Public ParametreAtelier As Table(Of ParametreAtelier)
        Public ParametreAtelierElevage As Table(Of ParametreAtelierElevage)
        Public ProduitNational As Table(Of ProduitNational)
        Public ProduitRegional As Table(Of ProduitRegional)
        Public NutrimentProduitNational As Table(Of NutrimentProduitNational)
        Public NutrimentProduitRegional As Table(Of NutrimentProduitRegional)
        Public NutrimentCategorie As Table(Of NutrimentCategorie)
        Public EvremexCDC As Table(Of EvremexCDC)
        Public EvremexCDCProduit As Table(Of EvremexCDCProduit)
        Public EvremexCDCProduitNutriment As Table(Of EvremexCDCProduitNutriment)
        Public EvremexCDCRegional As Table(Of EvremexCDCRegional)
        Public EvremexCDCNutriment As Table(Of EvremexCDCNutriment)
        ''' <summary>
        ''' Queries use field names, and a few differ from their entity type in word order. This
        ''' field holds EvremexCDCRegionalNutriment rows; the same applies to the production and
        ''' national nutrient fields below.
        ''' </summary>
        Public EvremexCDCNutrimentRegional As Table(Of EvremexCDCRegionalNutriment)
        Public EvremexCDCProductionRegional As Table(Of EvremexCDCRegionalProduction)
        Public EvremexCDCRegionalProduitRegional As Table(Of EvremexCDCRegionalProduitRegional)
        Public EvremexCDCNational As Table(Of EvremexCDCNational)
        Public EvremexCDCNutrimentNational As Table(Of EvremexCDCNationalNutriment)
        Public EvremexCDCProductionNational As Table(Of EvremexCDCNationalProduction)
        Public EvremexConditionnementRegional As Table(Of EvremexConditionnementRegional)
        Public EvremexMargeRegional As Table(Of EvremexMargeRegional)
        Public EvremexPresentationRegional As Table(Of EvremexPresentationRegional)
        Public EvremexTonnageRegional As Table(Of EvremexTonnageRegional)
        Public EvremexZoneRegional As Table(Of EvremexZoneRegional)
        Public EvremexCDCRegionalContraintProduitRegional As Table(Of EvremexCDCRegionalContraintProduitRegional)
        Public UniteMesure As Table(Of UniteMesure)

        ''' <summary>
        ''' The path is the folder, a backslash, then the database name: folder D and name N give
        ''' D\N.
        ''' </summary>
        Public Sub New()
            MyBase.New(REPERTOIRE_BASE & "\" & NOM_BASE)
        End Sub
        ''' <summary>
        ''' The string is passed unchanged to DataContext, which accepts a database file name or a
        ''' connection string.
        ''' </summary>
        Public Sub New(ByVal database As String)
            MyBase.New(database)
        End Sub


#Region "GC"
        ''' <summary>
        ''' Lets the connection be closed only on the first Dispose call; later calls skip the work.
        ''' </summary>
        Private disposedValue As Boolean    ' Pour détecter les appels redondants

        ' IDisposable
        Protected Overloads Sub Dispose(ByVal disposing As Boolean)
            ' The disposing argument is not read; only disposedValue decides whether anything
            ' runs.
            If Not Me.disposedValue Then
                Dim propertiesClassType = Me.GetType().GetProperties()
                For Each prop In propertiesClassType
                    Dim propertiesList = prop.GetType().GetProperties()
                    For Each propList In propertiesList

                    Next
                Next
                ' Only the connection is closed: rows read in a Using block still load their
                ' associations after it ends, which a disposed context would refuse.
                Me.Connection.Close()
            End If
            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' Declared Overloads and bound to IDisposable.Dispose. A Using block, or any call through
        ''' IDisposable, therefore reaches this method and then the Dispose(Boolean) above rather
        ''' than the DataContext versions.
        ''' </summary>
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            ' Ne modifiez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
            Dispose(True)
            ' Stops the runtime from finalizing the object once Dispose has run.
            GC.SuppressFinalize(Me)
        End Sub

#End Region


    End Class


End Namespace
