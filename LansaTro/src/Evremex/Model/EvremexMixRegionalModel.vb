' Edits one regional mix at a time through two copies: _elementSource, the element as loaded or
' saved, and _elementEnCours, the working copy handed to the editor. Ajouter or Modifier must run
' first to set both. Enregistrer then validates, copies a newly chosen image into the
' illustrations folder, copies the working values onto the source and adds or updates it through
' EvremexRegionalMixRepository. Supprmer asks a FormuleController whether the mix may be deleted
' before removing it and its image file, while ChangerIllustration and RenvoieLogo choose and load
' the picture.
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Repository

Namespace Evremex.Model
Public Class EvremexMixRegionalModel
    ''' <summary>
    ''' Enregistrer writes the working values into this object and ModificationsApportee compares
    ''' against it.
    ''' </summary>
    Private _elementSource As EvremexMixRegional
    Private _elementEnCours As EvremexMixRegional

    Property ElementEnCours() As EvremexMixRegional
        Get
            Return _elementEnCours
        End Get
        Set(ByVal Value As EvremexMixRegional)
            ' Assigns only when FunctionsApplication.IsEquals returns False, so setting an equal
            ' value keeps the current instance.
            If Not FunctionsApplication.IsEquals(_elementEnCours, Value) Then
                _elementEnCours = Value
            End If
        End Set
    End Property

    Friend Function ChargerListeMixes() As List(Of EvremexMixRegional)
        Return EvremexRegionalMixRepository.GetListeMixes()
    End Function

    Public Function ModificationsApportee() As Boolean
        ' Needs both fields set by Ajouter or Modifier first; with _elementEnCours still Nothing
        ' this call throws.
        Return (Not _elementEnCours.EstEgal(_elementSource))
    End Function

    Friend Function Enregistrer() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim res As Boolean
        ' Order matters: Valider runs SetCodeMix for a new element before RecopierImage reads
        ' Code_evremex_mix_regional to name the image, and the image is renamed before CopyFrom so
        ' the source receives the new folder and file name.
        If Valider() Then
            RecopierImage()
            _elementSource.CopyFrom(_elementEnCours)
            ' Modifier sets IsModification to True, so an element opened for editing is updated,
            ' while one from Ajouter that never had the flag set is inserted.
            If Not _elementSource.IsModification Then
                EvremexRegionalMixRepository.AjouterMix(_elementSource)
            Else
                EvremexRegionalMixRepository.ModifierMix(_elementSource)
            End If
            res = True
        Else
            res = False
        End If
        Return res
    End Function

    Private Sub RecopierImage()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Runs only when another file was picked; the copy is named Option_<mix
        ' code>_<CODE_REGION_BASE><extension>, for example mix 12 with a .png file gives
        ' Option_12_ followed by the region code and .png.
        If _elementEnCours.Chemin_illustration <> _elementSource.Chemin_illustration Then
            Dim cheminImage As String = System.IO.Path.GetFileNameWithoutExtension(_elementEnCours.Dossier_illustration & _elementEnCours.Chemin_illustration)
            Dim nomImage As String = "Option_" & _elementEnCours.Code_evremex_mix_regional & "_" & CODE_REGION_BASE & System.IO.Path.GetExtension(_elementEnCours.Chemin_illustration)
            ' When the chosen file already has the target name, nothing is copied and the folder
            ' stays as it is.
            If nomImage <> _elementEnCours.Chemin_illustration Then
                ' File.Copy without the overwrite flag throws when the target exists, so an
                ' earlier image for the same mix is deleted first.
                If System.IO.File.Exists(FormuleController.GetDossierIllustrations & nomImage) Then
                    System.IO.File.Delete(FormuleController.GetDossierIllustrations & nomImage)
                End If
                System.IO.File.Copy(_elementEnCours.Dossier_illustration & _elementEnCours.Chemin_illustration, FormuleController.GetDossierIllustrations & nomImage)
                ' The working copy now points at the copied file, so CopyFrom stores the
                ' illustrations folder and the generated name.
                _elementEnCours.Dossier_illustration = FormuleController.GetDossierIllustrations
                _elementEnCours.Chemin_illustration = nomImage
            End If
        End If
    End Sub

    Friend Function Valider() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim res As Boolean
        If _elementEnCours.Valide Then
            ' SetCodeMix is called only for a new element; an element being modified keeps its
            ' code.
            If Not _elementEnCours.IsModification Then
                _elementEnCours.SetCodeMix()
            End If
            res = True
        Else
            res = False
        End If
        Return res
    End Function

    Friend Function Modifier(ByVal elementSelectionne As EvremexMixRegional) As EvremexMixRegional
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The selected object itself becomes the source rather than a copy, so Enregistrer's
        ' CopyFrom writes straight into the caller's object.
        _elementSource = elementSelectionne
        _elementSource.Dossier_illustration = FormuleController.GetDossierIllustrations
        _elementSource.IsModification = True
        ' The editor gets a separate copy, so edits leave the selected element untouched until
        ' Enregistrer.
        _elementEnCours = New EvremexMixRegional
        _elementEnCours.CopyFrom(_elementSource)
        Return _elementEnCours
    End Function

    Friend Function Ajouter() As EvremexMixRegional
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Both are new, so ModificationsApportee compares the working copy against a blank
        ' element.
        _elementEnCours = New EvremexMixRegional
        _elementSource = New EvremexMixRegional
        Return _elementEnCours
    End Function

    Friend Function Supprmer(ByVal elementSelectionne As EvremexMixRegional) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim element As EvremexMixRegional
        ' With Nothing, the element last opened by Modifier (or the blank one from Ajouter) is the
        ' one deleted.
        If Not IsNothing(elementSelectionne) Then
            element = elementSelectionne
        Else
            element = _elementSource
        End If
        If ValiderSuppressionPossible(element) Then
            If EvremexRegionalMixRepository.SupprimerMix(element) Then
                Try
                    ' A failed image deletion is ignored; the mix is already removed, so the
                    ' method still returns True.
                    System.IO.File.Delete(element.Dossier_illustration & element.Chemin_illustration)
                Catch ex As Exception

                End Try
                Return True
            Else
                Return False
            End If
        Else
            MsgBox(Traduire("Impossible de supprimer cette option, une formule au moins en fait partie !"))
            Return False
        End If
    End Function

    ''' <summary>
    ''' The answer comes from whichever repository EvremexService selects for this application.
    ''' </summary>
    Private Function ValiderSuppressionPossible(elementASupprimer As EvremexMixRegional) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim service As Repository.IEvremexRepository = EvremexService.RenvoieRepository()
        Dim controller As New FormuleController(service)
        Return controller.IsMixSupprimable(elementASupprimer.Code_evremex_mix_regional)
    End Function

    Friend Function ChangerIllustration() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim cheminImage As String = ChangerImage("Images (*.png *.jpg *.jpeg)|*.png;*.jpg;*.jpeg")
        ' An empty string means the dialog was cancelled or failed, and the working copy stays
        ' unchanged.
        If cheminImage <> "" Then
            _elementEnCours.Chemin_illustration = System.IO.Path.GetFileName(cheminImage)
            ' The folder is the full path with the file name text removed, e.g. C:\img\a.png gives
            ' Chemin a.png and Dossier C:\img\.
            _elementEnCours.Dossier_illustration = Replace(cheminImage, _elementEnCours.Chemin_illustration, "")
            Return True
        Else
            Return False
        End If
    End Function

    Private Function ChangerImage(ByVal filter As String, Optional initial As String = "") As String
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim FenetreOuvrir As New Microsoft.Win32.OpenFileDialog
        Dim rep As String
        Try
            FenetreOuvrir.Filter = filter
            FenetreOuvrir.FilterIndex = 0
            FenetreOuvrir.Multiselect = False
            FenetreOuvrir.Title = Traduire("Sélectionner l'image")
            ' REP_APPLI is preferred; the initial argument is used only when REP_APPLI is empty or
            ' does not exist.
            If REP_APPLI <> "" And IO.Directory.Exists(REP_APPLI) Then
                FenetreOuvrir.InitialDirectory = IO.Path.GetFullPath(REP_APPLI)
            ElseIf initial <> "" Then
                FenetreOuvrir.InitialDirectory = IO.Path.GetFullPath(initial)
            End If
            ' ShowDialog returns a nullable Boolean that is True only when the user confirms; the
            ' two Check properties are dialog options, True by default, that make the dialog
            ' refuse nonexistent paths.
            If FenetreOuvrir.ShowDialog() AndAlso FenetreOuvrir.CheckPathExists AndAlso FenetreOuvrir.CheckFileExists Then
                Try
                    rep = FenetreOuvrir.FileName
                Catch ex As Exception
                    Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                    rep = ""
                End Try
            Else
                rep = ""
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            rep = ""
        End Try
        ' Full path of the chosen file, or "" on cancel or on any exception, which is logged.
        Return rep
    End Function

    Friend Function RenvoieLogo() As System.Windows.Media.ImageSource
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' An empty folder and file name together mean no image, so Nothing is returned.
        If _elementEnCours.Dossier_illustration & _elementEnCours.Chemin_illustration <> "" Then
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                Dim defaultImage As Boolean = False
                ' A path that does not point to an existing file gives Nothing instead of an
                ' error.
                If Not IO.File.Exists(_elementEnCours.Dossier_illustration & _elementEnCours.Chemin_illustration) Then
                    defaultImage = True
                    If Not IO.File.Exists(_elementEnCours.Dossier_illustration & _elementEnCours.Chemin_illustration) Then
                        Return Nothing
                    End If
                End If

                Dim img As New System.Windows.Controls.Image
                Dim bmpImage As New System.Windows.Media.Imaging.BitmapImage()
                bmpImage.BeginInit()
                If Not defaultImage Then
                    ' OnLoad reads the whole file at EndInit so it is not kept locked, and
                    ' IgnoreImageCache forces a fresh read after RecopierImage has replaced a file
                    ' of the same name.
                    bmpImage.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                    bmpImage.CreateOptions = System.Windows.Media.Imaging.BitmapCreateOptions.IgnoreImageCache
                End If
                bmpImage.UriSource = New Uri(_elementEnCours.Dossier_illustration & _elementEnCours.Chemin_illustration, UriKind.RelativeOrAbsolute)
                bmpImage.EndInit()
                img.Stretch = System.Windows.Media.Stretch.Fill
                ' Any failure while building the bitmap is logged and sent, and Nothing is
                ' returned.
                Return bmpImage
            Catch ex As Exception
                EcritLog(ex.Message)
                EnvoieLog(True)
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function
End Class
End Namespace
