''' <summary>
''' The sheet of one element shown in PageParametrage's frame: the page hands it the element and
''' its band's clicks.
''' </summary>
Public Interface IPageFiche
    Sub BtnEnregistrerClick()
    Sub AfficherElement(ByVal element As Object)
    Sub ModifierElement(ByVal element As Object)
    Sub AjouterElement()
    Sub BtnFermerClick()
    Function GetView() As Object
    Function OnBrowseBack() As ExecutedRoutedEventHandler
End Interface

''' <summary>
''' The view behind PageParametrage: it loads the elements the page lists and deletes those chosen.
''' </summary>
Public Interface IParametrageView
    Sub GetListeElements()
    Sub SupprimerElements(ByVal elements As IList)
End Interface
