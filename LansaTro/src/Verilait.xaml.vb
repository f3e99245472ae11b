Imports System.Windows
Imports System.Windows.Controls

Partial Public Class Verilait
    Inherits UserControl

#Region "Variables privées"

    Private rationEnCours As Ration

#End Region

    ''' <summary>
    ''' True asks for the short form that Camembert shows (value and name, no dial); Verilait
    ''' shows only its value, so both forms are the same.
    ''' </summary>
    Public Property Collapsed As Boolean

#Region "Constructeur"

    Public Sub New()
        InitializeComponent()

        ' Translates after InitializeComponent, once the controls exist.
        GestionApplication.TraduireForm(Me)
    End Sub

#End Region

#Region "Méthodes publiques"

    Public Sub Rafraichit(ByVal newRation As Ration, Optional ByVal donneesEnCours As DonneesCalcul = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Omitted data falls back to the ration's current step, so newRation must not be
        ' Nothing.
        If IsNothing(donneesEnCours) Then
            donneesEnCours = newRation.EtapeEnCours.Donnees
        End If

        Dim transitoire As New VerilaitView
        transitoire.Rafraichit(newRation, donneesEnCours)

        ' A fresh view on each refresh makes bindings re-read every value.
        Me.DataContext = transitoire
    End Sub

#End Region

End Class
