''' <summary>
''' The indicators calculated for a ration: the milk its energy and proteins allow, the gains it
''' allows, fibre and acidity indicators, methane (CO2) and the others the screens and prints show.
''' The values that may be missing are nullable.
''' </summary>
Public Class IndicateursCalcul
    Implements ICloneable

    Public Property LaitUFL As Single
    Public Property LaitPDIN As Single
    Public Property LaitPDIE As Single
    Public Property PerteLait As Single
    Public Property GMQPermise As Single
    Public Property GmqPermiseSansAction As Single
    Public Property GMQAgneau As Single
    Public Property GMQVeau As Single
    Public Property GMQCarcasse As Single
    Public Property IndiceConsommation As Single
    Public Property ECMMSI As Single
    Public Property Verilait As Single
    Public Property PotentielColostral As Single
    Public Property BesoinEnEau As Single
    Public Property OptipHibre As Single
    Public Property GpH As Single
    Public Property CO2 As Single
    Public Property DNDF As Nullable(Of Single)
    Public Property NdfIndig As Nullable(Of Single)
    Public Property TauxNDF As Nullable(Of Single)
    Public Property PourC2 As Nullable(Of Single)
    Public Property PourConcentres As Nullable(Of Single)

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
