' Lets the user rename an existing calculation or ITK record and edit its description, then checks
' and applies the edits before signalling the host. The host calls Init with the object to edit,
' and the object is held late-bound in resultat. The validate button runs EstNomUnique first, then
' applies calculation-specific date rules, then copies the text boxes back into resultat and
' raises Valider. The close button only raises Fermer, leaving resultat as Init left it.
Imports System.Collections.Generic
Imports System.Windows

Public Class SaisieNom
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' The host subscribes to these two events; Valider fires only after every check in
    ''' BtnValiderClick passes, and resultat has already been updated by then.
    ''' </summary>
    Public Event Fermer As EventHandler
    Public Event Valider As EventHandler
    Public resultat As Object
    ''' <summary>
    ''' Set by Init; the value Clone makes EstNomUnique treat the object as unsaved (id 0), so its
    ''' name is compared against every existing record, including the one it was cloned from.
    ''' </summary>
    Dim itkState As Itineraires.State
    Public Sub New()
        ' Cet appel est requis par la conception.
        InitializeComponent()

        ' Ajoutez les initialisations après l'appel InitializeComponent().

        ucBandeauButtons.InitValiderFermer()
    End Sub

    ''' <summary>
    ''' Must run before validation because every handler reads resultat. The date row is shown only
    ''' when the object has a Description property and Projet_data is true; an empty start date is
    ''' defaulted to today at this point.
    ''' </summary>
    Public Sub Init(newElement As Object, Optional ByVal state As Itineraires.State = Itineraires.State.Creation)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        resultat = newElement
        txtNom.Text = resultat.Nom
        itkState = state
        grdDateApplication.Visibility = Windows.Visibility.Collapsed
        If IsPropertyExist(resultat, "Description") Then
            txtDescription.Text = resultat.Description
            If CType(resultat, Ration).Projet_data Then
                If IsNothing(CType(resultat, Ration).Date_debut_application) Then CType(resultat, Ration).Date_debut_application = Date.Today
                txtDateApplication.Text = CType(resultat, Ration).Date_debut_application
                grdDateApplication.Visibility = Windows.Visibility.Visible
            End If
        End If

        ' Commentaire and Description share the same text box, so an object exposing Commentaire
        ' gets that value displayed there.
        If IsPropertyExist(resultat, "Commentaire") Then
            txtDescription.Text = resultat.Commentaire
        End If
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        RaiseEvent Fermer(sender, e)
    End Sub
    ''' <summary>
    ''' Order matters: uniqueness, then the required date, then the rename rules, then field copy
    ''' and Valider. Any Exit Sub skips Valider, though a date read at the Date_debut_application
    ''' step has already been written to resultat.
    ''' </summary>
    Public Sub BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Dim typeBouton As Integer
        Dim dateLimite As Date
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Not EstNomUnique(resultat) Then
            Exit Sub
        End If
        Dim nom As String = resultat.GetType.Name

        ' Only the RATION comparison ignores case; any other type name must equal CALCUL exactly
        ' to enter the date rules.
        If UCase(nom) = "RATION" Then nom = "CALCUL"
        If nom = "CALCUL" Then 'tester la date de création + 4 mois

            If resultat.Projet_data Then
                ' When Projet_data is true, a missing or unparsable application date blocks
                ' validation; the Icownic flag only selects the wording of the message.
                If IsNothing(txtDateApplication.Text) OrElse txtDateApplication.Text = "" OrElse Not IsDate(txtDateApplication.Text) Then
                    If GestionInterfaces.ApplicationJalveLio.Icownic Then
                        MsgBox(Traduire("Vous devez indiquer une date d'application si la ration est envoyée à Copilot’ !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Else
                        MsgBox(Traduire("Vous devez indiquer une date d'application si la ration est envoyée à Canopée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    End If
                    Exit Sub
                End If
                resultat.Date_debut_application = CDate(txtDateApplication.Text)
            End If

            ' Example: created on 15 January gives a limit of 15 May; validating on 20 May with
            ' the same name shows the warning but still saves.
            dateLimite = resultat.date_creation.Addmonths(4)

            If UCase(resultat.Nom) = UCase(txtNom.Text) And DateTime.Now > dateLimite Then 'nom inchangé on avertit si la date est dépassée
                MsgBox(Traduire("Vous devez maintenant créer un nouveau calcul en changeant le nom, ce calcul a plus de quatre mois !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If

            ' A renamed calculation still within four months prompts Yes/No/Cancel; past the limit
            ' Yes is forced. Yes zeroes the codes of the calculation and its linked alternative
            ' and end rations and blanks Nom, so downstream saving can treat it as a new
            ' calculation; the new name is assigned just after.
            If resultat.Nom <> "" And UCase(resultat.Nom) <> UCase(txtNom.Text) Then  'if nom changé
                    If DateTime.Now < dateLimite Then 'si calcul encore récent on demande, sinon on crée un nouveau calcul
                        typeBouton = MsgBox(Traduire("Voulez-vous créer une nouvelle ration (Oui) ou  seulement changer son nom (Non) ?", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing)
                    Else
                        typeBouton = vbYes
                    End If
                    If typeBouton = vbCancel Then Exit Sub
                    If typeBouton = vbYes Then
                        resultat.Code_calcul = 0
                        resultat.Code_calcul_prec = 0
                        resultat.Code_calcul_fin = 0
                        resultat.Nom = ""
                        If Not IsNothing(resultat.RationAlternative) Then resultat.RationAlternative.Code_calcul = 0
                        If Not IsNothing(resultat.RationFinEngraissement) Then resultat.RationFinEngraissement.Code_calcul = 0
                        ' Without Projet_data the start date is cleared; with it, an existing date
                        ' is kept and only a missing one is filled with the current time.
                        If Not resultat.Projet_data Then resultat.Date_debut_application = Nothing
                        If resultat.Projet_data And IsNothing(resultat.Date_debut_application) Then resultat.Date_debut_application = DateTime.Now
                    End If
            End If
        End If
        resultat.Nom = txtNom.Text 'dans tous les cas on change le nom proprement dit du calcul

        ' Same shared text box as in Init, so both properties receive the same text when both
        ' exist.
        If IsPropertyExist(resultat, "Description") Then
            resultat.Description = txtDescription.Text
        End If

        If IsPropertyExist(resultat, "Commentaire") Then
            resultat.Commentaire = txtDescription.Text
        End If

        RaiseEvent Valider(sender, e)
    End Sub

    ''' <summary>
    ''' Trims txtNom in place and rejects an empty name. Then it reads the record id and compares
    ''' the name case-insensitively with other records of the same Code_eleveur,
    ''' CODE_TECHNICIEN_BASE and CODE_REGION_BASE. A nonzero id excludes the record itself, so
    ''' keeping its own name is not a duplicate.
    ''' </summary>
    Private Function EstNomUnique(obj As Object) As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim id As Integer
        'rechercher si une autre ration de même nom existe déjà
        Dim itemType As String = obj.GetType.Name

        If UCase(itemType) = "RATION" Then itemType = "CALCUL"
        txtNom.Text = txtNom.Text.Trim()
        If txtNom.Text = "" Then
            If itemType = "CALCUL" Then
                AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de calcul correct")
            Else
                AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de Nutri Road Book correct")
            End If
            Return False
        End If

        ' The property name is built from the type: a Ration gives Code_calcul, an ITK gives
        ' Code_itk.
        id = CInt(obj.GetType.GetProperty("Code_" & LCase(itemType)).GetValue(obj, Nothing))

        If itkState = Itineraires.State.Clone Then id = 0
        If id <> 0 Then
            If itemType = "CALCUL" Then
                Dim idEleveur As Integer = CType(resultat, Calcul).Code_eleveur
                Dim listElements As List(Of Calcul) = (From tabCal As Calcul In db.Calcul
                                                       Where tabCal.Code_eleveur = idEleveur AndAlso
                                                       tabCal.Code_user = CODE_TECHNICIEN_BASE AndAlso
                                                       tabCal.Code_region_user = CODE_REGION_BASE AndAlso
                                                       tabCal.Code_calcul <> id).ToList
                If listElements.Any(Function(elem As Calcul) UCase(elem.Nom) = UCase(txtNom.Text)) Then
                    AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                Else
                    ' The ~FIN and ~PREC markers are rejected in any letter case, but only on this
                    ' branch for already saved calculations.
                    If txtNom.Text.ToUpper().Contains("~FIN") Then
                        AfficherMessageErreur(TypeMessage.ERREUR_NOM_RATION_FIN_ENGRAISSEMENT, "")
                        Return False
                    End If

                    If txtNom.Text.ToUpper().Contains("~PREC") Then
                        AfficherMessageErreur(TypeMessage.ERREUR_NOM_RATION_ALTERNATIVE, "")
                        Return False
                    End If
                End If
            Else
                ' ITK names are also scoped by Code_type_itk, so the same name may exist under a
                ' different type.
                Dim typeItk As Integer = CType(resultat, ITK).Code_type_itk
                Dim idEleveur As Integer = CType(resultat, ITK).Code_eleveur
                Dim listElements As List(Of ITK) = (From tabItk As ITK In db.ITK
                                                    Where tabItk.Code_type_itk = typeItk AndAlso
                                                    tabItk.Code_itk <> id AndAlso
                                                    tabItk.Code_eleveur = idEleveur AndAlso
                                                    tabItk.Code_user = CODE_TECHNICIEN_BASE AndAlso
                                                    tabItk.Code_region_user = CODE_REGION_BASE).ToList
                If listElements.Any(Function(elem As ITK) UCase(elem.Nom) = UCase(txtNom.Text)) Then
                    AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            End If
        Else
            If itemType = "CALCUL" Then
                Dim idEleveur As Integer = CType(resultat, Calcul).Code_eleveur
                ' An unsaved calculation has nothing to exclude, so the full list for this
                ' Code_eleveur is checked.
                Dim listElements As List(Of Calcul) = CalculRepository.GetListeAllCalculsByEleveur(idEleveur, CODE_TECHNICIEN_BASE, CODE_REGION_BASE)
                If listElements.Any(Function(elem As Calcul) UCase(elem.Nom) = UCase(txtNom.Text)) Then
                    AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            Else
                Dim typeItk As Integer = CType(resultat, ITK).Code_type_itk
                Dim idEleveur As Integer = CType(resultat, ITK).Code_eleveur
                Dim listElements As List(Of ITK) = (From tabItk As ITK In db.ITK
                                                    Where tabItk.Code_type_itk = typeItk AndAlso
                                                    tabItk.Code_eleveur = idEleveur AndAlso
                                                    tabItk.Code_user = CODE_TECHNICIEN_BASE AndAlso
                                                    tabItk.Code_region_user = CODE_REGION_BASE).ToList
                If listElements.Any(Function(elem As ITK) UCase(elem.Nom) = UCase(txtNom.Text)) Then
                    AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            End If
        End If
        ' Reached only when no duplicate or forbidden marker was found.
        Return True
    End Function
End Class
