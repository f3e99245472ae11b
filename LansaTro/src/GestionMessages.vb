''' <summary>
''' Shows the ration-checking warnings, each as a modal OK-only message box whose text goes through
''' Traduire first. Most of these routines read GestionInterfaces.ApplicationJalveLio.Lornenia and
''' pick one of two wordings: one with fixed nutrient names, or one built from translated pieces
''' plus nutrient abbreviations fetched by RenvoieNom. The routines keep no state and test no ration
''' data themselves, so the caller decides when each warning applies and may call them in any order.
''' </summary>
Public Class GestionMessages

    Public Shared Sub AfficheAvertissementMSTI()
        ' When Lornenia is set, the message names the limit MSI; otherwise it names it MSTI.
        ' Nothing else differs.
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            MsgBox(Traduire("Attention, la MSI imposée dépasse la capacité d'ingestion !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            MsgBox(Traduire("Attention, la MSTI imposée dépasse la capacité d'ingestion !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' This wording asks whether a mineral is in the ration, while
    ''' AfficheAvertissementPCaAvecMineral gives the bare warning, so the caller chooses between
    ''' them.
    ''' </summary>
    Public Shared Sub AfficheAvertissementPCaSansMineral()
        MsgBox(Traduire("Attention, les besoins en P et Ca ne sont pas couverts, avez-vous mis un minéral dans votre ration ?", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
    End Sub

    Public Shared Sub AfficheAvertissementPCaAvecMineral()
        MsgBox(Traduire("Attention, les besoins en P et Ca ne sont pas couverts !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
    End Sub

    Public Shared Sub AfficheAvertissementMGR()
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            MsgBox(Traduire("Ration riche en MG-Rum, vérifier la fibrosité de la ration, le risque acidogène et sécuriser en MA-Flash ", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            ' The sentence is built from three separately translated fragments plus the
            ' abbreviation that RenvoieNom returns for nutrient 99, so the abbreviation follows
            ' the nutrient table; the closing full stop is not translated.
            MsgBox(Traduire("Vérifier la fibrosité de la ration, le ", False, False, "") & Traduire("GpH", False, False, "") & Traduire(" et sécuriser en ", False, False, "") & RenvoieNom(99, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION") & ".", MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub

    Public Shared Sub AfficheAvertissementGpH()
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            MsgBox(Traduire("La ration proposée peut présenter un risque d'acidose : contrôler les GL-Flash, vérifier l'apport de fibres et de levures ", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            ' The abbreviation of nutrient 23 sits between two untranslated " : " separators.
            MsgBox(Traduire("La ration proposée peut présenter un risque d'acidose", False, False, "") & " : " & RenvoieNom(23, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION") & " : " & Traduire("Contrôler les apports, vérifier l'apport de fibres, apports de levures Proficell", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub

    Public Shared Sub AfficheAvertissementUFL()
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            MsgBox(Traduire("Attention : déséquilibre en énergie et/ou en protéines => risque au niveau de la digestibilité du lait", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            MsgBox(Traduire("Attention : déséquilibre en énergie et/ou en protéines => risque au niveau de la digestibilité du lait", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub

    Public Shared Sub AfficheAvertissementMPRc()
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            MsgBox(Traduire("ATTENTION : le niveau de Ma-Rum est trop faible, le rumen ne peux pas fonctionner correctement, la prédiction de la performance est donc imprécise", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            ' The abbreviation of nutrient 81 goes between two translated halves of the sentence.
            MsgBox(Traduire("ATTENTION : le niveau de ", False, False, "") & RenvoieNom(81, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION") & Traduire(" est trop faible, le rumen ne peut pas fonctionner correctement, la prédiction de la performance est donc imprécise", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub

    Public Shared Sub AfficheAvertissementRationVide()
        ' There is one wording, whatever Lornenia says.
        MsgBox(Traduire("Attention, il n'y a aucun fourrage dans cette ration, cela n'a pas de sens.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
    End Sub
End Class
