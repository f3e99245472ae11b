' Mails a prepared update archive, or each technician's password, to every technician in the
' preparation's ListeLocations. In normal mode the user may add a comment, and one shared body is
' built with a signature. A copy of the archive under its destination name is attached to that
' body. In password mode no comment is asked, and each mail carries only that technician's
' encrypted password. Addresses come from TechnicienModel by code; technicians without one are
' reported and skipped.
Imports System.IO
Imports System.Windows.Input

Public Class EnvoieMajNotes
    Implements IEnvoieMaj
    Public Sub EnvoieMaj(preparation As PreparationMaj, destinationMAJ As Location, typeMaj As ITypeMAJ) Implements IEnvoieMaj.EnvoieMaj
        Dim i As Integer
        Dim nbEnvois As Integer
        Dim argumentMail As String
        Dim emailTech As String
        Dim archiveEnvoie As String

        Dim nomTech As String
        Dim prenomTech As String
        Dim reponse As String
        Dim localisationMAJ As List(Of Technicien)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        argumentMail = ""
        reponse = ""
        ' ListeLocations is an IList assigned to a List(Of Technicien), so for this sender it must
        ' hold technicians.
        localisationMAJ = preparation.ListeLocations
        Mouse.OverrideCursor = Cursors.Wait

        If Not preparation.Pwd Then

            reponse = InputBox(Traduire("Commentaire à ajouter à votre message (<Entrée> si rien) :", False, False, ""), "")

        End If

        If Not preparation.Pwd Then
            ' The body opens with the current day in day/month/year format and is shared by all
            ' recipients of a normal send.
            argumentMail = "Le " & Format(Date.Now, "dd/MM/yyyy") & vbNewLine & vbNewLine

            If destinationMAJ = Location.TECHNICIEN Then
                argumentMail &= Traduire("Voici une mise à jour des fichiers techniciens", False, False, "") & NOM_APPLI & vbNewLine
            Else
                argumentMail &= Traduire("Voici une mise à jour des fichiers ", False, False, "") & NOM_APPLI & vbNewLine                                                                 'this is an update of updates files of lansatro    
            End If

            argumentMail &= Traduire("Le fichier joint doit être détaché sur le bureau ou dans le répertoire de l'application", False, False, "") & vbNewLine & vbNewLine
            argumentMail &= Traduire("Vous pourrez alors récupérer ces données simplement en lançant ", False, False, "") & NOM_APPLI & vbNewLine & vbNewLine
            argumentMail &= Traduire("S'il est déjà lancé, refermez-le et relancez-le", False, False, "")                                                                             'Please quit software NOM_APPLI before reopening it
            If reponse <> "" Then argumentMail &= vbNewLine & vbNewLine & reponse

            argumentMail &= vbNewLine & vbNewLine & vbNewLine & "         Cordialement" & vbNewLine & vbNewLine

            nomTech = ""
            prenomTech = GestionDonnees.RenvoieNom(CODE_TECHNICIEN_BASE, "TECHNICIEN", nomTech, "", "", False, True, False, "")
            argumentMail &= "               " & nomTech & " " & prenomTech
        End If

        ' The copy is made in both modes, though only normal mode attaches it. File.Copy without
        ' overwrite throws if a file with the destination name already exists.
        System.IO.File.Copy(preparation.RenvoieRepInter(typeMaj) & "\" & preparation.GetNomArchive(typeMaj) & ".zip", preparation.RenvoieRepInter(typeMaj) & "\" & preparation.GetNomArchiveDestination(typeMaj) & ".zip")
        archiveEnvoie = preparation.RenvoieRepInter(typeMaj) & "\" & preparation.GetNomArchiveDestination(typeMaj) & ".zip"

        nbEnvois = 0

        For i = 0 To localisationMAJ.Count - 1

            ' The address comes from the technician record fetched by code, not from the list
            ' entry itself.
            emailTech = TechnicienModel.GetElementByCode(CInt(localisationMAJ(i).Code_technicien)).Email
            If emailTech = "" Then EcritLog("L'email de " & localisationMAJ(i).Prenom & " " & localisationMAJ(i).Nom & " est vide !") Else EcritLog("L'email de " & localisationMAJ(i).Prenom & " " & localisationMAJ(i).Nom & " est " & emailTech)
            ' An empty address only gives a log line and a message box, and nbEnvois is not
            ' incremented for it.
            If emailTech = "" Then
                FunctionsApplication.MsgBox(localisationMAJ(i).Prenom & " " & localisationMAJ(i).Nom & Traduire(" : pas d'Email saisi !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Else

                nbEnvois = nbEnvois + 1
                If Not preparation.Pwd Then
                    ' The fifth argument is True only when nbEnvois reaches the list size, which
                    ' happens on the last entry and only if no earlier entry was skipped.
                    Connexion.EnvoieMessageParMail(emailTech, "Email " & NOM_APPLI & " - " & Date.Now.ToShortDateString, argumentMail, archiveEnvoie, (localisationMAJ.Count = nbEnvois), False)
                Else
                    ' In password mode the body is rebuilt for each technician: translated text,
                    ' the current year, then GestionPwd.Krypt applied to that technician's stored
                    ' Pwd.
                    argumentMail = Traduire("Voici votre mot de passe technicien " & NOM_APPLI, False, False, "") & CInt(Date.Now.Year) & " : " & GestionPwd.Krypt(TechnicienModel.GetElementByCode(CInt(localisationMAJ(i).Code_technicien)).Pwd)
                    argumentMail &= vbCr & vbCr & vbCr & Traduire("         Cordialement", False, False, "") & vbCr & vbCr
                    argumentMail &= Traduire("               Le métier Ruminants", False, False, "")
                    Connexion.EnvoieMessageParMail(emailTech, Traduire("Mot de passe " & NOM_APPLI, False, False, ""), argumentMail, "", (localisationMAJ.Count = nbEnvois), False)
                End If

            End If

        Next

        Mouse.OverrideCursor = Cursors.Arrow

        FunctionsApplication.MsgBox(Traduire("Fichiers envoyés !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

    End Sub
End Class
