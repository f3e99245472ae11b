' Exports one product to a small archive and hands it to a send mode. Envoyer first checks that
' Produit is set and that ModeEnvoie accepts the request. It then writes the product's rows from
' four tables to text files in REP_TEMP, zips them and calls ModeEnvoie.EnvoyerProduit. Any
' exception in that part is logged and turned into False.
Imports System.Text
Imports Ionic.Zip

Public Class PrepareEnvoieProduit
    Property Produit As Produit
    Property RepSupport As String = ""
    Property ListeTechniciens As List(Of Technicien) = Nothing
    Property Commetaire As String = ""
    Property ModeEnvoie As IEnvoieProduit
    Property ArchivePath As String
    Property ArchiveName As String
    ''' <summary>
    ''' The product screen hands over the product's business form; the archive is built from the
    ''' row of the same code. The attachment, destination and copy flag are kept as given.
    ''' </summary>
    Property ProduitMetier As Produits.Model.ProduitMetier
        Get
            Return _produitMetier
        End Get
        Set(value As Produits.Model.ProduitMetier)
            _produitMetier = value
            If Not IsNothing(value) Then Produit = ProduitRepository.GetElementByCode(value.CodeProduit.CodeElement)
        End Set
    End Property
    Private _produitMetier As Produits.Model.ProduitMetier
    Property PieceJointe As String = ""
    Property Destination As String = ""
    Property EnvoieCopieATechnicien As Boolean

    Public Function Envoyer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If Not ValiderEnvoie() Then
            Return False
        End If
        Return EnvoieProduit()
    End Function

    Private Function ValiderEnvoie() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If IsNothing(Produit) Then
            Return False
        End If

        ' ModeEnvoie must be set before Envoyer is called; the rest of the validation is left to
        ' it, with this object passed in.
        Return ModeEnvoie.ValiderEnvoie(Me)
    End Function

    Private Function EnvoieProduit() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            PrepareArchive()
            ModeEnvoie.EnvoyerProduit(Me)
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try
    End Function

    Private Sub SetArchiveInfo()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ArchivePath = REP_TEMP
        ' For a product named Orge, the name is Produit~Orge- followed by NOM_TECHNICIEN_BASE and
        ' .zip, and the archive sits directly in REP_TEMP.
        ArchiveName = "Produit~" & Produit.Nom & "-" & NOM_TECHNICIEN_BASE & ".zip"
    End Sub
    Private Sub PrepareArchive()
        Dim requete As String

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        SetArchiveInfo()

        For Each tableName As String In {"PRODUIT", "NUTRIMENT_PRODUIT", "PRODUIT_TYPE_FOURRAGE", "PRODUIT_OBJECTIF_MINERAL"}
            ' Rows are limited to this product and to the current base user and region; each file
            ' is written in UTF-8 with its header first.
            requete = "select * from " & tableName & " where code_produit = " & Produit.Code_produit
            requete &= " and code_user = " & CODE_TECHNICIEN_BASE & " and code_region_user = " & CODE_REGION_BASE

            GenerationFichier.EcritEnteteTableDansFichier(tableName, ArchivePath & "\" & tableName & ".TXT", Encoding.UTF8)
            GenerationFichier.EcritTableDansFichier(tableName, ArchivePath & "\" & tableName & ".TXT", Encoding.UTF8, False, False, False, requete)

        Next

        Using archive As New ZipFile()
            archive.Comment = "Contoso Logiciels - Paul Martin"
            For Each tableName As String In {"PRODUIT", "NUTRIMENT_PRODUIT", "PRODUIT_TYPE_FOURRAGE", "PRODUIT_OBJECTIF_MINERAL"}
                ' Only table files present in REP_TEMP are added, placed at the archive root.
                If Dir(ArchivePath & "\" & tableName & ".TXT") <> "" Then
                    archive.AddFile(ArchivePath & "\" & tableName & ".TXT", String.Empty)
                End If
            Next

            ' ArchivePath and ArchiveName stay set on this object, which is what the send mode
            ' receives.
            archive.Save(ArchivePath & "\" & ArchiveName)

        End Using


    End Sub
End Class
