''' <summary>
''' Checks regional image updates for the region code given to the constructor. The region's Nom
''' serves as both the remote and the local subfolder. Archive and date file names come from the
''' ITypeMAJ passed in, with a Lornenia suffix when that edition is active. The last image update
''' date is read and reset through ParamViewModel. SauvegarderEtatMAJ writes DateMajASauvegarder to
''' the region's ParamRegion row.
''' </summary>
Public Class VerifierMAJImagesRegionaux
    Inherits IVerifierMAJDonnees

    Public Overrides Property DateMajASauvegarder As Date?

    Public Sub New(codeRegion As Integer)
        MyBase.New()
        Me.CodeRegion = codeRegion
    End Sub

    Public Overrides ReadOnly Property IsMAJImages As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function RenvoieSousDossier() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return RegionModel.GetElementByCode(CodeRegion).Nom
    End Function

    ''' <summary>
    ''' For Lornenia, DATE_MAJ_IMAGES.TXT becomes DATE_MAJ_IMAGES_LORNENIA.TXT. Replace is
    ''' case-sensitive here, so only an upper-case ".TXT" is rewritten.
    ''' </summary>
    Public Overrides Function GetNomFichierDate(typeMaj As ITypeMAJ) As Object
        Dim nomFichierDate As String = typeMaj.RenvoieNomImagesDate
        If GestionInterfaces.ApplicationJalveLio.Lornenia = True Then
            nomFichierDate = Replace(nomFichierDate, ".TXT", "_LORNENIA.TXT")
        End If
        Return nomFichierDate
    End Function

    Public Overrides Function GetNomArchive(typeMaj As ITypeMAJ) As Object
        ' For example, maj_donnees_images becomes maj_donnees_images_lornenia.
        Dim nomArchive As String = typeMaj.RenvoieNomImagesMAJ
        If GestionInterfaces.ApplicationJalveLio.Lornenia = True Then
            nomArchive = nomArchive & "_lornenia"
        End If
        Return nomArchive
    End Function

    Public Overrides Sub ForcerMaj()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            ' A failed reset is logged without a message and swallowed, so the caller continues as
            ' if it succeeded.
            ParamViewModel.ReinitialiserAJourDateMAJImageRegion()
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Overrides Function RenvoieDateMajBase() As Date?
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return ParamViewModel.RenvoieDateMajImageRegion(CodeRegion)
    End Function

    Public Overrides Function RenvoieSousDossierLocal() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return RegionModel.GetElementByCode(CodeRegion).Nom
    End Function

    Public Overrides Function GetPrepareMAJ() As PreparationMaj
        Return New PrepareMajRegional
    End Function

    Public Overrides Function RenvoieAdditifMAJLocal() As String
        Return CodeRegion
    End Function

    Public Overrides Sub SauvegarderEtatMAJ()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            ' SingleOrDefault gives Nothing when the region has no row and throws when it has
            ' several. The Catch below logs that case.
            Dim parametre = (From source In Declarations.db.ParamRegion Where source.Code_region = CodeRegion).SingleOrDefault
            If Not IsNothing(parametre) Then
                ' AndAlso binds tighter than OrElse, so the date is written when none is stored or
                ' when the new one is later. For example, a stored date of 10 March with a new
                ' date of 5 March stays unchanged.
                If Not IsNothing(parametre.Date_maj_region_img) _
                AndAlso DateMajASauvegarder > parametre.Date_maj_region_img _
                OrElse IsNothing(parametre.Date_maj_region_img) Then
                    parametre.Date_maj_region_img = DateMajASauvegarder
                End If
            Else
                ' A region without a row gets a new row holding the new date as given.
                parametre = New ParamRegion
                parametre.Code_region = CodeRegion
                parametre.Date_maj_region_img = DateMajASauvegarder

                Declarations.db.ParamRegion.InsertOnSubmit(parametre)
            End If
            Declarations.db.SubmitChanges()
        Catch ex As Exception
            ' Failures are only logged, so the caller is not told that the date was not saved.
            GestionApplication.EcritLog(ex.ToString)
        End Try
    End Sub
End Class
