' Publishes a prepared update to the update server, then optionally mails the managers of the
' selected locations. Once the server accepts writes, it uploads the archive the preparation built
' for the same typeMaj. It then writes a small control file next to the archive in the local
' folder and uploads that as well. When MessageInformatif is set, each selected region or
' technician in ListeLocations gets a mail in its manager's language.
Imports System.IO
Imports System.Windows.Input
Imports Ionic.Zip

Public Class EnvoieMajInternet
    Implements IEnvoieMaj
    Public Sub EnvoieMaj(preparation As PreparationMaj, destinationMAJ As Location, typeMaj As ITypeMAJ) Implements IEnvoieMaj.EnvoieMaj


        Dim argumentMail As String
        Dim nomTech As String
        Dim prenomTech As String
        Dim categories As List(Of Categorie)
        Dim repDestinationInter As String

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' An empty result means the server is not writable. Nothing is uploaded then, no
        ' notification mail is sent, and the user is told.
        repDestinationInter = Connexion.ControleURLAccessibleEcriture(URLEcriture.SolviviaNouveau)
        If repDestinationInter <> "" Then

            ' Local path and remote folder come from the same preparation; GetChemin gives the
            ' region name plus a slash for a regional preparation and an empty string otherwise.
            Connexion.EcritureFichier(preparation.RenvoieRepInter(typeMaj) & "\" & preparation.GetNomArchive(typeMaj) & ".zip", preparation.GetNomArchive(typeMaj) & ".zip", repDestinationInter & "/" & preparation.GetChemin, False)

            'Ecriture du fichier de traitement

            Using sw As StreamWriter = New StreamWriter(preparation.RenvoieRepInter(typeMaj) & "/" & preparation.GetNomFichierMAJ(typeMaj), False)

                ' The first line is the archive's timestamp as FileDateTime formats it, so the
                ' archive must already exist locally here.
                sw.WriteLine(FileDateTime(preparation.RenvoieRepInter(typeMaj) & "\" & preparation.GetNomArchive(typeMaj) & ".zip"))
                If Not preparation.Silencieux Then      'Mise à jour alerte
                    sw.WriteLine("ALERTE")

                End If

                ' Only selected categories are kept, and when none is selected the CATEGORIES
                ' header is left out too, so the header never appears without codes.
                If destinationMAJ = Declarations.Location.NATIONAL And Not IsNothing(preparation.ListeCategories) Then
                    categories = New List(Of Categorie)
                    For Each cat In preparation.ListeCategories
                        If cat.Etat.EstSelectionne Then
                            categories.Add(cat)
                        End If
                    Next
                    If categories.Count > 0 Then
                        sw.WriteLine("CATEGORIES")
                        For Each cat As Categorie In categories

                            sw.WriteLine(cat.Code_categorie)
                        Next
                    End If
                End If

                ' Ecrase is read only for regional updates.
                If destinationMAJ = Location.REGIONAL Then
                    If preparation.Ecrase Then
                        sw.WriteLine("ECRASER_PRODUITS")
                    End If

                End If
            End Using

            Connexion.EcritureFichier(preparation.RenvoieRepInter(typeMaj) & "\" & preparation.GetNomFichierMAJ(typeMaj), preparation.GetNomFichierMAJ(typeMaj), repDestinationInter & "/" & preparation.GetChemin, False)

        Else
            ' The cursor is reset before the message box, and the method returns at once, so no
            ' control file is written and no mail is sent.
            Mouse.OverrideCursor = Cursors.Arrow
            FunctionsApplication.MsgBox(Traduire("Le site FTP n'est pas accessible, impossible de continuer !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        prenomTech = ""
        ' prenomTech starts empty and is used with the returned name in every mail signature
        ' below.
        nomTech = GestionDonnees.RenvoieNom(CODE_TECHNICIEN_BASE, "TECHNICIEN", prenomTech, "", "", False, True, False, "")

        If preparation.MessageInformatif Then
            If Not IsNothing(preparation.ListeLocations) Then
                For Each elementLocation In preparation.ListeLocations
                    If elementLocation.Etat.EstSelectionne Then
                        Dim responsableLocation As Technicien = Nothing
                        Dim destination As String = ""

                        ' A Region entry is resolved through RegionModel to reach its responsible;
                        ' any other entry is treated as a technician looked up by Code_technicien.
                        ' The word inserted into the subject differs between the two cases.
                        If TypeOf elementLocation Is Region Then
                            Dim codeLocation As Object
                            codeLocation = elementLocation.Code_region
                            Dim regionDestination As Region = RegionModel.GetElementByCode(CInt(codeLocation))
                            If Not IsNothing(regionDestination) Then
                                responsableLocation = regionDestination.ResponsableX
                            End If
                            destination = "nationales"
                        Else
                            Dim codeLocation As Object
                            codeLocation = elementLocation.Code_technicien
                            responsableLocation = TechnicienModel.GetElementByCode(CInt(codeLocation))
                            destination = "clientes"
                        End If

                        ' Entries whose responsible is not found are skipped silently. The subject
                        ' is joined with the destination word before translation, so each full
                        ' subject is translated in the responsible's language.
                        If Not IsNothing(responsableLocation) Then
                            argumentMail = preparation.Commentaire & vbNewLine & vbNewLine & vbNewLine & "         " & Traduire("Cordialement", False, False, responsableLocation.LangueX.Nom) & vbNewLine & vbNewLine
                            argumentMail &= "               " & prenomTech & " " & nomTech

                            Connexion.EnvoieMessageParMail(responsableLocation.Email, Traduire("Mise à jour de données " & destination & " sur Internet", False, False, responsableLocation.LangueX.Nom), argumentMail, "", False, False)

                        End If

                    End If
                Next
            End If

        End If

        ' Reached whether or not any mail was sent.
        Mouse.OverrideCursor = Cursors.Arrow

        FunctionsApplication.MsgBox(Traduire("Mise à jour Internet terminée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

    End Sub
End Class
