Imports System.IO
Imports System.Text

''' <summary>
''' Fetches and loads the data updates that PreparationMaj publishes. For each level
''' (IVerifierMAJDonnees) the date on the site is compared with the date kept in the base; a newer
''' archive is downloaded into REP_APPLI\&lt;folder of the type&gt;\&lt;local subfolder of the level&gt;,
''' unzipped, its tables loaded through RecuperationMAJ, and the level's date saved.
''' </summary>
Public Class GestionMAJDonnees

    Public Property TypeMAJ As ITypeMAJ

    ''' <summary>Test builds read the test files, as PreparationMaj writes them.</summary>
    Public Sub New()
        If VERSION_TEST Then TypeMAJ = New TypeMAJTest Else TypeMAJ = New TypeMAJProduction
    End Sub

    Public Sub New(ByVal typeMaj As ITypeMAJ)
        Me.TypeMAJ = typeMaj
    End Sub

    ''' <summary>
    ''' The technician files. PrepareMajTechnicien publishes them for production only. With forcer,
    ''' they are loaded even when the date on the site is not newer than the base's.
    ''' </summary>
    Public Sub VerifierMAJTechnicien(Optional ByVal forcer As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        RecupererMAJ(New VerifierMAJTechnicien, New TypeMAJProduction, forcer)
        ' Offline nothing was checked, so GestionMAJEcranPrincipal tries again later.
        If CONNEXION_ADSL_OUVERTE Then MAJ_TECHNICIEN_VERIFIE = True
    End Sub

    ''' <summary>The data files of every level, world first, the base's region last.</summary>
    Public Sub VerifierMAJTxt()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        For Each verifier As IVerifierMAJDonnees In New IVerifierMAJDonnees() {New VerifierMAJMondiaux, New VerifierMAJProduitsMondiaux, New VerifierMAJNationaux,
                                                                             New VerifierMAJRegionaux(CODE_REGION_BASE), New VerifierMAJTechniciensRegionaux(CODE_REGION_BASE)}
            RecupererMAJ(verifier, TypeMAJ, False)
        Next
    End Sub

    ''' <summary>
    ''' Returns True when the level's archive was found (desktop, application folder or site) and
    ''' loaded. A failure is logged and the level's date is left as it was.
    ''' </summary>
    Private Function RecupererMAJ(ByVal verifier As IVerifierMAJDonnees, ByVal typeMaj As ITypeMAJ, ByVal forcer As Boolean) As Boolean
        Try
            Dim nomArchive As String = CStr(verifier.GetNomArchive(typeMaj)) & ".zip"
            Dim nomArchiveMail As String = verifier.GetPrepareMAJ().GetNomArchiveDestination(typeMaj) & ".zip"
            Dim repLocal As String = REP_APPLI & "\" & typeMaj.RenvoieNomDossier & "\" & verifier.RenvoieSousDossierLocal()
            If Not Directory.Exists(repLocal) Then Directory.CreateDirectory(repLocal)
            Dim dateMaj As Date? = Nothing

            ' An archive detached from a mail (EnvoieMajNotes, under its destination name) on the
            ' desktop or in the application folder is taken first, dated by its file.
            For Each repMail In {REP_BUREAU, REP_APPLI}
                If File.Exists(repMail & "\" & nomArchiveMail) Then
                    dateMaj = File.GetLastWriteTime(repMail & "\" & nomArchiveMail)
                    File.Copy(repMail & "\" & nomArchiveMail, repLocal & "\" & nomArchive, True)
                    File.Delete(repMail & "\" & nomArchiveMail)
                    Exit For
                End If
            Next

            If IsNothing(dateMaj) Then
                If Not CONNEXION_ADSL_OUVERTE Then Return False
                dateMaj = verifier.RenvoieDateMajInternet(typeMaj, False, forcer)
                If dateMaj = DateTime.MinValue Then Return False
                Dim dateBase As Date? = verifier.RenvoieDateMajBase()
                If Not forcer AndAlso Not IsNothing(dateBase) AndAlso dateMaj <= dateBase Then Return False
                LireMarqueur(REP_TEMP & CStr(verifier.GetNomFichierDate(typeMaj)))
                If File.Exists(repLocal & "\" & nomArchive) Then File.Delete(repLocal & "\" & nomArchive)
                If Not Connexion.LectureFichier(verifier.RenvoieSousDossier(), nomArchive, repLocal & "\", False) OrElse Not File.Exists(repLocal & "\" & nomArchive) Then Return False
            End If

            ' The previous files are removed, so only the tables of this archive are loaded.
            For Each ancien In Directory.GetFiles(repLocal, "*.TXT")
                File.Delete(ancien)
            Next
            If ExtractArchive(repLocal & "\" & nomArchive, repLocal) <> EtatArchive.ExtractionOk Then Return False
            File.Delete(repLocal & "\" & nomArchive)

            Dim fichiers As New List(Of String)
            For Each fichier In Directory.GetFiles(repLocal, "*.TXT")
                Dim nom As String = UCase(Path.GetFileNameWithoutExtension(fichier))
                If nom <> "ETAT_MAJ" AndAlso nom <> "DATESDIF" AndAlso Not nom.EndsWith("_2") Then fichiers.Add(nom)
            Next
            If fichiers.Count = 0 Then Return False

            Dim ecran As RecuperationMAJ
            If TypeOf verifier Is VerifierMAJNationaux Then
                ecran = New RecuperationMAJ(typeMaj, "", verifier.RenvoieSousDossierLocal(), Nothing, forcer, fichiers)
            ElseIf verifier.CodeRegion <> 0 Then
                Dim regions = (From source In db.ParamRegion Where source.Code_region = verifier.CodeRegion Select source).ToList
                ' Before its first update the region has no ParamRegion row yet.
                If regions.Count = 0 Then regions.Add(New ParamRegion With {.RegionX = RegionModel.GetElementByCode(verifier.CodeRegion), .Code_region = verifier.CodeRegion})
                ecran = New RecuperationMAJ(typeMaj, "", "", regions, forcer, fichiers)
            Else
                ecran = New RecuperationMAJ(typeMaj, verifier.RenvoieSousDossierLocal(), forcer, fichiers)
            End If
            If Not ecran.InitBase() Then Return False
            ecran.ShowDialog()

            verifier.DateMajASauvegarder = dateMaj
            verifier.SauvegarderEtatMAJ()
            Return True
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the categories that EnvoieMajInternet lists after the date of a national update, the
    ''' ones whose products may be updated (ListeCategoriesAMAJ, read by ListeProduitsMajAuto).
    ''' </summary>
    Private Sub LireMarqueur(ByVal fichierDate As String)
        If Not File.Exists(fichierDate) Then Exit Sub
        Dim lignes = File.ReadAllLines(fichierDate)
        Dim categories As Boolean = False
        For i = 1 To lignes.Length - 1
            Dim ligne As String = Trim(lignes(i))
            If ligne = "CATEGORIES" Then
                categories = True
                ListeCategoriesAMAJ = New List(Of Integer)
            ElseIf categories AndAlso IsNumeric(ligne) Then
                ListeCategoriesAMAJ.Add(CInt(ligne))
            Else
                categories = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads one table from the file written by GenerationFichier (REPERTOIRE\TABLE.TXT: a header of
    ''' column names, then one tab-separated row per line, line breaks as ☺). Its UTF-8 copy
    ''' TABLE_2.TXT is used when present. The table's rows are first removed with the given query,
    ''' or all of them when none is given. Columns the local table lacks are left out.
    ''' </summary>
    Public Sub RecupereFichierTexte(ByVal nomFichier As String, ByVal repertoire As String, ByVal onForce As Boolean,
                                    Optional ByVal suppression As Boolean = False, Optional ByVal requeteSuppression As String = "",
                                    Optional ByVal codeRegion As Integer = 0)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not ExisteTable(nomFichier) Then Exit Sub
        Dim chemin As String = repertoire & nomFichier & ".TXT"
        Dim encodage As Encoding = Encoding.Default
        If File.Exists(repertoire & nomFichier & "_2.TXT") Then
            chemin = repertoire & nomFichier & "_2.TXT"
            encodage = Encoding.UTF8
        End If
        Dim champs As List(Of String) = RenvoieChampsTable(nomFichier)
        Dim table As String = "[" & Replace(nomFichier, "]", "]]") & "]"

        Using lecteur As New StreamReader(chemin, encodage)
            Dim entete As String() = lecteur.ReadLine().Split(ControlChars.Tab)
            Dim colonnes As New List(Of Integer)
            Dim noms As New List(Of String)
            Dim types As New List(Of String)
            Dim schema As New FichierMajParcer(chemin, 0)
            For i = 0 To entete.Length - 1
                If champs.Contains(UCase(entete(i))) Then
                    colonnes.Add(i)
                    noms.Add("[" & entete(i) & "]")
                    types.Add(LCase(schema.RenvoieTypeCurrentTable(nomFichier, entete(i))))
                End If
            Next
            If colonnes.Count = 0 Then Exit Sub

            If suppression AndAlso requeteSuppression <> "" Then
                myBaseConnector.LanceRequete(requeteSuppression)
            Else
                myBaseConnector.LanceRequete("DELETE FROM " & table)
            End If

            Dim marques As New List(Of String)
            For i = 0 To colonnes.Count - 1
                marques.Add("{" & i & "}")
            Next
            Dim requete As String = "INSERT INTO " & table & " (" & String.Join(",", noms) & ") VALUES (" & String.Join(",", marques) & ")"

            While Not lecteur.EndOfStream
                Dim ligne As String() = lecteur.ReadLine().Split(ControlChars.Tab)
                Dim valeurs(colonnes.Count - 1) As Object
                For i = 0 To colonnes.Count - 1
                    Dim valeur As String = If(colonnes(i) < ligne.Length, ligne(colonnes(i)), "")
                    valeurs(i) = ValeurTypee(Replace(valeur, "☺", vbNewLine), types(i))
                Next
                Try
                    db.ExecuteCommand(requete, valeurs)
                Catch ex As Exception
                    Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                End Try
            End While
        End Using
    End Sub

    ''' <summary>
    ''' The text as GenerationFichier wrote it (in the culture ChangerCultureInfo sets) back to a
    ''' value of the column's type; "" is null. Without a known type only Vrai/Faux/True/False are
    ''' read as booleans.
    ''' </summary>
    Private Shared Function ValeurTypee(ByVal valeur As String, ByVal typeColonne As String) As Object
        If valeur = "" Then Return Nothing
        If typeColonne = "bit" OrElse typeColonne = "" Then
            Select Case valeur
                Case "True", "Vrai" : Return True
                Case "False", "Faux" : Return False
            End Select
        End If
        Select Case typeColonne
            Case "datetime" : If IsDate(valeur) Then Return CDate(valeur)
            Case "int", "bigint", "smallint", "tinyint" : If IsNumeric(valeur) Then Return CLng(valeur)
            Case "real", "float", "numeric", "decimal", "money" : If IsNumeric(valeur) Then Return CDbl(valeur)
        End Select
        Return valeur
    End Function
End Class
