' Edits the mineral parameters of a MineralProprietes: its gamme, its selected objectives and its
' selected forage types. During construction, three reference lists come from
' ParametresMineralLocalRepository, and objective and forage items whose codes the mineral already
' holds are marked as selected. Setting the gamme code writes the matching element to the mineral
' immediately. The objective and forage code lists are rebuilt from the selected items only on the
' Valider button, which then raises Valider carrying the mineral. The Fermer button raises Fermer
' and saves nothing.
Imports System.Windows
Imports LansaTro.Produits.Model
Imports LansaTro.Produits.Repository

Namespace Produits.ViewModel
Public Class ParametresMinerauxViewModel
    Inherits MyBaseViewModel

    Public Event Valider(mineral As MineralProprietes)
    Public Event Fermer()

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive the button clicks. Replacing it
    ''' through BoutonsViewModel moves those handlers to the new instance.
    ''' </summary>
    Private WithEvents _boutonsViewModel As New ValiderFermerButtonsView
    Public Property BoutonsViewModel() As ValiderFermerButtonsView
        Get
            Return _boutonsViewModel
        End Get
        Set(ByVal value As ValiderFermerButtonsView)
            _boutonsViewModel = value
            OnPropertyChanged(Reflection.MethodBase.GetCurrentMethod())
        End Set
    End Property

    ''' <summary>
    ''' Written by the CodeGammesMineral setter at once, and by the Sauvegarder methods only on
    ''' validation.
    ''' </summary>
    Private _mineral As MineralProprietes
    Private ReadOnly _etat As EnumsApplication.EtatFiche
    Private ReadOnly _location As EnumsApplication.Location

    Public Sub New(ByVal mineral As MineralProprietes, ByVal etat As EnumsApplication.EtatFiche, ByVal location As EnumsApplication.Location)
        _mineral = mineral
        _etat = etat
        _location = location
        ' Needs _mineral set first, because the loaders compare items against the mineral's stored
        ' codes.
        ChargerListeElements()
    End Sub

    Private _listeGammesMineral As List(Of ElementMondial)
    ''' <summary>
    ''' The list setters send no change notification, so replacing a list after binding is not seen
    ''' by the view.
    ''' </summary>
    Public Property ListeGammesMineral() As List(Of ElementMondial)
        Get
            Return _listeGammesMineral
        End Get
        Set(ByVal value As List(Of ElementMondial))
            _listeGammesMineral = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 when the mineral has no gamme, otherwise that gamme's CodeElement.
    ''' </summary>
    Public Property CodeGammesMineral() As Integer
        Get
            Dim gamme As ElementMondial = _mineral.GammeMineral
            If Not IsNothing(gamme) Then
                Return gamme.CodeElement
            End If

            Return 0
        End Get
        Set(ByVal value As Integer)
            ' Searches the loaded gamme list for the code. An unknown code, for example 0, leaves
            ' GammeMineral as Nothing, and the getter then returns 0. The list must be loaded
            ' first, since LINQ throws on a Nothing source.
            Dim gamme As ElementMondial = (From element As ElementMondial In _listeGammesMineral Where (element.CodeElement = value) Select element).FirstOrDefault()
            _mineral.GammeMineral = gamme
            OnPropertyChanged(Reflection.MethodBase.GetCurrentMethod())
        End Set
    End Property

    Private _listeObjectisfMineral As List(Of ElementMondial)
    Public Property ListeObjectisMineral() As List(Of ElementMondial)
        Get
            Return _listeObjectisfMineral
        End Get
        Set(ByVal value As List(Of ElementMondial))
            _listeObjectisfMineral = value
        End Set
    End Property

    Private _listeTypesFourrages As List(Of ElementMondial)
    Public Property ListeTypesFourrages() As List(Of ElementMondial)
        Get
            Return _listeTypesFourrages
        End Get
        Set(ByVal value As List(Of ElementMondial))
            _listeTypesFourrages = value
        End Set
    End Property


    Private Sub ChargerListeElements()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        ChargerListeGammesMineral()
        ChargerListeObjectisfMineral()
        ChargerListeTypesFourrages()
    End Sub

    Private Sub ChargerListeGammesMineral()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        Me.ListeGammesMineral = ParametresMineralLocalRepository.ChargerListeGammesMineraux()
    End Sub

    Private Sub ChargerListeObjectisfMineral()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        Me.ListeObjectisMineral = ParametresMineralLocalRepository.ChargerListeObjectifs()

        ' With no stored objectives, nothing is preselected. Matching items are set to True but
        ' none are reset. Stored {1, 3} against items 1, 2 and 3 selects items 1 and 3.
        If (Not IsNothing(_mineral.ListeObjectifs)) Then
            For Each element As ElementMondial In ListeObjectisMineral
                If (_mineral.ListeObjectifs.Contains(element.CodeElement)) Then
                    element.Etat.EstSelectionne = True
                End If
            Next
        End If
    End Sub

    Private Sub ChargerListeTypesFourrages()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        Me.ListeTypesFourrages = ParametresMineralLocalRepository.ChargerListeTypesFourrages()

        ' Forage items whose codes appear in the mineral's stored list are marked as selected, in
        ' the same way as the objectives.
        If (Not IsNothing(_mineral.ListeTypeFourrages)) Then
            For Each element As ElementMondial In ListeTypesFourrages
                If (_mineral.ListeTypeFourrages.Contains(element.CodeElement)) Then
                    element.Etat.EstSelectionne = True
                End If
            Next
        End If
    End Sub

    Private Sub SauvegarderListeTypesFourrage()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        ' A new list is built each time, so deselected codes disappear. For example, selected
        ' items 2 and 6 give {2, 6}.
        _mineral.ListeTypeFourrages = New List(Of Integer)
        For Each element As ElementMondial In ListeTypesFourrages
            If (element.Etat.EstSelectionne) Then
                _mineral.ListeTypeFourrages.Add(element.CodeElement)
            End If
        Next

    End Sub

    Private Sub SauvegarderListeObjectifs()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        ' Replaced wholesale with the codes of the currently selected objective items.
        _mineral.ListeObjectifs = New List(Of Integer)
        For Each element As ElementMondial In ListeObjectisMineral
            If (element.Etat.EstSelectionne) Then
                _mineral.ListeObjectifs.Add(element.CodeElement)
            End If
        Next
    End Sub


    Private Sub _boutonsViewModel_BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles _boutonsViewModel.BtnValiderClick
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())

        ' Saving happens before the event, so Valider handlers get the mineral with its selections
        ' applied.
        SauvegarderListeTypesFourrage()
        SauvegarderListeObjectifs()
        RaiseEvent Valider(_mineral)
    End Sub

    Private Sub _boutonsViewModel_BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles _boutonsViewModel.BtnFermerClick
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        ' Selections in the two lists are not saved. The gamme was already stored on _mineral when
        ' its code was set.
        RaiseEvent Fermer()
    End Sub

    Friend Sub Rafraichit()
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
        ' Raises the base notification without an argument. The lists are not reloaded.
        OnPropertyChanged()
    End Sub
End Class
End Namespace
