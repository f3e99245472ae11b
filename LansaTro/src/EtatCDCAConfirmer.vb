''' <summary>
''' Holds pending product archiving and unarchiving for a CDC until the user confirms or cancels.
''' AjouterProduitADesarchiever and AjouterProduitASupprimer queue the products, and SetCDC records
''' whether a CDC is loaded. SauvegarderEtatCDC applies the queue on confirmation, and
''' NettoyerEtatCDC reverses it on cancellation. Both clear the pending state, so each queue is used
''' once.
''' </summary>
Public Class EtatCDCAConfirmer

    Public Property ListeProduitsASupprimer As List(Of Produit)

    Public Property ProduitADesarchive As Produit

    Private _cdcExist As Boolean

    Public Sub SauvegarderEtatCDC(ajout As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'desarchiver le produit desarchive precedemment
        If ajout AndAlso Not IsNothing(ProduitADesarchive) AndAlso ProduitADesarchive.Obsolete Then
            ProduitViewModel.DesarchiverProduitSQL(ProduitADesarchive.Nom, ProduitADesarchive.CodeProduit, ProduitADesarchive.CodeUser, ProduitADesarchive.CodeRegion)
        End If

        ProduitADesarchive = Nothing

        ' Every queued product except the last is archived: with three queued, the first two are
        ' archived, and with one queued nothing is archived.
        If Not IsNothing(ListeProduitsASupprimer) AndAlso ListeProduitsASupprimer.Count > 1 Then
            Dim list = New List(Of Produit)

            For i = 0 To ListeProduitsASupprimer.Count - 2
                list.Add(ListeProduitsASupprimer(i))
            Next

            Dim viewModelProduit = New ProduitViewModel
            For Each produit In list
                ' Archiving happens only when automatic product archiving is enabled in the CDC
                ' parameters.
                If Not produit.Obsolete AndAlso ParamCDC.ArchivageProduitsAutomatique Then
                    ProduitViewModel.ArchiverProduitSQL(produit, False)
                End If
            Next
            ' The base is reopened only when an archive pass has run.
            GestionBase.OpenBaseSandifeed(False)
        End If
        ListeProduitsASupprimer = Nothing
    End Sub

    Public Sub NettoyerEtatCDC()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The stored product is unarchived only when a CDC was set.
        If Not IsNothing(ProduitADesarchive) AndAlso ProduitADesarchive.Obsolete AndAlso _cdcExist Then
            ProduitViewModel.DesarchiverProduitSQL(ProduitADesarchive.Nom, ProduitADesarchive.CodeProduit, ProduitADesarchive.CodeUser, ProduitADesarchive.CodeRegion)
        End If

        Dim viewModelProduit = New ProduitViewModel
        If Not IsNothing(ListeProduitsASupprimer) Then
            For Each produit In ListeProduitsASupprimer
                ' The current database state is read instead of the queued object's flag. Unlike
                ' the save path, every queued product, the last one included, is archived.
                Dim produitPresent = ProduitViewModel.GetElementByCode(produit.CodeProduit, produit.CodeUser, produit.CodeRegion)
                If Not produitPresent.Obsolete AndAlso ParamCDC.ArchivageProduitsAutomatique Then
                    ProduitViewModel.ArchiverProduitSQL(produit, False)
                End If
            Next
            GestionBase.OpenBaseSandifeed(False)
        End If
        ProduitADesarchive = Nothing
        ListeProduitsASupprimer = Nothing
    End Sub

    Friend Sub AjouterProduitADesarchiever(produitAArchiver As Produit)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Only the first product is kept, and later calls are ignored until the state is cleared.
        If IsNothing(ProduitADesarchive) Then
            ProduitADesarchive = produitAArchiver
        End If
    End Sub

    Friend Sub AjouterProduitASupprimer(produitAAjouter As Produit)
        If IsNothing(ListeProduitsASupprimer) Then
            ListeProduitsASupprimer = New List(Of Produit)
        End If
        ListeProduitsASupprimer.Add(produitAAjouter)
    End Sub

    Friend Sub SetCDC(cdcEnCours As EvremexCDC)
        If IsNothing(cdcEnCours) Then
            _cdcExist = False
        Else
            _cdcExist = True
        End If
    End Sub
End Class
