''' <summary>
''' Shows the lines of ERR_RECUP.TXT from REP_TEMP in a list and offers to purge them on closing.
''' The constructor translates the form, sets the icon, and builds a title from the base directory,
''' base name, technician name and region name, then reads the file line by line if it exists. The
''' Fermer button asks first; on Yes it deletes ERR_RECUP.TXT and DOSPR_LIBRA.TXT in REPERTOIRE_BASE
''' before closing.
''' </summary>
Class ErreurRecuperation

    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitFermer()
        GestionApplication.ChangerIconeApplication(Me)
        Me.Title = NOM_APPLI & "    (" & REPERTOIRE_BASE & "\" & NOM_BASE & " - " & NOM_TECHNICIEN_BASE & ")"
        Me.Title &= " - " & GestionDonnees.RenvoieNom(CStr(CODE_REGION_BASE), "REGION", "", "", "", False, True, False, "")
        If VERSION_TEST Then
            Me.Title = Me.Title & " - VERSION DE TEST "
        End If

        ' Without the file the list stays empty and no error is raised.
        If System.IO.File.Exists(REP_TEMP & "ERR_RECUP.TXT") Then
            Using sr As New System.IO.StreamReader(REP_TEMP & "ERR_RECUP.TXT")
                Dim listeErreurs As New List(Of String)
                While Not sr.EndOfStream
                    listeErreurs.Add(sr.ReadLine())
                End While
                Me.lvErreurs.ItemsSource = listeErreurs
            End Using
        End If

    End Sub

    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        '@TRADUCTION
        If FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous purger les erreurs de récupération avant de quitter ?", False, False, ""), MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes Then
            System.IO.File.Delete(REPERTOIRE_BASE & "\DOSPR_LIBRA.TXT")
            System.IO.File.Delete(REP_TEMP & "ERR_RECUP.TXT")
        End If

        Me.Close()

    End Sub

End Class
