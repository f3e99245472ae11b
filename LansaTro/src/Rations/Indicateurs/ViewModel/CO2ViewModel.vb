' Turns an IndicateurCO2 model into display data. CO2MiniViewModel does the work: it picks the
' unit text, places a marker on a banded gauge from the model's Bornes, rounds the global impact
' and derives two visibilities. CO2ViewModel wraps one CO2MiniViewModel, reuses its header,
' visibility and AfficherAppuis, and adds a list of Reference rows for the impact breakdown. The
' model must be stored before the unit and gauge steps run, and the rounded impact must be set
' before the visibility check, which reads it.
Imports System.Reflection
Imports System.Windows
Imports LansaTro.Rations.Indicateurs.Model

Namespace Rations.Indicateurs.ViewModel

''' <summary>
''' Classe de définition des propriétés et fonctions du modèle CO2 pour la vue
''' </summary>
Public Class CO2MiniViewModel : Inherits MyBaseViewModel

    'Privées
    Private _co2 As Model.IndicateurCO2
    ''' <summary>
    ''' Collapsed unless a model exists, CO2Present is set, IndicateurPresent is True and
    ''' ImactGlobal is above zero.
    ''' </summary>
    Private _AfficheIndicateur As Visibility
    ''' <summary>
    ''' Mirrors AfficheIndicateur, but is forced to Collapsed when AffichageEtapePrincipal is False.
    ''' </summary>
    Private _AfficheIndicateurMini As Visibility
    ''' <summary>
    ''' Raises no change notification and does not re-run the visibility check, so it must be set
    ''' before ValiderAffichageIndicateur is called.
    ''' </summary>
    Private _EcranPrincipal As Boolean = False
    Private _indicateurPresent As Boolean = True
    Private _AffichageEtapePrincipal As Boolean
    ''' <summary>
    ''' Width in percent of each gauge band, indexed by the position of the Borne. The first and
    ''' fifth bands have width 0, and any Borne past the fifth also counts as 0.
    ''' </summary>
    Private _secteurs As List(Of Double) = New List(Of Double) From {0, 33.3, 33.3, 33.3, 0}

    ''' <summary>
    ''' Leaves _co2 as Nothing, so Entete and the visibility check take their no-model branches.
    ''' </summary>
    Public Sub New()
        AfficheIndicateur = Visibility.Collapsed
    End Sub

    Public Property AfficheIndicateur() As Visibility
        Get
            Return _AfficheIndicateur
        End Get
        Set(ByVal value As Visibility)
            _AfficheIndicateur = value
            Me.OnPropertyChanged(MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property AfficheIndicateurMini() As Visibility
        Get
            Return _AfficheIndicateurMini
        End Get
        Set(ByVal value As Visibility)
            _AfficheIndicateurMini = value
            Me.OnPropertyChanged(MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public Property EcranPrincipal() As Boolean
        Get
            Return _EcranPrincipal
        End Get
        Set(ByVal value As Boolean)
            _EcranPrincipal = value
        End Set
    End Property

    Public Property IndicateurPresent() As Boolean
        Get
            Return _indicateurPresent
        End Get
        Set(ByVal value As Boolean)
            _indicateurPresent = value
            Me.OnPropertyChanged(MethodInfo.GetCurrentMethod)
            ' Re-evaluates both visibilities each time, so toggling this property shows or hides
            ' the indicator at once.
            ValiderAffichageIndicateur()
        End Set
    End Property

    Public Property AffichageEtapePrincipal() As Boolean
        Get
            Return _AffichageEtapePrincipal
        End Get
        Set(ByVal value As Boolean)
            _AffichageEtapePrincipal = value
        End Set
    End Property


    ''' <summary>
    ''' Returns one of two headers depending on the application flag; only the second gets a
    ''' trailing "*", and only when the model is in its second phase.
    ''' </summary>
    Public ReadOnly Property Entete() As String
        Get
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                Return GestionTraduction.Traduire("Impact climatique")
            Else
                Dim texteEntete = GestionTraduction.TraduireSandifeed("Carbonomètre")

                If Not IsNothing(_co2) Then
                    If _co2.DeuxiemePhase Then
                        texteEntete &= "*"
                    End If
                End If

                Return texteEntete

            End If
        End Get
    End Property

    'Members
    Private _UniteMesure As String
    Private _PositionXMini As Single
    Private _PositionXMaxi As Single
    Private _PositionY As Single
    Private _PositionPourcentage As Single

    ''' <summary>
    ''' Gauge sizes: the X and Y positions are these sizes scaled by the marker's percentage.
    ''' </summary>
    Private _WidthGraphMini As Single = 90
    Private _WidthGraphMaxi As Single = 110

    Private _HeigthGraph As Single = 102

    'Accessors
    Public Property UniteMesure() As String
        Get
            Return _UniteMesure
        End Get
        Set(ByVal value As String)
            _UniteMesure = value

        End Set
    End Property

    Public ReadOnly Property PositionXMini() As Single
        Get
            Return _PositionXMini
        End Get
    End Property

    Public ReadOnly Property PositionXMaxi() As Single
        Get
            Return _PositionXMaxi
        End Get
    End Property

    Public ReadOnly Property PositionY() As Single
        Get
            Return _PositionY
        End Get
    End Property

    Public ReadOnly Property PositionPourcentage() As Single
        Get
            Return _PositionPourcentage
        End Get
    End Property

    Public ReadOnly Property WidthGraphMini() As Single
        Get
            Return _WidthGraphMini
        End Get
    End Property

    Public ReadOnly Property WidthGraphMaxi() As Single
        Get
            Return _WidthGraphMaxi
        End Get
    End Property

    Public ReadOnly Property HeigthGraph() As Single
        Get
            Return _HeigthGraph
        End Get
    End Property

    ''' <summary>
    ''' Holds the global impact rounded to at most two decimals, or 0 when the model has none.
    ''' </summary>
    Private _ImactGlobal As Double
    Public ReadOnly Property ImactGlobal() As Double
        Get
            Return _ImactGlobal
        End Get
    End Property

    Public Sub New(ByVal co2 As Model.IndicateurCO2, ByVal ecranPrincipal As Boolean)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        _co2 = co2

        Me.UniteMesure = RenvoieUniteMesure()

        DeplacerIndicateur()
        ' The "0.##" format rounds to two decimals and the string is converted back to Double,
        ' e.g. 1.236 becomes "1.24", which becomes 1.24.
        If Not IsNothing(_co2.ImpactGlobal) Then
            _ImactGlobal = Format(_co2.ImpactGlobal, "0.##")
        Else
            _ImactGlobal = 0
        End If
        Me.EcranPrincipal = ecranPrincipal

        ValiderAffichageIndicateur()

    End Sub

    Private Sub ValiderAffichageIndicateur()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' The mini indicator is allowed when the carbon meter module is active or when this is not
        ' the main screen.
        If ModuleRegionalViewModel.EstCarbonometreActive OrElse Not EcranPrincipal Then
            AffichageEtapePrincipal = True
        Else
            AffichageEtapePrincipal = False
        End If

        If IsNothing(_co2) Then
            AfficheIndicateur = Visibility.Collapsed
        ElseIf Not _co2.CO2Present Then
            AfficheIndicateur = Visibility.Collapsed
        ElseIf IndicateurPresent Then
            ' A zero or negative impact hides the indicator even when the model reports CO2.
            If Me.ImactGlobal <= 0 Then
                AfficheIndicateur = Visibility.Collapsed
            Else
                AfficheIndicateur = Visibility.Visible
            End If
        Else
            AfficheIndicateur = Visibility.Collapsed
        End If

        AfficheIndicateurMini = AfficheIndicateur

        If Not AffichageEtapePrincipal Then
            AfficheIndicateurMini = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Chooses the unit text from CodeAtelier: 1 and 5 give per-litre units, 3 gives per-kg of live
    ''' weight, and any other code gives an empty string.
    ''' </summary>
    Private Function RenvoieUniteMesure() As String
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Select Case _co2.CodeAtelier
            Case 1 'Lait VL
                Return GestionTraduction.Traduire("kg eq CO2/L de lait à 7%")
            Case 5 'Lait CL
                Return GestionTraduction.Traduire("kg eq CO2/L de lait")
            Case 3 'Boeuf  
                Return GestionTraduction.Traduire("kg eq CO2/kg de viande vive produite")
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Walks the Bornes in order, adding each band's width until it reaches the band that contains
    ''' the impact. Inside that band it adds the in-band fraction times the width. Example: with
    ''' bands {0–1},{1–2},{2–open} and an impact of 1.5, the first band adds 0 and the second adds
    ''' 0.5×33.3, giving 16.65. Then PositionXMini is 14.985, PositionXMaxi is 18.315 and PositionY
    ''' is 16.983. This is called only from the constructor, so the positions keep their default 0
    ''' on an early return or a caught exception.
    ''' </summary>
    Private Sub DeplacerIndicateur()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        If Not IsNothing(_co2.ImpactGlobal) Then
            Try
                Dim ImpactGlobal As Decimal = ArrondiDecimales.Arrondi(_co2.ImpactGlobal, 2)

                Dim PourcentageDebutBare As Double = 0
                Dim Indice As Integer = 0
                If IsNothing(_co2.Bornes) Then
                    Return
                End If
                For Each Borne In _co2.Bornes

                    Dim PourcentageBare As Double = 0
                    If _secteurs.Count > Indice Then
                        PourcentageBare = _secteurs.Item(Indice)
                    End If
                    ' An impact below a band's start stops the walk, so a value under the first
                    ' Debut leaves the marker at 0.
                    If ImpactGlobal < Borne.Debut Then
                        Exit For
                    End If

                    ' A band with no Fin is open-ended and matches every impact from its Debut up.
                    Dim IsIn = (ImpactGlobal >= Borne.Debut) And (ImpactGlobal <= Borne.Fin Or IsNothing(Borne.Fin))

                    If IsIn Then
                        Dim PourcentageAuminimum As Double
                        If Not IsNothing(Borne.Fin) Then
                            Dim Minimum = Borne.Fin - Borne.Debut
                            ' A zero-width or inverted band puts the marker at that band's start
                            ' instead of dividing by zero.
                            If Minimum > 0 Then
                                Dim Partielle = ImpactGlobal - Borne.Debut
                                Dim Total = Borne.Fin - Borne.Debut
                                PourcentageAuminimum = Partielle / Total
                            Else
                                PourcentageAuminimum = 0
                            End If
                        Else
                            ' In an open-ended band the marker sits at the band's start, because
                            ' there is no end to measure against.
                            PourcentageAuminimum = 0
                        End If

                        PourcentageDebutBare += PourcentageAuminimum * PourcentageBare
                        Exit For
                    Else
                        ' Only bands that were passed advance Indice, so Indice always matches the
                        ' position of the current Borne in the _secteurs list.
                        PourcentageDebutBare += PourcentageBare
                        Indice += 1

                    End If

                Next

                ' If the impact is past every closed band, all widths are summed (99.9 with the
                ' default list).
                _PositionPourcentage = 100 - PourcentageDebutBare
                _PositionXMini = PourcentageDebutBare * WidthGraphMini / 100
                _PositionXMaxi = PourcentageDebutBare * WidthGraphMaxi / 100
                _PositionY = PourcentageDebutBare * HeigthGraph / 100

            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Resolves the production and workshop from the model's codes and passes them, with this view
    ''' model, to the CO2 Appuis display. It relies on _co2 being set by the model constructor.
    ''' </summary>
    Friend Sub AfficherAppuis()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Dim production = ProductionViewModel.GetElementByCode(_co2.CodeProduction)
        Dim atelier = AtelierRepository.GetElementByCode(_co2.CodeAtelier)
        FunctionsApplication.AfficheAppui(EnumsApplication.Appuis.CO2, Me, production, atelier, 0)
    End Sub

End Class

''' <summary>
''' Classe de définition des propriétés et fonctions du modèle CO2 pour la vue
''' </summary>
Public Class CO2ViewModel : Inherits MyBaseViewModel

    'Privées
    Private _co2 As Model.IndicateurCO2
    ''' <summary>
    ''' Holds all the gauge and visibility logic; Entete, AfficheIndicateur and AfficherAppuis
    ''' depend on it.
    ''' </summary>
    Private _CO2MiniVM As CO2MiniViewModel

    ''' <summary>
    ''' The number of decimals given to every Reference row built here.
    ''' </summary>
    Private _nbDecimales As Integer = 3

    Private _AfficheIndicateur As Visibility

    ''' <summary>
    ''' Rows in display order: the young-stock impact and production header (codes 1 and 5 only),
    ''' then the methane and concentrate impacts.
    ''' </summary>
    Private _ListeIndicateurs As List(Of Reference)

    'Accessors
    Public Property CO2MiniVM() As CO2MiniViewModel
        Get
            Return _CO2MiniVM
        End Get
        Set(ByVal value As CO2MiniViewModel)
            _CO2MiniVM = value
        End Set
    End Property

    Public Property AfficheIndicateur() As Visibility
        Get
            Return _AfficheIndicateur
        End Get
        Set(ByVal value As Visibility)
            _AfficheIndicateur = value
            Me.OnPropertyChanged(MethodInfo.GetCurrentMethod)
        End Set
    End Property

    Public ReadOnly Property Entete() As String
        Get
            If Not IsNothing(CO2MiniVM) Then
                Return CO2MiniVM.Entete
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property ListeIndicateurs() As List(Of Reference)
        Get
            Return _ListeIndicateurs
        End Get
    End Property

    ''' <summary>
    ''' Used when there is no model: an empty row list, a hidden indicator and no CO2MiniVM.
    ''' </summary>
    Public Sub New()
        AfficheIndicateur = Visibility.Collapsed
        _ListeIndicateurs = New List(Of Reference)

    End Sub

    Public Sub New(ByVal co2 As Model.IndicateurCO2)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        _co2 = co2
        ' Passing False for ecranPrincipal makes the wrapped view model's AffichageEtapePrincipal
        ' True, so its mini visibility equals its main one.
        CO2MiniVM = New CO2MiniViewModel(co2, False)

        _ListeIndicateurs = New List(Of Reference)

        Dim enteteCO2 = RenvoiePetits()
        If Not IsNothing(enteteCO2) Then
            ListeIndicateurs.Add(enteteCO2)
        End If

        Dim enteteProduction = RenvoieEnteteProduction()
        ' When a production header row exists, the two impact rows become indented bullets under
        ' it. For code 1 this gives " - Impact Génisses", " - Impact des VL en production" and
        ' then "     •  " rows; for code 3 both rows start with " - ".
        Dim tiret = " - "
        If Not IsNothing(enteteProduction) Then
            ListeIndicateurs.Add(enteteProduction)
            tiret = "     •  "
        End If

        ListeIndicateurs.Add(New Reference With {
                                .NomTraduction = tiret & GestionTraduction.Traduire("Impact Méthane entérique") & " : ",
                                .Valeur = co2.ImpactMethaneEnterique,
                                .NbDecimales = _nbDecimales})

        ListeIndicateurs.Add(New Reference With {
                                .NomTraduction = tiret & GestionTraduction.Traduire("Impact des Concentrés de la ration") & " : ",
                                .Valeur = co2.ImpactConcentresRation,
                                .NbDecimales = _nbDecimales})


        ' The field starts at the enum default, Visible, so this only needs to collapse it when
        ' the wrapped indicator is hidden.
        If CO2MiniVM.AfficheIndicateur <> Visibility.Visible Then
            AfficheIndicateur = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Gives the young-stock impact row for codes 1 and 5; for other codes it returns Nothing,
    ''' which the constructor skips.
    ''' </summary>
    Private Function RenvoiePetits() As Reference

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Select Case _co2.CodeAtelier
            Case 1 'Lait VL
                Return New Reference With {
                                .NomTraduction = " - " & GestionTraduction.Traduire("Impact Génisses") & " : ",
                                .Valeur = _co2.ImpactPetit,
                                .NbDecimales = _nbDecimales}
            Case 5 'Lait CL
                Return New Reference With {
                                .NomTraduction = " - " & GestionTraduction.Traduire("Impact Chevrettes") & " : ",
                                .Valeur = _co2.ImpactPetit,
                                .NbDecimales = _nbDecimales}
            Case 3 'Boeuf  
                Return Nothing
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Gives a label-only row (Valeur Nothing) for codes 1 and 5; whether it exists also decides
    ''' the prefix of the following rows.
    ''' </summary>
    Private Function RenvoieEnteteProduction() As Reference

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Select Case _co2.CodeAtelier
            Case 1 'Lait VL
                Return New Reference With {
                                .NomTraduction = " - " & GestionTraduction.Traduire("Impact des VL en production") & " : ",
                                .Valeur = Nothing,
                                .NbDecimales = _nbDecimales}
            Case 5 'Lait CL
                Return New Reference With {
                                .NomTraduction = " - " & GestionTraduction.Traduire("Impact des CL en production") & " : ",
                                .Valeur = Nothing,
                                .NbDecimales = _nbDecimales}
            Case 3 'Boeuf  
                Return Nothing
            Case Else
                Return Nothing
        End Select

    End Function

    Friend Sub AfficherAppuis()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' A view model built with the parameterless constructor has no CO2MiniVM, so the call does
        ' nothing.
        If Not IsNothing(CO2MiniVM) Then
            CO2MiniVM.AfficherAppuis()
        End If
    End Sub

End Class
End Namespace
