''' <summary>
''' Converts regional products into products held at the breeder location, running as a background
''' worker job. GetWorkerMaximum loads the regional list into ListeProduitRegionaux and returns its
''' size, and WorkerDoWork walks that same list, so the list must be loaded first or the worker does
''' nothing. For each regional product, a matching base product with the same name is used as the
''' transfer destination when one exists. Each product is then flagged as regional in PRODUIT, and
''' progress is reported per item.
''' </summary>
Public Class Patch34
    Inherits PatchCommun

    Private _listeProduitRegionaux As List(Of ProduitRegional)

    Public Sub New()

    End Sub

    Public Overrides Function GetNumeroPatch() As Integer
        Return 34
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Récupération des produits clients"
    End Function

    Property ListeProduitRegionaux As List(Of ProduitRegional)
        Get
            Return _listeProduitRegionaux
        End Get
        Set(ByVal value As List(Of ProduitRegional))
            _listeProduitRegionaux = value
        End Set
    End Property

    Public Overrides Function IsPatchWithWorker() As Boolean
        Return True
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        ' Nothing is done here; the work runs in WorkerDoWork because IsPatchWithWorker returns
        ' True.
        Return True
    End Function

    Public Overrides Function GetWorkerMaximum() As Integer
        Try
            ' Fills the list the worker later iterates, and its count becomes the progress
            ' maximum; on failure the count is 0.
            ListeProduitRegionaux = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
            Return ListeProduitRegionaux.Count
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return 0
        End Try

    End Function

    Public Overrides Sub WorkerDoWork(ByVal worker As System.ComponentModel.BackgroundWorker)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ChangerCultureInfo()

        If Not IsNothing(ListeProduitRegionaux) AndAlso ListeProduitRegionaux.Count > 0 Then
            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            worker.ReportProgress(0)
            Dim i As Integer = 0
            Dim temp As Integer = 0
            Dim logMaj As New MajLogger()
            For Each pReg In ListeProduitRegionaux
                ' SingleOrDefault gives Nothing when no base product has this name, and throws if
                ' several match.
                Dim prod = (From source In db.Produit Where source.Nom = pReg.Nom And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE).SingleOrDefault
                If Not IsNothing(prod) Then
                    ' The existing product's nutrient rows are marked Gere_par 'R' and statut 2
                    ' before the transfer writes onto that product.
                    myBaseConnector.LanceRequete("UPDATE NUTRIMENT_PRODUIT set Gere_par = 'R',statut = 2 where Code_produit = " & prod.Code_produit & " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE)
                    Dim transfertProduitBuilder = TransfertDirector.InitBuilder(pReg, Location.ELEVEUR, logMaj).SetDestination(prod).SetMajPrix(False)
                    transfertProduitBuilder.LancerTransfert()
                Else
                    ' Without SetDestination the transfer has no existing product as its target.
                    Dim transfertProduitBuilder = TransfertDirector.InitBuilder(pReg, Location.ELEVEUR, logMaj).SetMajPrix(False)
                    transfertProduitBuilder.LancerTransfert()
                End If
                ' Apostrophes are doubled so a name such as L'eau becomes 'L''eau' and stays
                ' inside the SQL literal.
                myBaseConnector.LanceRequete("UPDATE PRODUIT set Regional = 1, statut = 2 where Nom = '" & Replace(pReg.Nom, "'", "''") & "' and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE)
                i += 1
                ' i ends equal to the list count, matching the maximum returned by
                ' GetWorkerMaximum.
                worker.ReportProgress(i, pReg.Nom)

            Next
            ' One MajLogger is shared by every transfer in the run and is closed only after the
            ' loop.
            logMaj.CloseLog()
        End If
    End Sub

End Class
