''' <summary>
''' Assembles a CriteresProduction through chained setters, each storing one value on a single
''' instance created in the constructor and returning the builder so calls can be strung together.
''' The conversion operator hands out that instance, and Init asks it to initialise its criteria.
''' </summary>
Public Class CriteresProductionsBuilder
    Friend Property critere As CriteresProduction
    Public Sub New()
        ' One instance per builder, so every setter and the conversion work on the same object.
        critere = New CriteresProduction()
    End Sub

    Public Function SetSource(source As List(Of LansaTro.CalculCritere)) As CriteresProductionsBuilder
        critere.source = source
        Return Me
    End Function

    Public Function SetCriteresML(source As List(Of LansaTro.CalculCritere)) As CriteresProductionsBuilder
        critere.criteresML = source
        Return Me
    End Function

    Public Function SetNiveau(niveau As Integer) As CriteresProductionsBuilder
        critere.niveau = niveau
        Return Me
    End Function

    Public Function SetPL0(pl0 As Single) As CriteresProductionsBuilder
        critere.PL0 = pl0
        Return Me
    End Function

    Public Function SetCoefficientHeterogenite(CoefficientHeterogenite As Single) As CriteresProductionsBuilder
        critere.CoefficientHeterogenite = CoefficientHeterogenite
        Return Me
    End Function

    Public Function SetDispersionElevee(DispersionElevee As Boolean) As CriteresProductionsBuilder
        critere.Dispersion_elevee = DispersionElevee
        Return Me
    End Function

    Public Function SetPLS(pls As Single) As CriteresProductionsBuilder
        critere.PLS = pls
        Return Me
    End Function

    ''' <summary>
    ''' Being Widening, a builder can be assigned straight to a CriteresProduction variable without
    ''' an explicit CType.
    ''' </summary>
    Public Shared Widening Operator CType(source As CriteresProductionsBuilder) As CriteresProduction
        Return source.critere
    End Operator

    ''' <summary>
    ''' Returns nothing, so it ends a call chain rather than joining it.
    ''' </summary>
    Public Sub Init()
        critere.InitCriteres()
    End Sub
End Class
