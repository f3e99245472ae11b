' Lets the user pick an existing model to copy. ChargerListeModele fills the list from the model
' table for the chosen location, and a parent then listens for Valider or Fermer. On validation,
' the selected item is stored in ModeleCopieEnCours before Valider fires, so handlers can read it
' together with typeModeleCopie.
Imports System.Windows.Controls
Imports System.Windows

Public Class CopieModeleExistant
    Inherits UserControl

    ''' <summary>
    ''' Tells handlers which table ModeleCopieEnCours came from.
    ''' </summary>
    Public typeModeleCopie As Declarations.Location
    Public ModeleCopieEnCours As Object

    Public Event Fermer As EventHandler

    Public Event Valider As EventHandler

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Me.ucBandeauButtons.InitValiderFermer()
    End Sub
    Public Sub ChargerListeModele(ByVal typeModele As Declarations.Location)
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        Try
            Me.typeModeleCopie = typeModele
            Dim list As Object
            ' Each case keeps only the rows matching the base codes. ToList loads the rows before
            ' OrderBy, so sorting by name happens in memory. An unknown location shows an empty
            ' list.
            Select Case typeModeleCopie
                Case Declarations.Location.ELEVEUR
                    list = (From pr In Declarations.db.Modele
                            Where pr.Code_user = Declarations.CODE_TECHNICIEN_BASE And pr.Code_region_user = Declarations.CODE_REGION_BASE
                            Select pr).ToList.OrderBy(Function(pr) pr.Nom)
                Case Declarations.Location.REGIONAL
                    list = (From prod In Declarations.db.ModeleRegional
                            Where prod.Code_region = Declarations.CODE_REGION_BASE
                            Select prod).ToList.OrderBy(Function(prod) prod.Nom)
                Case Declarations.Location.NATIONAL
                    list = (From prod In Declarations.db.ModeleNational
                            Where prod.Code_pays = Declarations.CODE_PAYS_BASE
                            Select prod).ToList.OrderBy(Function(prod) prod.Nom)
                Case Else
                    list = New List(Of Modele)()
            End Select
            Me.lvModeles.ItemsSource = list
        Catch ex As Exception
            ' If loading fails, the error is logged and ItemsSource keeps its previous value.
            Logger.ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Private Sub BtnOkClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        ' This is Nothing when no row is selected.
        Me.ModeleCopieEnCours = Me.lvModeles.SelectedItem
        RaiseEvent Valider(sender, e)
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        RaiseEvent Fermer(sender, e)
    End Sub

End Class
