Imports System.Reflection
Imports System.IO
Imports Microsoft.Win32


Namespace Libra.Model
Public Class DemandeRecuperationLibra

    Public Sub New()
    End Sub

    Public Sub RecuperationLibra()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())


        Dim ProduitRegionals As New List(Of ProduitRegional)
        Dim Nutriments As New List(Of Nutriment)


        'on vérifie si le lecteur comporte un fichier Libra, on le colle dans le répertoire de la Base pour éviter les plantages
        If Dir(REPERTOIRE_BASE & "\DOSPR_LIBRA.TXT") = "" Then
            If Dir(REP_BUREAU & "\DOSPR_LIBRA.TXT") <> "" Then
                FileCopy(REP_BUREAU & "\DOSPR_LIBRA.TXT", REPERTOIRE_BASE & "\DOSPR_LIBRA.TXT")
                Kill(REP_BUREAU & "\DOSPR_LIBRA.TXT")
            End If
        End If

        'déclaration de la traduction pour toute la procédure

        For Each Fichier In {"\DOSPR_LIBRA.TXT", "\DOSPF_LIBRA.TXT"}


            Dim Translate As Boolean = True
            If Fichier = "\DOSPR_LIBRA.TXT" Then
                Translate = False
            End If

            If Dir(REP_BUREAU & Fichier) <> "" Then

                If Dir(REPERTOIRE_BASE & Fichier) = "" Then 'on teste la présence d'un fichier

                    'il n'y a pas de fichier d'import déjà présent dans le répertoire Base
                    'on le copie dans le répertoire de la base
                    FileCopy(REP_BUREAU & Fichier, REPERTOIRE_BASE & Fichier)
                    Kill(REP_BUREAU & Fichier)

                Else

                    'un fichier import est déjà présent, on teste la présence d'un fichier ils ne sont pas totalement traités
                    If REPERTOIRE_BASE <> REP_BUREAU Then
                        MsgBox(Traduire("Un fichier en provenance de LIBRA a été déposé sur le bureau.") & vbCrLf & _
                               Traduire("Je ne peux pas le traiter car l'ancien fichier est toujours là !") & vbCrLf & _
                               "(" & REPERTOIRE_BASE & Fichier)
                        'que voulez vous faire ?
                        If MsgBox(Traduire("Voulez-vous que je supprime l'ancien ?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            Kill(REPERTOIRE_BASE & Fichier)
                            FileCopy(REP_BUREAU & Fichier, REPERTOIRE_BASE & Fichier)
                            If Not DEVELOPPEUR Then Kill(REP_BUREAU & Fichier)

                        End If

                    End If
                End If
            End If

            If Dir(REPERTOIRE_BASE & Fichier) <> "" Then

                If ADMINISTRATEUR = False And EST_RESPONSABLE_NATION = False And EST_RESPONSABLE_REGION = False Then
                    'on ne peut  pas récupérer un fichier importé...
                    Dim Message As String = Traduire("Vous n'êtes pas responsable client, il est impossible de récupérer un fichier DOSPFlibra, je l'efface")
                    If Translate = False Then
                        Message = Replace(Message, "DOSPFlibra", "DOSPR_LIBRA")
                    End If
                    Kill(REPERTOIRE_BASE & Fichier)
                    MsgBox(Message)
                    Continue For

                End If

                If MsgBox(Traduire("Un fichier en provenance de la formulation est présent, voulez-vous le traiter ?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                    'we open a window for the valeur of nutriment,
                    Dim dialog = New WindowVide
                    Dim Affichage = New LansaTro.Libra.View.FormulesLIBRA(REPERTOIRE_BASE & Fichier, Translate)
                    dialog.Content = Affichage
                    dialog.ShowDialog()

                End If

            End If

        Next

    End Sub

    Public Shared Function DemandeFichierImport() As LansaTro.Libra.View.FormulesLIBRA

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim FichierImport As New OpenFileDialog
        '--- Filtre sur le type de fichier sélectionnable ---
        FichierImport.Filter = "Fichier texte (*.txt *.xml)|*.txt;*.xml;"
        FichierImport.FilterIndex = 0
        FichierImport.Multiselect = False 'sélectionner plusieurs fichiers
        FichierImport.Title = Traduire("Sélectionner le fichier à importer")

        '--- Valeur par défaut : dossier d'exportation ---
        FichierImport.InitialDirectory = System.IO.Path.GetFullPath(REP_BUREAU)

        If FichierImport.ShowDialog Then
            If FichierImport.CheckPathExists Then
                If FichierImport.CheckFileExists Then
                    Dim NomFichier As String

                    NomFichier = FichierImport.FileName
                    Return New LansaTro.Libra.View.FormulesLIBRA(NomFichier)

                End If
            End If
        End If

        Return Nothing

    End Function

End Class
End Namespace
