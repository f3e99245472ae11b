Namespace Evremex.Repository
    ''' <summary>
    ''' No member here reads or returns data; each call raises NotImplementedException.
    ''' </summary>
    Public Class ProduitMockRepository
        Implements IProduitRepository


        ''' <summary>
        ''' Loading the product snapshot list raises rather than returning an empty list.
        ''' </summary>
        Public Function ChargerListeProduits() As List(Of Model.ProduitSnapshot) Implements IProduitRepository.ChargerListeProduits
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' The two transfer methods are Subs, so a caller has no return value to check, and the
        ''' exception is the only outcome for any listeLignes.
        ''' </summary>
        Public Sub TransfererCodesGescom(listeLignes As List(Of EvremexLigne)) Implements IProduitRepository.TransfererCodesGescom
            Throw New NotImplementedException
        End Sub


        Public Sub TransfererNutriments(listeLignes As List(Of EvremexLigne)) Implements IProduitRepository.TransfererNutriments
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Creating and applying Evremex products raise before listeModes or listeFormules is read,
        ''' so Nothing or empty lists give the same exception.
        ''' </summary>
        Public Sub CreerProduitsEvremex(listeModes As List(Of Model.ModeEmploi), listeFormules As List(Of Model.Formule)) Implements IProduitRepository.CreerProduitsEvremex
            Throw New NotImplementedException
        End Sub

        Public Sub AppliquerFormuleEvremex(listeModes As List(Of Model.ModeEmploi), listeFormules As List(Of Model.Formule)) Implements IProduitRepository.AppliquerFormuleEvremex
            Throw New NotImplementedException
        End Sub

        Public Sub MarqueProduitsCommeEvremex() Implements IProduitRepository.MarqueProduitsCommeEvremex
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Saving a mineral mix through this mock raises for any mineralEvremex.
        ''' </summary>
        Public Sub SauvegarderProduit(mineralEvremex As Model.MineralEvremex) Implements IProduitRepository.SauvegarderProduit
            Throw New NotImplementedException
        End Sub

    End Class
End Namespace
