Imports System.ComponentModel

''' <summary>
''' The view behind ParamAppli2020: the running settings as the page binds them. The logos and the
''' starting user and owner come from ParamAppliViewModel; the page saves the settings itself.
''' </summary>
Public Class ParamAppliView
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private ReadOnly model As New ParamAppliViewModel

    Public Property Utilisateur As Technicien = model.Utilisateur
    Public Property Proprietaire As Technicien = model.Proprietaire
    Public Property Societe As String
    Public Property ListeLogos As List(Of String)
    Public Property Logo As String
    Public Property ListePays As List(Of Pays)
    Public Property Pays As Pays
    Public Property ListeRegions As List(Of Region)
    Public Property Region As Region
    Public Property ListeLangues As List(Of Langue)
    Public Property Langue As Langue
    Public Property ConnexionADSL As Boolean
    ''' <summary>
    ''' The box reads "no writing to the FTP server", so it holds the opposite of ECRITURE_FTP.
    ''' </summary>
    Public Property EcritureFTP As Boolean
    Public Property Centralisation As Boolean
    Public Property CristalSystem As Boolean
    Public Property CalculAutomatique As Boolean
    Public Property ArchivageCalcul As Boolean
    Public Property RationMAT As Boolean

    Public Sub Rafraichit()
        Societe = Declarations.SOCIETE
        ConnexionADSL = CONNEXION_ADSL
        EcritureFTP = Not ECRITURE_FTP
        Centralisation = Declarations.CENTRALISATION
        CristalSystem = CRISTAL_SYSTEM
        CalculAutomatique = CALCUL_AUTOMATIQUE
        ArchivageCalcul = ARCHIVAGE_CALCUL
        RationMAT = RATION_MAT
        ListeLangues = LangueViewModel.GetListeElements()
        Langue = ListeLangues.FirstOrDefault(Function(l) l.Nom = LANGUE_TXT)
        ChargerListePays()
        ChargerListeRegion()
        Pays = ListePays.FirstOrDefault(Function(p) p.Code_pays = CODE_PAYS_BASE)
        Region = ListeRegions.FirstOrDefault(Function(r) r.Code_region = CODE_REGION_BASE)
        ChargerListeLogos()
    End Sub

    ''' <summary>
    ''' Keeps the chosen logo when the new list still holds it, else takes the model's logo in use.
    ''' </summary>
    Public Sub ChargerListeLogos()
        model.ChargerListeLogo(GestionInterfaces.CodeTechnicienDroitDAccess)
        ListeLogos = model.ListeLogos
        If IsNothing(ListeLogos) OrElse Not ListeLogos.Contains(Logo) Then Logo = model.LogoEnCours
        Notifier()
    End Sub

    Public Sub ChargerListePays()
        ListePays = PaysViewModel.GetListeElements()
        Notifier()
    End Sub

    ''' <summary>
    ''' The clients offered are those the owner is linked to.
    ''' </summary>
    Public Sub ChargerListeRegion()
        ListeRegions = If(IsNothing(Proprietaire), New List(Of Region),
            TechnicienRepository.GetListeRegionsByTechnicien(Proprietaire.Code_technicien).Select(Function(rt) rt.RegionX).ToList())
        Notifier()
    End Sub

    ''' <summary>
    ''' Puts the owner's country and client in place: the first client the owner shares with the
    ''' user, else the owner's first client.
    ''' </summary>
    Public Sub RafraichitPaysRegionTechnicien(codeTechnicien As Integer, codeUtilisateur As Integer)
        Pays = ListePays.FirstOrDefault(Function(p) p.Code_pays = Proprietaire.Code_pays)
        Dim regionsUtilisateur = TechnicienRepository.GetListeRegionsByTechnicien(codeUtilisateur).Select(Function(rt) rt.Code_region).ToList()
        Region = If(ListeRegions.FirstOrDefault(Function(r) regionsUtilisateur.Contains(r.Code_region)), ListeRegions.FirstOrDefault())
        Notifier()
    End Sub

    Private Sub Notifier()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub
End Class
