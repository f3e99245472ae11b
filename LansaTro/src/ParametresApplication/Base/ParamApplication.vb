' Holds the current user's application settings and decides which technician, region and country
' the session runs under, storing them in the global CODE_TECHNICIEN_BASE, CODE_REGION_BASE and
' CODE_PAYS_BASE values. SetParamAppli must run first: it reads the parameter rows, chooses one
' and passes it to SetUserInfo. It repeats until the codes are valid or the user abandons the
' settings dialog. ChargerParametresUser then reads presentation, logo and centralisation for
' those codes, and SauvegarderChangement hands the object to the repository for saving.
Imports System.IO.IsolatedStorage
Imports System.Reflection
Imports System.Windows
Imports LansaTro.ParametresApplication.Base

Namespace ParametresApplication.Base

Public Class ParamApplication
    Private _Code_presentation As Integer?
    Private _Logo As String

    Private _centralisation As Boolean = True
    Private _DateEnvoieCentralisation As Date?

    Private _utilisateurUnique As Boolean
    ''' <summary>
    ''' Set when the settings dialog returns False; it ends the loop in SetParamAppli and can only
    ''' be read from outside.
    ''' </summary>
    Private _abandon As Boolean

    Private _nettoyage As Boolean

    Public Property Code_presentation As Integer?
        Get
            Return _Code_presentation
        End Get
        Set(ByVal value As Integer?)
            If Not IsEquals(_Code_presentation, value) Then
                _Code_presentation = value
            End If
        End Set
    End Property

    Public Property Logo As String
        Get
            Return _Logo
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Logo, value) Then
                _Logo = value
            End If
        End Set
    End Property

    Public Property Centralisation As Boolean
        Get
            Return _centralisation
        End Get
        Set(value As Boolean)
            _centralisation = value
        End Set
    End Property


    Public Property DateEnvoieCentralisation As Date?
        Get
            Return _DateEnvoieCentralisation
        End Get
        Set(value As Date?)
            _DateEnvoieCentralisation = value
        End Set
    End Property

    Public Property UtilisateurUnique As Boolean
        Get
            Return _utilisateurUnique
        End Get
        Set(ByVal value As Boolean)
            _utilisateurUnique = value
        End Set
    End Property

    Public ReadOnly Property Abandon As Boolean
        Get
            Return _abandon
        End Get
    End Property

    Friend Function SauvegarderChangement() As Boolean
        Dim donneesEncours As ParametresApplicationRepository = New ParametresApplicationRepository
        Return donneesEncours.SauvegarderDonneesEnCours(Me)
    End Function

    Friend Sub ChargerParametresUser()

        Dim paramRepo As New ParametresApplicationRepository
        Dim paramUser As Param = paramRepo.GetElement(CODE_TECHNICIEN_BASE, CODE_REGION_BASE, CODE_PAYS_BASE)
        Code_presentation = paramUser.Code_presentation
        Logo = paramUser.Logo
        Centralisation = paramUser.Centralisation

    End Sub

    ''' <summary>
    ''' Proc permettant de récupérer les paramètres de l'appli dans la base de données
    ''' </summary>
    Friend Sub SetParamAppli()
        Dim paramRepo As New ParametresApplicationRepository


        Do
            Dim lst As List(Of Param) = paramRepo.GetAllElements()

            Dim param As Param = Nothing
            ' Default rows are created only for an empty table and an INI technician code other
            ' than 0 and 2; a failure is logged and the list stays empty.
            If lst.Count = 0 AndAlso CODE_TECHNICIEN_INI <> 0 And CODE_TECHNICIEN_INI <> 2 Then

                Try
                    CreerParamParDefaut()
                    lst = paramRepo.GetAllElements
                Catch ex As Exception
                    GestionApplication.EcritLog(ex.Message)
                End Try

            End If

            ' An empty table or INI technician code 0 opens the settings dialog; the next pass
            ' reads the table again.
            If lst.Count = 0 Or CODE_TECHNICIEN_INI = 0 Then
                _abandon = Not GestionBase.DemandeParametresAppli
            Else

                '--> si le technicien peut se connecter à l'appli depuis plusieurs endroits.
                lst = lst.ToList()
                ' With several rows, the first row flagged Utilisateur_unique wins; with none
                ' flagged, the technician chooser is shown and the row is fetched by the current
                ' global codes.
                If lst.Count > 1 Then

                    Dim paramUserUnique = (From par In lst _
                            Where par.Utilisateur_unique _
                            Select par)

                    If paramUserUnique.Count = 0 Then
                        AfficheChoixTechnicien()
                        param = paramRepo.GetElement(CODE_TECHNICIEN_BASE, CODE_REGION_BASE, CODE_PAYS_BASE)
                        _nettoyage = True
                    Else
                        param = paramUserUnique.First
                        _nettoyage = True

                    End If
                Else
                    param = lst.First

                End If

                SetUserInfo(param)

                ' Any code still out of range after copying, such as a country code of 0 or a
                ' region of -1, reopens the settings dialog.
                If CODE_PAYS_BASE <= 0 Or CODE_REGION_BASE = -1 Or CODE_TECHNICIEN_BASE = 0 Then

                    _abandon = Not GestionBase.DemandeParametresAppli

                End If

            End If

        Loop Until (CODE_TECHNICIEN_BASE > 0 And CODE_REGION_BASE <> -1 And CODE_PAYS_BASE > 0) Or Abandon

    End Sub

    Private Sub CreerParamParDefaut()
        Dim paramRepo As New ParametresApplicationRepository

        paramRepo.CreerParamParDefaut()
    End Sub

    Private Sub AfficheChoixTechnicien()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim choix As ChoixTechnicien = New ChoixTechnicien
        ' ShowDialog blocks until the borderless window holding the chooser closes.
        Dim win As WindowVide = New WindowVide With {
            .Content = choix,
            .WindowStyle = WindowStyle.None
        }
        win.ShowDialog()

    End Sub


    Sub SetUserInfo(param As Param)
        CODE_TECHNICIEN_BASE = param.Code_technicien


        NOM_TECHNICIEN_BASE = param.Nom

        ' An empty name on the row falls back to the technician's full name from TechnicienModel.
        If NOM_TECHNICIEN_BASE = "" Then
            Dim technicien As Technicien = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_BASE)
            NOM_TECHNICIEN_BASE = technicien.NomPrenom
        End If

        CODE_REGION_BASE = param.Code_region
        CODE_PAYS_BASE = param.Code_pays
        ' Any failure reading the country's currency is logged, the euro is added through
        ' MonnaieViewModel, and € becomes the symbol.
        Try
            SYMBOLE_MONETAIRE = GestionDonnees.RenvoieMonnaiePays(CODE_PAYS_BASE).Symbole

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            MonnaieViewModel.AjouterEuro()
            SYMBOLE_MONETAIRE = "€"
        End Try

    End Sub
End Class

End Namespace
