''' <summary>
''' Maps validation outcomes to user-facing text. AfficherMessageErreur shows an information box for
''' each recognised TypeMessage error and returns False. Any other value returns True with no box,
''' so a caller can use the result directly as a validity flag. RenvoieMessage returns the
''' translated text of a confirmation question without displaying it.
''' </summary>
Module StandardMessages

    ''' <summary>
    ''' nom is spliced into several sentences before Traduire is called, so the text handed to
    ''' translation changes with nom. Codes whose message ignores nom still accept it.
    ''' </summary>
    Public Function AfficherMessageErreur(ByVal newMessage As TypeMessage, Optional ByVal nom As String = "") As Boolean

        Dim messageErreur As String
        Dim noErreur As TypeMessage
        Dim MessErrTitle As String

        noErreur = newMessage
        ' The caption is translated once and shared by every branch.
        MessErrTitle = Traduire("Erreur de saisie", False, False, "")

        Select Case noErreur
            Case TypeMessage.ERREUR_CHAMP_VIDE
                messageErreur = "Vous devez saisir un nom " & " " & nom & " !"
                MsgBox(Traduire(messageErreur, False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False
            Case TypeMessage.ERREUR_DOUBLON
                MsgBox(Traduire("Ce nom est déjà pris!", False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False
            Case TypeMessage.ERREUR_SELECTION
                messageErreur = "Vous devez sélectionner" & " " & nom & " !"
                MsgBox(Traduire(messageErreur, False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False
            Case TypeMessage.ERREUR_CHAMP_INCORRECT
                messageErreur = "Veuillez saisir" & " " & nom & " !"
                MsgBox(Traduire(messageErreur, False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False
            Case TypeMessage.ERREUR_CHAMP_RENSEIGNE
                messageErreur = nom & " " & "doit être renseigné !"
                MsgBox(Traduire(messageErreur, False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False
            Case TypeMessage.ERREUR_NOM_TECHNICIEN
                messageErreur = "Un technicien avec les mêmes nom et prénom existe déjà, vous ne pouvez choisir celui-ci !"
                MsgBox(Traduire(messageErreur, False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False
            Case TypeMessage.ERREUR_PRODUIT_COMPOSE_MYRIADE
                messageErreur = "Saisir la marge sur le mélange à la carte"
                MsgBox(Traduire(messageErreur, False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False
            Case TypeMessage.ERREUR_EST_REFERENCE
                messageErreur = "Ce nom de " & nom & " " & "est déjà référencé !"
                MsgBox(Traduire(messageErreur, False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False
            Case TypeMessage.ERREUR_PRODUIT_DOUBLON
                messageErreur = "Ce nom existe déjà dans les produits" & " " & nom & ", corrigez-le !"
                MsgBox(Traduire(messageErreur, False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False
            Case TypeMessage.ERREUR_NOM_RATION_FIN_ENGRAISSEMENT
                messageErreur = "Vous n'avez pas le droit de taper ~fin dans un nom de ration !"
                MsgBox(Traduire(messageErreur, False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False
            Case TypeMessage.ERREUR_NOM_RATION_ALTERNATIVE
                messageErreur = "Vous n'avez pas le droit de taper ~prec dans un nom de ration !"
                MsgBox(Traduire(messageErreur, False, False, ""), MsgBoxStyle.Information, MessErrTitle)
                Return False

            ' Any value not listed above passes silently.
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>The text of a validation question; the deletion question is the one the lists ask for a selected element.</summary>
    Public Function RenvoieMessage(ByVal message As EnumsApplication.TypeMessageValidation) As String
        ' Only DemandeDeSuppression has text; every other value falls through to the empty string
        ' below.
        Select Case message
            Case EnumsApplication.TypeMessageValidation.DemandeDeSuppression
                Return Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "")
        End Select
        Return ""
    End Function

End Module
