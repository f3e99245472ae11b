''' <summary>
''' Picks the builder class that matches the destination level and returns it with a fixed starting
''' setup: the given source and logger, automatic update, price update and fetiche flags off, and no
''' destination nutrient list or source region. An unmatched destination leaves builder as Nothing
''' before the Set calls.
''' </summary>
Public Class TransfertDirector

    Public Shared Function InitBuilder(ByVal source As ProduitCommun, ByVal destination As Declarations.Location, ByVal logger As MajLogger) As TransfertProduitBuilder
        Dim builder As TransfertProduitBuilder = Nothing

        Select Case destination
            Case Declarations.Location.ELEVEUR
                builder = New TransfertVersProduitEleveurlBuilder

            Case Declarations.Location.REGIONAL
                builder = New TransfertVersProduitRegionalBuilder


            Case Declarations.Location.NATIONAL
                builder = New TransfertVersProduitNationalBuilder

            Case Declarations.Location.MONDIAL
                builder = New TransfertVersProduitmondialBuilder

        End Select

        builder.SetSource(source)
        builder.SetMajAutomatique(False)
        builder.SetMajPrix(False)
        builder.SetNutrimentsDestination(Nothing)
        builder.SetProduitFetiche(False)
        builder.SetRegionSource(Nothing)
        builder.SetLogger(logger)

        Return builder
    End Function

End Class
