' Saves the Nutriment data of a MineralEvremex and lists Nutriment records for a Base and Formule
' pair. It also returns base references, stores a list of EvremexLigne rows, and returns two plain
' Nutriment lists. The writing members report their outcome as a Boolean.
Imports LansaTro.Evremex.Model

Namespace Evremex.Repository
Public Interface INutrimentsRepository
    Function SauvegarderNutriments(ByVal mineralEvremex As MineralEvremex) As Boolean
    Function GetListNutriments(ByVal base As Evremex.Model.Base, ByVal formule As LansaTro.Evremex.Model.Formule) As List(Of LansaTro.Evremex.Model.Nutriment)
    Function GetListBaseReference() As List(Of Model.EvremexBaseReference)
    Function EnregistreListeNutriments(listeLignesFichier As List(Of EvremexLigne)) As Boolean
    Function GetListeNutriments() As List(Of Nutriment)
    Function GetListeNutrimentsValeurs() As List(Of LansaTro.Evremex.Model.Nutriment)
End Interface
End Namespace
