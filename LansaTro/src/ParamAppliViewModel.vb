''' <summary>
''' Gathers the application-level settings when it is built: the logos available for the
''' access-rights technician and the logo currently chosen. It also loads two technicians found by
''' fixed codes, one as the user and one as the owner. Loading happens once in the constructor;
''' calling InitialiserParametres again reloads all three.
''' </summary>
Public Class ParamAppliViewModel

    Private _utilisateur As Technicien

    Private _proprietaire As Technicien

    Public ListeLogos As List(Of String)
    Public LogoEnCours As String
    Public afficherAjouterLogo As Boolean = False
    Public ReadOnly Property Utilisateur() As Technicien
        Get
            Return _utilisateur
        End Get
    End Property
    Public ReadOnly Property Proprietaire() As Technicien
        Get
            Return _proprietaire
        End Get
    End Property

    Public Sub New()
        InitialiserParametres()
    End Sub

    Public Sub InitialiserParametres()
        ChargerListeLogo(GestionInterfaces.CodeTechnicienDroitDAccess)
        _utilisateur = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_INI)
        _proprietaire = TechnicienModel.GetElementByCode(CODE_TECHNICIEN_BASE)
    End Sub
    Public Sub ChargerListeLogo(ByVal codeTechnicien As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listePresa As List(Of Presentation) = TechnicienModel.GetListePresentationDispo(codeTechnicien)
            ' Keeps only the presentations that belong to the current application, taking just
            ' their names.
            ListeLogos = (From source In listePresa Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Select source.Nom).ToList
            ' The names are compared exactly with the upper-cased application logo, so a stored
            ' name such as "Abc" does not match the logo "abc".
            LogoEnCours = (From source In ListeLogos Where source = UCase(GestionInterfaces.ApplicationJalveLio.Logo_application) Select source).FirstOrDefault
            If IsNothing(LogoEnCours) Then
                ' If nothing matches, the first name is used instead; an empty list leaves
                ' LogoEnCours as Nothing.
                LogoEnCours = ListeLogos.FirstOrDefault
            End If
        Catch ex As Exception
            ' On failure the error is only logged, and the fields keep whatever was assigned
            ' before the exception.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
End Class
