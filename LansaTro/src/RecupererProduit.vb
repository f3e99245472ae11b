Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Data.SqlClient
Imports Ionic.Zip

Public Class RecupererProduit
    ''' <summary>
    ''' This folder is emptied at every extraction, so it holds only one archive's files at a
    ''' time.
    ''' </summary>
    Private destination As String = REP_TEMP & "recuperation/"

    Sub VerifierArchivePresent()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        'on verifie ds le bureau si il y a un produit à recuperer
        Dim lstBaseName() As String = {"Produit~", "Produit_"}
        For Each baseName As String In lstBaseName
            ' A Try per prefix means an error stops the remaining files of that prefix, but
            ' the other prefix is still scanned.
            Try
                Dim lstFichier() As String = Directory.GetFiles(REP_BUREAU, baseName & "*.zip")

                For Each f As String In lstFichier
                    'on li l'archive
                    If (RecupererFichier(f)) Then
                        'tout ce qui est important est stocker en base donc on supprime l'archive
                        File.Delete(f)
                    End If
                Next
            Catch ex As Exception
                ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            End Try
        Next

    End Sub

    Private Function RecupererFichier(ByVal nomComplete As String) As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            'on commence par desarchiver le produit
            If Not (DesarchiverProduit(nomComplete)) Then
                Return False
            End If
            'le produit est maintenant accessible dans le destination
            'on peut donc le parcer
            Return ParcerProduit()
        Catch ex As Exception
            ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return False
        End Try
    End Function

    Private Function DesarchiverProduit(ByVal nomComplete As String) As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim nomNonDateAExtraire As String
        nomNonDateAExtraire = Path.GetFileName(nomComplete)
        If Not (Directory.Exists(destination)) Then
            Directory.CreateDirectory(destination)
        Else
            'on nettoie le dossier avant de commencer
            Dim lstFichier() As String
            ' The folder is emptied so that files left by an earlier archive cannot pass the
            ' checks below. This also keeps File.Copy from meeting an existing file.
            lstFichier = Directory.GetFiles(destination, "*.*", SearchOption.AllDirectories)
            For Each f As String In lstFichier
                File.Delete(f)
            Next
            Dim lstRep() As String
            lstRep = Directory.GetDirectories(destination)
            For Each r As String In lstRep
                Directory.Delete(r, True)
            Next
        End If
        'on copie le produit dans le rep temp
        Dim nom As String
        nom = Path.GetFileName(nomComplete)
        File.Copy(nomComplete, destination & nom)
        General.ExtractArchive(destination & nom, destination, ExtractExistingFileAction.OverwriteSilently)

        ' Only these two files are required here. The two other files parsed later are not
        ' checked.
        If ( _
            File.Exists(destination & "PRODUIT.TXT") And _
            File.Exists(destination & "NUTRIMENT_PRODUIT.TXT") _
        ) Then
            Return True
        End If
        Return False
    End Function

    Private Function ParcerProduit() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim codeProduit As Integer
        ' All four files get the same code, so their rows attach to one product.
        codeProduit = GestionDonnees.NewCode("PRODUIT")
        Dim pars As New FichierMajParcer(destination & "PRODUIT.TXT", codeProduit)
        If ( _
           pars.ParceFichier() _
           ) Then

            ' An exception, or a False result for the nutrient file, fails the import. The two
            ' other files hold only a header for a product without such rows, and ParceFichier
            ' returns False for them then, so their result is not checked.
            ' PRODUIT.TXT has already been parsed by then. On a
            ' retry, NewCode is called again.
            Try
                Dim pars2 = New FichierMajParcer(destination & "NUTRIMENT_PRODUIT.TXT", codeProduit)
                If Not pars2.ParceFichier() Then Return False
                pars2 = New FichierMajParcer(destination & "PRODUIT_OBJECTIF_MINERAL.TXT", codeProduit)
                pars2.ParceFichier()
                pars2 = New FichierMajParcer(destination & "PRODUIT_TYPE_FOURRAGE.TXT", codeProduit)
                pars2.ParceFichier()
            Catch ex As Exception
                ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                Return False
            End Try
            Return True
        End If
        Return False
    End Function

End Class
