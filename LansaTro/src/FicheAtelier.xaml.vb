Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class FicheAtelier
    Implements IPageFiche

    ' Vue contenant la page
    Private view As New AtelierView()

    ''' <summary>
    ''' Pour valider les données saisies et enregistrer en bdd
    ''' </summary>
    Public Sub BtnEnregistrerClick() Implements IPageFiche.BtnEnregistrerClick
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' pour afficher un élément existant
    ''' </summary>
    ''' <param name="element">Element à afficher</param>
    Public Sub AfficherElement(element As Object) Implements IPageFiche.AfficherElement
        ' CType raises InvalidCastException when element is not an Atelier, so only Atelier
        ' instances may be passed to this sheet.
        view.AfficherElement(CType(element,Atelier))
        ' The view is filled before it becomes the DataContext, so the bindings read the loaded
        ' element.
        Me.DataContext = view
    End Sub

    ''' <summary>
    ''' 20140305
    ''' pour modifier un élément existant
    ''' </summary>
    ''' <param name="element">Element à modifier</param>
    Public Sub ModifierElement(element As Object) Implements IPageFiche.ModifierElement
        view.ModifierElement(CType(element, Atelier))

        Me.DataContext = view
    End Sub

    ''' <summary>
    ''' Pour initialiser un nouvel élément 
    ''' </summary>
    Public Sub AjouterElement() Implements IPageFiche.AjouterElement
        Throw New NotImplementedException()
    End Sub

    Public Sub BtnFermerClick() Implements IPageFiche.BtnFermerClick
    End Sub

    ''' <summary>
    ''' Raised by the CheckBox in each row of lvRaces; sender is that CheckBox, and the view works
    ''' out the breed from it.
    ''' </summary>
    Private Sub ChkRacesClick(sender As Object, e As Windows.RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        view.ListeRacesClick(sender)
    End Sub

    ''' <summary>
    ''' This is the same AtelierView instance that serves as the page DataContext.
    ''' </summary>
    Public Function GetView() As Object Implements IPageFiche.GetView
        Return view
    End Function


    Function OnBrowseBack() As ExecutedRoutedEventHandler Implements IPageFiche.OnBrowseBack
        Return Nothing
    End Function
End Class
