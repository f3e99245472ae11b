' Prepares a heat-stress panel. Init picks which application variant's elements are visible and
' sets the translated headers. It then either hides the panel or copies temperature, humidity, THI
' and milk loss into bindable properties. The Boolean it returns tells the caller whether there is
' anything to show.
Imports System.Reflection
Imports System.Windows

Public Class TemperatureView

    Public Property Affichage As Visibility
    Public Property ApplicationSandifeed As Visibility
    Public Property ApplicationIcownic As Visibility
    Public Property Temperature As Single
    Public Property THI As Single
    Public Property Humidite As Single
    Public Property PerteLait As Single

    Public Property Entete As String
    Public Property EnteteTemperature As String
    Public Property EnteteHumidite As String
    Public Property EnteteTHI As String
    Public Property EntetePerteLait As String

    Public Function Init(indicateurs As IndicateursCalcul, criteresElevage As CriteresElevage) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Both variant flags are collapsed first, so exactly one of them ends up visible.
        ApplicationIcownic = Visibility.Collapsed
        ApplicationSandifeed = Visibility.Collapsed
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            ApplicationIcownic = Visibility.Visible
        Else
            ApplicationSandifeed = Visibility.Visible
        End If

        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            Entete = Traduire("Impact du THI")
        Else
            Entete = Traduire("Diagnostic température")
        End If
        EnteteTemperature = Traduire("Température C")
        EnteteHumidite = Traduire("Humidité (%)")
        EnteteTHI = Traduire("THI")
        EntetePerteLait = Traduire("Perte en L de lait")

        ' The panel is hidden only when both milk loss and THI are zero; for example, THI 72 with
        ' no loss still shows. When the panel is hidden, the value properties keep whatever an
        ' earlier call set.
        If indicateurs.PerteLait = 0 AndAlso criteresElevage.THI = 0 Then
            Affichage = Visibility.Collapsed
            Return False
        Else
            Affichage = Visibility.Visible
            Temperature = criteresElevage.Temperature
            THI = criteresElevage.THI
            Humidite = criteresElevage.Humidite
            PerteLait = indicateurs.PerteLait
            Return True
        End If
    End Function
End Class
