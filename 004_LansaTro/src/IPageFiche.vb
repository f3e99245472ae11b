''' <summary>The record page that a parametrage page shows beside its list.</summary>
Public Interface IPageFiche
    Sub AfficherElement(ByVal element As Object)
    Sub ModifierElement(ByVal element As Object)
    Sub AjouterElement()
    Sub BtnEnregistrerClick()
    Sub BtnFermerClick()
    Function GetView() As Object
    Function OnBrowseBack() As ExecutedRoutedEventHandler
End Interface
