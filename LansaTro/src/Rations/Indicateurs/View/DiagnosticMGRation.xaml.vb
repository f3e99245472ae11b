' Shows the fat-related diagnostic indicators (AGIR or APG, and AGIP) of a ration and hides itself
' when neither has anything to show. Init must run first: it stores the ration, finds each
' indicator by code in the ration's indicator list, and asks the matching control to refresh from
' the current step's data. Hovering over either indicator switches to the help cursor, and leaving
' restores it. A right-click opens the support display for AGIR or AGIP using the ration stored by
' Init, so a click before Init would find no ration.
Imports LansaTro.Rations.Indicateurs.View
Imports System.Deployment.Application
Imports System.Windows
Imports System.Windows.Input

Namespace Rations.Indicateurs.View
    ''' <summary>
    ''' Contrôle du Diagnostic MG
    ''' </summary>
    Public Class DiagnosticMGRation


        ''' <summary>
        ''' Ration qui sera traité
        ''' </summary>
        Private rationEnCours As Ration


        ''' <summary>
        ''' Cette procédure Initialise le module
        ''' </summary>
        Public Sub Init(ByVal ration As Ration)
            rationEnCours = ration
            ' Becomes True only when a Rafraichit call returns True; it alone decides at the end
            ' whether the whole control and its title are visible.
            Dim indicateurAffiche As Boolean = False

            'Affichage des indicateurs de l'AGIR

            Dim indicateur As IndicateurCalcul = (From liste In rationEnCours.IndicateurViewModel.ListeIndicateur Where liste.Code_indicateur = EnumsApplication.CodesIndicateurs.AGIR Select liste).SingleOrDefault

            ' AGIR has priority: SingleOrDefault returns Nothing when the code is absent and
            ' throws if the list holds the code more than once.
            If Not IsNothing(indicateur) Then
                If (indiAGIR.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, rationEnCours, False)) Then
                    indicateurAffiche = True
                End If
            Else
                ' APG is the fallback when there is no AGIR indicator, and it is shown in the same
                ' indiAGIR control.
                indicateur = (From liste In rationEnCours.IndicateurViewModel.ListeIndicateur Where liste.Code_indicateur = EnumsApplication.CodesIndicateurs.APG Select liste).SingleOrDefault

                If Not IsNothing(indicateur) Then
                    If (indiAGIR.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, rationEnCours, False)) Then
                        indicateurAffiche = True
                    End If
                Else
                    ' Neither AGIR nor APG exists, so that slot is collapsed instead of staying
                    ' empty.
                    indiAGIR.Visibility = Visibility.Collapsed
                End If
            End If


            'Affichage des indicateurs de l'AGIP
            indicateur = (From liste In rationEnCours.IndicateurViewModel.ListeIndicateur Where liste.Code_indicateur = EnumsApplication.CodesIndicateurs.AGIP Select liste).SingleOrDefault

            If Not IsNothing(indicateur) Then
                If (indiAGIP.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, rationEnCours, False)) Then
                    indicateurAffiche = True
                End If
            Else
                indiAGIP.Visibility = Visibility.Collapsed
            End If

            ' For example, if AGIR is found but its refresh returns False and AGIP is absent, the
            ' flag stays False and the whole diagnostic is collapsed.
            If indicateurAffiche Then
                Me.Visibility = Windows.Visibility.Visible
                Me.txtTitreMG.Visibility = Windows.Visibility.Visible
            Else
                Me.Visibility = Windows.Visibility.Collapsed
                Me.txtTitreMG.Visibility = Windows.Visibility.Collapsed
            End If
        End Sub

        Private Sub IndiMGRMouseEnter(sender As Object, e As Input.MouseEventArgs) Handles indiAGIR.MouseEnter, indiAGIP.MouseEnter
            Mouse.OverrideCursor = Cursors.Help
        End Sub

        Private Sub IndiMGPassMouseLeave(sender As Object, e As Input.MouseEventArgs) Handles indiAGIR.MouseLeave, indiAGIP.MouseLeave
            ' Setting the override to Nothing gives cursor control back to the elements under the
            ' mouse.
            Mouse.OverrideCursor = Nothing
        End Sub

        Private Sub IndiAGIPMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiAGIP.MouseRightButtonUp
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            ' The right-click handlers use the ration's production and its workshop, so they
            ' depend on Init having set rationEnCours.
            FunctionsApplication.AfficheAppui(EnumsApplication.Appuis.AGIP, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
        End Sub

        Private Sub IndiAGIRMouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles indiAGIR.MouseRightButtonUp
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            FunctionsApplication.AfficheAppui(EnumsApplication.Appuis.AGIR, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
        End Sub

    End Class
End Namespace
