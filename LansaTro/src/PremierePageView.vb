' View model for the opening page where the user picks a breeder (Eleveur), then a workshop
' (Atelier), then optionally a saved or archived calculation (Calcul) before a ration is built.
' Selections cascade through the property setters: a new breeder reloads the ateliers, a single
' atelier is selected automatically, and each atelier change reloads the calculation lists.
' Visibility properties show or hide each level. Valider later copies the chosen breeder, atelier
' and calculation into the two Ration objects supplied by the caller. RechargerPremiereEtape
' rebuilds the lists and restores the previous selections by their codes.
Imports System.Windows

Public Class PremierePageView
    Inherits MyBaseViewModel


    Private _listeEleveurs As List(Of Eleveur)
    Public Property ListeEleveurs As List(Of Eleveur)
        Get
            Return _listeEleveurs
        End Get
        Set(ByVal value As List(Of Eleveur))
            _listeEleveurs = value
            OnPropertyChanged("ListeEleveurs")
        End Set
    End Property

    Private _selectedEleveur As Eleveur
    ''' <summary>
    ''' The setter first collapses the modify button, then, for a non-null breeder, shows it again
    ''' unless Icownic is set. ChargerMethodeAdditive runs before ChargerListeAtelier, so it still
    ''' sees the previous ateliers. ChargerListeAtelier then replaces the list and may select the
    ''' only atelier, which already reloads the calculations before ChargerListeCalculs runs again.
    ''' Assigning Nothing only collapses the button and leaves the atelier and calculation lists as
    ''' they were.
    ''' </summary>
    Public Property SelectedEleveur As Eleveur
        Get
            Return _selectedEleveur
        End Get
        Set(ByVal value As Eleveur)
            _selectedEleveur = value
            OnPropertyChanged("SelectedEleveur")
            BtnModifierEleveurVisibility = Visibility.Collapsed
            If Not IsNothing(SelectedEleveur) Then
                EcritLog(SelectedEleveur.Nom_exploitation)
                If Not GestionInterfaces.ApplicationJalveLio.Icownic Then BtnModifierEleveurVisibility = Visibility.Visible
                ChargerMethodeAdditive()
                ChargerListeAtelier()
                ChargerListeCalculs()
            End If
        End Set
    End Property

    Private _btnModifierEleveurVisibility As Visibility
    Public Property BtnModifierEleveurVisibility As Visibility
        Get
            Return _btnModifierEleveurVisibility
        End Get
        Set(ByVal value As Visibility)
            _btnModifierEleveurVisibility = value
            OnPropertyChanged("BtnModifierEleveurVisibility")
        End Set
    End Property

    Private _btnAjouterEleveurVisibility As Visibility
    ''' <summary>
    ''' Computed from Icownic on each read and never notified, so a binding sees whatever value is
    ''' current when it reads it.
    ''' </summary>
    Public ReadOnly Property BtnAjouterEleveurVisibility() As Visibility
        Get
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property
    Private _listeAteliers As List(Of Atelier)
    Public Property ListeAteliers As List(Of Atelier)
        Get
            Return _listeAteliers
        End Get
        Set(ByVal value As List(Of Atelier))
            _listeAteliers = value
            OnPropertyChanged("ListeAteliers")
        End Set
    End Property
    Private _selectedAtelier As Atelier
    ''' <summary>
    ''' Every assignment, Nothing included, calls ChargerListeCalculs, which does nothing unless a
    ''' breeder and an atelier are both set.
    ''' </summary>
    Public Property SelectedAtelier As Atelier
        Get
            Return _selectedAtelier
        End Get
        Set(ByVal value As Atelier)
            _selectedAtelier = value
            OnPropertyChanged("SelectedAtelier")
            ChargerListeCalculs()
        End Set
    End Property

    Private _atelierVisibility As Visibility
    Public Property AtelierVisibility As Visibility
        Get
            Return _atelierVisibility
        End Get
        Set(ByVal value As Visibility)
            _atelierVisibility = value
            OnPropertyChanged("AtelierVisibility")
        End Set
    End Property
    Private _calculVisibility As Visibility
    Public Property CalculVisibility As Visibility
        Get
            Return _calculVisibility
        End Get
        Set(ByVal value As Visibility)
            _calculVisibility = value
            OnPropertyChanged("CalculVisibility")
        End Set
    End Property
    Private _CalculSauvegardeVisibility As Visibility
    Public Property CalculSauvegardeVisibility As Visibility
        Get
            Return _CalculSauvegardeVisibility
        End Get
        Set(ByVal value As Visibility)
            _CalculSauvegardeVisibility = value
            OnPropertyChanged("CalculSauvegardeVisibility")
        End Set
    End Property
    Private _CalculArchiveVisibility As Visibility
    Public Property CalculArchiveVisibility As Visibility
        Get
            Return _CalculArchiveVisibility
        End Get
        Set(ByVal value As Visibility)
            _CalculArchiveVisibility = value
            OnPropertyChanged("CalculArchiveVisibility")
        End Set
    End Property

    ''' <summary>
    ''' OptCalculNouveauClick is raised by ChargerListeCalculs whenever it forces the
    ''' new-calculation option on.
    ''' </summary>
    Public Event OptCalculNouveauClick()
    Public Event OptCalculOuvertureClick()

    Private _listeCalculs As List(Of Calcul)
    Public Property ListeCalculs As List(Of Calcul)
        Get
            Return _listeCalculs
        End Get
        Set(ByVal value As List(Of Calcul))
            _listeCalculs = value
            OnPropertyChanged("ListeCalculs")
        End Set
    End Property

    Private _selectedCalcul As Calcul
    ''' <summary>
    ''' This is the record Valider copies from; changing it loads nothing by itself.
    ''' </summary>
    Public Property SelectedCalcul As Calcul
        Get
            Return _selectedCalcul

        End Get
        Set(ByVal value As Calcul)
            _selectedCalcul = value
            OnPropertyChanged("SelectedCalcul")
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True. Valider maps it inversely onto EffacerNutrimentsCalcul, so True gives
    ''' False.
    ''' </summary>
    Private _chkConserverNutriments As Boolean = True
    Public Property ChkConserverNutriments As Boolean
        Get
            Return _chkConserverNutriments
        End Get
        Set(ByVal value As Boolean)
            _chkConserverNutriments = value
            OnPropertyChanged("ChkConserverNutriments")
        End Set
    End Property
    ''' <summary>
    ''' Returns False when no breeder or atelier is selected, or when the open or archive option is
    ''' checked with no calculation selected; otherwise it returns True. Both rations are changed in
    ''' place, and an early False can still leave Code_methode_calcul = 1 and EleveurX already
    ''' written on rationEnCours.
    ''' </summary>
    Friend Function Valider(ByRef RationSource As Ration, ByRef rationEnCours As Ration) As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Set before anything is loaded. When a saved calculation is opened, CopyFrom below may
        ' overwrite it, and the test near the end reads the loaded value.
        rationEnCours.Code_methode_calcul = 1
        'methode additive par defaut
        If Not IsNothing(SelectedEleveur) Then
            rationEnCours.EleveurX = SelectedEleveur
        Else
            Return False
        End If

        If Not IsNothing(SelectedAtelier) Then
            rationEnCours.CodeAtelier = SelectedAtelier.Code_atelier
        Else
            Return False
        End If

        ' For a new calculation only these flags change. If neither the open nor the archive
        ' option is also checked, nothing is loaded and True is returned.
        If OptCalculNouveauChecked = True Then
            rationEnCours.CreationCalcul = True
            rationEnCours.CritereTypeRationChoisi = False
        End If



        ' Checked before the reflection loop, because that loop reads SelectedCalcul and would
        ' fail on Nothing.
        If (OptCalculOuvertureChecked AndAlso IsNothing(SelectedCalcul)) Or (OptCalculArchiveChecked AndAlso IsNothing(SelectedCalcul)) Then Return False
        If OptCalculOuvertureChecked = True Or OptCalculArchiveChecked Then
            'Copie des propriétés du calcul selectionné dans RationSource
            For Each p As System.Reflection.PropertyInfo In SelectedCalcul.GetType.GetProperties
                Try
                    ' Each public property of the Calcul is copied by name onto RationSource. Any
                    ' SetValue that throws, for example because the target type lacks the property
                    ' or refuses the value, is swallowed, so only the properties that can be
                    ' written are transferred.
                    p.SetValue(RationSource, p.GetValue(SelectedCalcul, Nothing), Nothing)
                Catch ex As Exception

                End Try
            Next
            ' CodeAtelier is taken from the current selection rather than the copied record.
            ' InitialiserPremiereEtape runs on the source before rationEnCours copies it, so both
            ' rations start from the same prepared state.
            RationSource.CodeAtelier = SelectedAtelier.Code_atelier
            RationSource.InitialiserPremiereEtape()
            rationEnCours.CopyFrom(RationSource)
            rationEnCours.ChargementCalcul = True
            ' CODE_CALCUL_EN_COURS is state shared outside this class and receives the code of the
            ' calculation just loaded.
            CODE_CALCUL_EN_COURS = rationEnCours.Code_calcul

            'Chargement Finition Engraissement
            If Not IsNothing(rationEnCours.Code_calcul_fin) _
                AndAlso Val(rationEnCours.Code_calcul_fin) <> 0 Then
                ' Reached only when Code_calcul_fin has a value whose Val is non-zero, so a code
                ' of 0 skips it. If the lookup returns Nothing, both rations keep their existing
                ' RationFinEngraissement.
                Dim Ration_Fin_Engraissement As Calcul = CalculRepository.GetElementByCode(rationEnCours.Code_calcul_fin.Value, -1, -1)
                If Not IsNothing(Ration_Fin_Engraissement) Then
                    ' A fresh Ration is created on each side before copying, so the finishing
                    ' ration never shares an instance with an earlier load.
                    RationSource.RationFinEngraissement = New Ration()
                    rationEnCours.RationFinEngraissement = New Ration()
                    For Each p As System.Reflection.PropertyInfo In Ration_Fin_Engraissement.GetType.GetProperties
                        Try
                            p.SetValue(RationSource.RationFinEngraissement, p.GetValue(Ration_Fin_Engraissement, Nothing), Nothing)
                        Catch ex As Exception

                        End Try
                    Next
                    RationSource.RationFinEngraissement.CodeAtelier = SelectedAtelier.Code_atelier
                    rationEnCours.RationFinEngraissement.CopyFrom(RationSource.RationFinEngraissement)
                    rationEnCours.RationFinEngraissement.ChargementCalcul = True
                End If
            End If
            'Chargement Alternative
            If Not IsNothing(rationEnCours.Code_calcul_prec) _
               AndAlso Val(rationEnCours.Code_calcul_prec) <> 0 Then
                ' Follows the same pattern as the finishing ration, driven by Code_calcul_prec. It
                ' also sets PermutationEffectuee on both rations, but only when the linked
                ' calculation is found.
                Dim Ration_Precedent As Calcul = CalculRepository.GetElementByCode(rationEnCours.Code_calcul_prec.Value, -1, -1)
                If Not IsNothing(Ration_Precedent) Then
                    RationSource.RationAlternative = New Ration()
                    rationEnCours.RationAlternative = New Ration()
                    For Each p As System.Reflection.PropertyInfo In Ration_Precedent.GetType.GetProperties
                        Try
                            p.SetValue(RationSource.RationAlternative, p.GetValue(Ration_Precedent, Nothing), Nothing)
                        Catch ex As Exception

                        End Try
                    Next
                    RationSource.PermutationEffectuee = True
                    rationEnCours.PermutationEffectuee = True
                    RationSource.RationAlternative.CodeAtelier = SelectedAtelier.Code_atelier
                    rationEnCours.RationAlternative.CopyFrom(RationSource.RationAlternative)
                    rationEnCours.RationAlternative.ChargementCalcul = True
                End If
            End If
            ' Read after CopyFrom, so MethodeAdditive follows the method stored in the loaded
            ' calculation; for example, a stored value of 2 gives False.
            If rationEnCours.Code_methode_calcul = 1 Then
                rationEnCours.CorrectionViewModel.MethodeAdditive = True
            Else
                rationEnCours.CorrectionViewModel.MethodeAdditive = False
            End If
            If ChkConserverNutriments Then
                rationEnCours.EffacerNutrimentsCalcul = False
            Else
                rationEnCours.EffacerNutrimentsCalcul = True
            End If
            ' Only the load path sets this flag to True; the new-calculation path set it to False
            ' above.
            rationEnCours.CritereTypeRationChoisi = True
        End If
        Return True
    End Function


    Private _optCalculNouveauChecked As Boolean
    Public Property OptCalculNouveauChecked As Boolean
        Get
            Return _optCalculNouveauChecked
        End Get
        Set(ByVal value As Boolean)
            _optCalculNouveauChecked = value
            OnPropertyChanged("OptCalculNouveauChecked")

        End Set
    End Property

    Private _optCalculOuvertureChecked As Boolean
    Public Property OptCalculOuvertureChecked As Boolean
        Get
            Return _optCalculOuvertureChecked
        End Get
        Set(ByVal value As Boolean)
            _optCalculOuvertureChecked = value
            OnPropertyChanged("OptCalculOuvertureChecked")

        End Set
    End Property
    Private _optCalculArchiveChecked As Boolean
    Public Property OptCalculArchiveChecked As Boolean
        Get
            Return _optCalculArchiveChecked
        End Get
        Set(ByVal value As Boolean)
            _optCalculArchiveChecked = value
            OnPropertyChanged("OptCalculArchiveChecked")

        End Set
    End Property
    Public Sub ChargerListeEleveur()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Replaces the whole list and then syncs the modify button with the current selection.
            ' On an exception ErrorMessage is called and the previous list stays in place.
            ListeEleveurs = EleveurViewModel.GetListeElements(False)
            If IsNothing(SelectedEleveur) Then
                BtnModifierEleveurVisibility = Visibility.Collapsed
            Else
                If Not GestionInterfaces.ApplicationJalveLio.Icownic Then BtnModifierEleveurVisibility = Visibility.Visible
            End If

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' The breeder list is loaded before ChargerMethodeAdditive so the visibilities match the state
    ''' after loading.
    ''' </summary>
    Public Sub InitPremierePage()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ChargerListeEleveur()
        ChargerMethodeAdditive()
    End Sub
    ''' <summary>
    ''' Changes only visibilities. The atelier level is shown when a breeder is selected and its
    ''' atelier list is non-empty. With an atelier selected, the calculations are reloaded, which
    ''' shows that level; otherwise the calculation level is hidden.
    ''' </summary>
    Public Sub ChargerMethodeAdditive()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not IsNothing(SelectedEleveur) AndAlso Not IsNothing(ListeAteliers) AndAlso ListeAteliers.Count > 0 Then
            AtelierVisibility = Visibility.Visible
            If Not IsNothing(SelectedAtelier) Then
                ChargerListeCalculs()
            Else
                CalculVisibility = Visibility.Collapsed
            End If
        Else
            AtelierVisibility = Visibility.Collapsed
            CalculVisibility = Visibility.Collapsed
        End If
    End Sub
    Public Sub ChargerListeAtelier()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not IsNothing(SelectedEleveur) Then
            Try
                Dim ListeATelierEleveur As List(Of AtelierEleveur) = AtelierEleveurRepository.GetListeElementsByCodeEleveur(SelectedEleveur.Code_eleveur)
                ' Distinct uses the default equality of Atelier, so links to the same atelier
                ' collapse only if they return the same instance or Atelier defines equality.
                ListeAteliers = (From source In ListeATelierEleveur
                                Select source.AtelierX).Distinct().ToList()
                ' With no atelier, the user is shown a translated message and both lower levels
                ' are hidden.
                If ListeAteliers.Count = 0 Then
                    MsgBox(Traduire("Aucun atelier pour cet éleveur !"), MsgBoxStyle.OkOnly, Nothing)
                    AtelierVisibility = Visibility.Collapsed
                    CalculVisibility = Visibility.Collapsed
                Else
                    AtelierVisibility = Visibility.Visible
                    ' The calculation level is collapsed before the single-atelier auto-selection,
                    ' because that selection reloads the calculations and sets CalculVisibility
                    ' back to Visible.
                    CalculVisibility = Visibility.Collapsed
                    If (ListeAteliers.Count = 1) Then SelectedAtelier = ListeAteliers.FirstOrDefault
                End If
            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If

    End Sub
    Public Sub ChargerListeCalculs()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not IsNothing(SelectedEleveur) AndAlso Not IsNothing(SelectedAtelier) Then
            Try
                Dim lc = CalculRepository.RenvoieListeCalculsEnfant
                Dim ListeCalculEnCours As New List(Of Calcul)
                Dim ListeCalculArchives As New List(Of Calcul)
                If Not IsNothing(SelectedAtelier) Then
                    Dim codeEleveur As Integer = SelectedEleveur.Code_eleveur
                    Dim codeAtelier As Integer = SelectedAtelier.Code_atelier
                    ' Current (False) and archived (True) lists are both fetched each time, so
                    ' both option visibilities reflect real counts while ListeCalculs shows the
                    ' list matching the archive option. For example, 3 current and 0 archived with
                    ' archive unchecked gives ListeCalculs 3 items, a hidden archive option and a
                    ' visible saved option.
                    ListeCalculEnCours = CalculRepository.GetListeCalculByEleveurAtelier(codeEleveur, codeAtelier, False)
                    ListeCalculArchives = CalculRepository.GetListeCalculByEleveurAtelier(codeEleveur, codeAtelier, True)
                    If OptCalculArchiveChecked = True Then
                        ListeCalculs = ListeCalculArchives
                    Else
                        ListeCalculs = ListeCalculEnCours
                    End If
                End If
                CalculArchiveVisibility = Visibility.Visible
                CalculSauvegardeVisibility = Visibility.Visible
                If ListeCalculArchives.Count = 0 Then
                    CalculArchiveVisibility = Visibility.Collapsed
                End If
                If ListeCalculEnCours.Count = 0 Then
                    CalculSauvegardeVisibility = Visibility.Collapsed
                End If
                'Si toutes les options sont désélectionnées, forcer l'option calcul à nouveau
                If ListeCalculs.Count > 0 Then
                    ' When calculations exist, the new option is forced on only if none of the
                    ' three options is checked. When there are none, it is forced on in every
                    ' case. The other two flags are not cleared here.
                    If Not OptCalculNouveauChecked AndAlso Not OptCalculOuvertureChecked AndAlso Not OptCalculArchiveChecked Then
                        OptCalculNouveauChecked = True
                        RaiseEvent OptCalculNouveauClick()
                    End If
                Else
                    OptCalculNouveauChecked = True
                    RaiseEvent OptCalculNouveauClick()
                End If
                ' Reached only if nothing above threw; on an exception, CalculVisibility keeps its
                ' previous value.
                CalculVisibility = Visibility.Visible

            Catch ex As Exception
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' The codes are captured first because ChargerListeEleveur replaces the list. Each selection
    ''' is then rebuilt from a fresh object fetched by code, in breeder, atelier, calculation order,
    ''' since each level's list depends on the one above. The setters cascade, so the ateliers and
    ''' calculations are loaded more than once. A failed lookup is passed to ErrorWithoutMessage and
    ''' leaves that selection as it was.
    ''' </summary>
    Friend Sub RechargerPremiereEtape()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' New Integer? has no value, so a level with no selection is restored as Nothing.
        Dim CodeEleveurEnCours As New Integer?
        Dim codeAtelierEnCours As New Integer?
        Dim CodeCalculEnCours As New Integer?
        If Not IsNothing(SelectedEleveur) Then CodeEleveurEnCours = SelectedEleveur.Code_eleveur
        If Not IsNothing(SelectedAtelier) Then codeAtelierEnCours = SelectedAtelier.Code_atelier
        If Not IsNothing(SelectedCalcul) Then CodeCalculEnCours = SelectedCalcul.Code_calcul
        ChargerListeEleveur()
        Try
            If Not IsNothing(CodeEleveurEnCours) Then
                SelectedEleveur = EleveurViewModel.GetElementByCode(CodeEleveurEnCours.Value, -1, -1)
            Else
                SelectedEleveur = Nothing
            End If
        Catch ex As Exception
            ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        ' Called explicitly even though the breeder setter already loads the ateliers, so the list
        ' is rebuilt even when restoring the breeder failed.
        ChargerListeAtelier()
        Try
            If Not IsNothing(codeAtelierEnCours) Then
                ' The atelier comes from AtelierViewModel by code, not from ListeAteliers, so it
                ' is a separate object from the list entries.
                SelectedAtelier = AtelierViewModel.GetElementByCode(codeAtelierEnCours.Value)
            Else
                SelectedAtelier = Nothing
            End If
        Catch ex As Exception
            ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        ChargerListeCalculs()
        Try
            If Not IsNothing(CodeCalculEnCours) Then
                ' Restored after ChargerListeCalculs, so the reloaded list does not interfere; the
                ' calculation setter triggers no further loading.
                SelectedCalcul = CalculRepository.GetElementByCode(CodeCalculEnCours.Value, -1, -1)
            Else
                SelectedCalcul = Nothing
            End If
        Catch ex As Exception
            ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
End Class
