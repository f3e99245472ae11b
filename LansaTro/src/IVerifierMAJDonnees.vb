''' <summary>
''' Base of the update checks of one level (world, world products, national, regional, regional
''' technicians, technician, regional images). Each level names its site folder, its date file
''' and archive, reads and saves its update date, and can force the next update (ForcerMaj).
''' The date on the site is the first line of the level's date file.
''' </summary>
Public MustInherit Class IVerifierMAJDonnees
    Inherits BaseViewModel

    ''' <summary>The region checked, for the regional levels.</summary>
    Public Property CodeRegion As Integer

    Public MustOverride Property DateMajASauvegarder As Date?
    Public MustOverride Sub ForcerMaj()
    Public MustOverride Sub SauvegarderEtatMAJ()
    Public MustOverride Function GetNomFichierDate(ByVal typeMaj As ITypeMAJ) As Object
    Public MustOverride Function GetNomArchive(ByVal typeMaj As ITypeMAJ) As Object
    Public MustOverride Function RenvoieDateMajBase() As Date?
    Public MustOverride Function GetPrepareMAJ() As PreparationMaj

    ''' <summary>The level's folder on the site, the one its preparation writes to.</summary>
    Public Overridable Function RenvoieSousDossier() As String
        Return ""
    End Function

    Public Overridable Function RenvoieSousDossierLocal() As String
        Return ""
    End Function

    Public Overridable Function RenvoieAdditifMAJLocal() As String
        Return ""
    End Function

    Public Overridable ReadOnly Property IsMAJImages As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The date of the level's last update on the site, read from its date file; Date.MinValue
    ''' when the file cannot be read or holds no date. The second flag is not used here.
    ''' </summary>
    Public Function RenvoieDateMajInternet(ByVal typeMaj As ITypeMAJ, ByVal synchro As Boolean, ByVal forcer As Boolean) As Nullable(Of DateTime)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim nomFichier As String = CStr(GetNomFichierDate(typeMaj))
        Try
            If IO.File.Exists(REP_TEMP & nomFichier) Then IO.File.Delete(REP_TEMP & nomFichier)
            If Connexion.LectureFichier(RenvoieSousDossier(), nomFichier, REP_TEMP, synchro) AndAlso IO.File.Exists(REP_TEMP & nomFichier) Then
                Dim dateLue As String
                Using lecteur As New IO.StreamReader(REP_TEMP & nomFichier)
                    dateLue = lecteur.ReadLine()
                End Using
                If IsDate(dateLue) Then Return CDate(dateLue)
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return DateTime.MinValue
    End Function
End Class
