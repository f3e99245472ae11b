' Maps the TECHNICIEN table to a LINQ to SQL entity whose column properties raise
' OnPropertyChanged only when IsEquals reports a real difference. Changing Nom or Prenom
' recomputes Login and the stored password through CalculerLogin, both derived from NomPrenom. The
' association properties write the matching key field directly whenever a non-null entity is
' assigned. Valider normalises and checks the fields before saving, EstEgalMondial and
' EstEgalRegional compare another instance with this one, and Clone and CopyFrom produce or refill
' copies.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

#Region " TECHNICIEN "

''' <summary>
''' Only members carrying a Column attribute are loaded and saved; Access, Version, Pwd and every
''' list property have none, so they exist only in memory.
''' </summary>
<Table(Name:="TECHNICIEN")>
Public Class Technicien
    Inherits DroitsDAccessTable


#Region " Propriétés persistantes des éléments du V$Region "

    ''' <summary>
    ''' Primary key, assigned by SetCodeTechnicien and also exposed through the Code override at the
    ''' end of the class.
    ''' </summary>
    Dim _Code_technicien As Integer : <Column(storage:="_Code_technicien", isPrimaryKey:=True)> Public Property Code_technicien() As Integer
        Set(ByVal value As Integer)
            ' Because of this guard, assigning the value already held raises no notification.
            ' Every guarded setter below follows the same pattern.
            If Not IsEquals(_Code_technicien, value) Then
                _Code_technicien = value : OnPropertyChanged("Code_technicien")
            End If
        End Set
        Get
            Return _Code_technicien
        End Get
    End Property

    ''' <summary>
    ''' Non-nullable column; Valider treats 0 as "no country chosen". The PaysX setter also writes
    ''' this field without raising a notification.
    ''' </summary>
    Dim _Code_pays As Integer : <Column(storage:="_Code_pays", canbenull:=False)> Public Property Code_pays() As Integer
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_pays, value) Then
                _Code_pays = value : OnPropertyChanged("Code_pays")
            End If
        End Set
        Get
            Return _Code_pays
        End Get
    End Property

    ''' <summary>
    ''' Key column for the SolutionX association, also compared field by field in EstEgalMondial.
    ''' </summary>
    Dim _Code_application_jalvelio As Integer : <Column(storage:="_Code_application_jalvelio", isPrimaryKey:=False, CanBeNull:=False)> Public Property Code_application_jalvelio() As Integer
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value : OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
        Get
            Return _Code_application_jalvelio
        End Get
    End Property
    ''' <summary>
    ''' Unmapped, so LINQ to SQL neither fills nor saves it.
    ''' </summary>
    Public Property ListeSolution As List(Of ApplicationJALVELIO)

    ''' <summary>
    ''' Setting the entity copies its key into the backing field without raising
    ''' Code_application_jalvelio's change notification. Setting Nothing leaves the key unchanged.
    ''' </summary>
    Dim _SolutionX As EntityRef(Of ApplicationJALVELIO) : <Association(Storage:="_SolutionX", ThisKey:="Code_application_jalvelio")> Public Property SolutionX() As ApplicationJALVELIO
        Set(ByVal value As ApplicationJALVELIO)
            _SolutionX.Entity = value
            If Not IsNothing(value) Then _Code_application_jalvelio = value.Code_application_jalvelio
        End Set
        Get
            Return _SolutionX.Entity
        End Get
    End Property
    ''' <summary>
    ''' Derives Login from NomPrenom, then writes _Pwd directly, so no Pwd notification is raised.
    ''' The Login assignment goes through its setter and notifies only if the computed login
    ''' differs. Nom and Prenom call this after each real change.
    ''' </summary>
    Public Sub CalculerLogin()
        Login = TechnicienModel.RenvoieLogin(NomPrenom)
        _Pwd = GestionPwd.CreePassword(GestionPwd.RenvoieNomSeriePWD(Login), GestionPwd.RenvoieDatePwdTechnicienFige, False, "CALTALIN")
    End Sub
    Dim _Login As String : <Column(storage:="_Login", canbenull:=True)> Public Property Login() As String
        Set(ByVal value As String)
            If Not IsEquals(_Login, value) Then
                _Login = value : OnPropertyChanged("Login")
            End If
        End Set
        Get
            Return _Login
        End Get
    End Property

    ''' <summary>
    ''' No Column attribute, so this value and Version below never reach the table.
    ''' </summary>
    Dim _Access As String : Public Property Access() As String
        Set(ByVal value As String)
            If Not IsEquals(_Access, value) Then
                _Access = value : OnPropertyChanged("Access")
            End If
        End Set
        Get
            Return _Access
        End Get
    End Property

    Dim _Version As String : Public Property Version() As String
        Set(ByVal value As String)
            If Not IsEquals(_Version, value) Then
                _Version = value : OnPropertyChanged("Version")
            End If
        End Set
        Get
            Return _Version
        End Get
    End Property

    Dim _Nom As String : <Column(storage:="_Nom", canbenull:=False)> Public Property Nom() As String
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                ' The notification for Nom is raised before the login is recomputed, so listeners
                ' briefly see the new name alongside the old Login.
                _Nom = value : OnPropertyChanged("Nom") : CalculerLogin()
            End If
        End Set
        Get
            Return _Nom
        End Get
    End Property

    Dim _Prenom As String : <Column(storage:="_Prenom")> Public Property Prenom() As String
        Set(ByVal value As String)
            If Not IsEquals(_Prenom, value) Then
                _Prenom = value : OnPropertyChanged("Prenom") : CalculerLogin()
            End If
        End Set
        Get
            Return _Prenom
        End Get
    End Property
    ''' <summary>
    ''' Joins surname and first name with "~". For example, Nom "MARTIN" and Prenom "PAUL" give
    ''' "MARTIN~PAUL". VB compares Nothing as equal to "", so while Prenom is unset the result is
    ''' just "MARTIN".
    ''' </summary>
    Public ReadOnly Property NomPrenom() As String
        Get
            If _Prenom = "" Then Return _Nom Else Return _Nom & "~" & _Prenom
        End Get
    End Property

    Dim _Adresse1 As String : <Column(storage:="_Adresse1")> Public Property Adresse1() As String
        Set(ByVal value As String)
            If Not IsEquals(_Adresse1, value) Then
                _Adresse1 = value : OnPropertyChanged("Adresse1")
            End If
        End Set
        Get
            Return _Adresse1
        End Get
    End Property

    Dim _Adresse2 As String : <Column(storage:="_Adresse2")> Public Property Adresse2() As String
        Set(ByVal value As String)
            If Not IsEquals(_Adresse2, value) Then
                _Adresse2 = value : OnPropertyChanged("Adresse2")
            End If
        End Set
        Get
            Return _Adresse2
        End Get
    End Property

    Dim _Adresse3 As String : <Column(storage:="_Adresse3")> Public Property Adresse3() As String
        Set(ByVal value As String)
            If Not IsEquals(_Adresse3, value) Then
                _Adresse3 = value : OnPropertyChanged("Adresse3")
            End If
        End Set
        Get
            Return _Adresse3
        End Get
    End Property

    Dim _Code_postal As String : <Column(storage:="_Code_postal")> Public Property Code_postal() As String
        Set(ByVal value As String)
            If Not IsEquals(_Code_postal, value) Then
                _Code_postal = value : OnPropertyChanged("Code_postal")
            End If
        End Set
        Get
            Return _Code_postal
        End Get
    End Property

    Dim _Ville As String : <Column(storage:="_Ville")> Public Property Ville() As String
        Set(ByVal value As String)
            If Not IsEquals(_Ville, value) Then
                _Ville = value : OnPropertyChanged("Ville")
            End If
        End Set
        Get
            Return _Ville
        End Get
    End Property

    Dim _No_telephone_portable As String : <Column(storage:="_No_telephone_portable")> Public Property No_telephone_portable() As String
        Set(ByVal value As String)
            If Not IsEquals(_No_telephone_portable, value) Then
                _No_telephone_portable = value : OnPropertyChanged("No_telephone_portable")
            End If
        End Set
        Get
            Return _No_telephone_portable
        End Get
    End Property

    Dim _No_telephone_bureau As String : <Column(storage:="_No_telephone_bureau")> Public Property No_telephone_bureau() As String
        Set(ByVal value As String)
            If Not IsEquals(_No_telephone_bureau, value) Then
                _No_telephone_bureau = value : OnPropertyChanged("No_telephone_bureau")
            End If
        End Set
        Get
            Return _No_telephone_bureau
        End Get
    End Property

    Dim _No_telephone_domicile As String : <Column(storage:="_No_telephone_domicile")> Public Property No_telephone_domicile() As String
        Set(ByVal value As String)
            If Not IsEquals(_No_telephone_domicile, value) Then
                _No_telephone_domicile = value : OnPropertyChanged("No_telephone_domicile")
            End If
        End Set
        Get
            Return _No_telephone_domicile
        End Get
    End Property

    Dim _No_fax_bureau As String : <Column(storage:="_No_fax_bureau")> Public Property No_fax_bureau() As String
        Set(ByVal value As String)
            If Not IsEquals(_No_fax_bureau, value) Then
                _No_fax_bureau = value : OnPropertyChanged("No_fax_bureau")
            End If
        End Set
        Get
            Return _No_fax_bureau
        End Get
    End Property

    Dim _Email As String : <Column(storage:="_Email")> Public Property Email() As String
        Set(ByVal value As String)
            If Not IsEquals(_Email, value) Then
                _Email = value : OnPropertyChanged("Email")
            End If
        End Set
        Get
            Return _Email
        End Get
    End Property

    ''' <summary>
    ''' Valider requires Date_fin_activite when this is True and clears that date when it is False.
    ''' </summary>
    Dim _Inactif As Boolean : <Column(storage:="_Inactif")> Public Property Inactif() As Boolean
        Set(ByVal value As Boolean)
            If Not IsEquals(_Inactif, value) Then
                _Inactif = value : OnPropertyChanged("Inactif")
            End If
        End Set
        Get
            Return _Inactif
        End Get
    End Property

    Dim _Connecte_internet As Boolean? : <Column(storage:="_Connecte_internet")> Public Property Connecte_internet() As Boolean?
        Set(ByVal value As Boolean?)
            If Not IsEquals(_Connecte_internet, value) Then
                _Connecte_internet = value : OnPropertyChanged("Connecte_internet")
            End If
        End Set
        Get
            Return _Connecte_internet
        End Get
    End Property

    ''' <summary>
    ''' A new instance starts as premium; Version_test and Chercheur below start as False.
    ''' </summary>
    Dim _Version_premium As Boolean = True : <Column(storage:="_Version_premium")> Public Property Version_premium() As Boolean
        Set(ByVal value As Boolean)
            If Not IsEquals(_Version_premium, value) Then
                _Version_premium = value : OnPropertyChanged("Version_premium")
            End If
        End Set
        Get
            Return _Version_premium
        End Get
    End Property

    Dim _Version_test As Boolean = False : <Column(storage:="_Version_test")> Public Property Version_test() As Boolean
        Set(ByVal value As Boolean)
            If Not IsEquals(_Version_test, value) Then
                _Version_test = value : OnPropertyChanged("Version_test")
            End If
        End Set
        Get
            Return _Version_test
        End Get
    End Property
    Dim _chercheur As Boolean = False : <Column(storage:="_chercheur")> Public Property Chercheur() As Boolean
        Set(ByVal value As Boolean)
            If Not IsEquals(_chercheur, value) Then
                _chercheur = value : OnPropertyChanged("Chercheur")
            End If
        End Set
        Get
            Return _chercheur
        End Get
    End Property
    ''' <summary>
    ''' Only meaningful for inactive technicians. EstEgalMondial compares it only when Inactif is
    ''' True.
    ''' </summary>
    Dim _Date_fin_activite As Date? : <Column(storage:="_Date_fin_activite")> Public Property Date_fin_activite() As Date?
        Set(ByVal value As Date?)
            If Not IsEquals(_Date_fin_activite, value) Then
                _Date_fin_activite = value : OnPropertyChanged("Date_fin_activite")
            End If
        End Set
        Get
            Return _Date_fin_activite
        End Get
    End Property

    ''' <summary>
    ''' No Column attribute. The setter stores _Pwd, but the getter ignores that field and
    ''' recomputes the value from the current NomPrenom on every read, using the same formula as
    ''' CalculerLogin. A read therefore depends only on the names.
    ''' </summary>
    Dim _Pwd As String : Public Property Pwd() As String
        Set(ByVal value As String)
            If Not IsEquals(_Pwd, value) Then
                _Pwd = value : OnPropertyChanged("Pwd")
            End If
        End Set
        Get
            Return GestionPwd.CreePassword(GestionPwd.RenvoieNomSeriePWD(TechnicienModel.RenvoieLogin(NomPrenom)), GestionPwd.RenvoieDatePwdTechnicienFige, False, "CALTALIN")
        End Get
    End Property

    Dim _Administrateur As Boolean? : <Column(storage:="_Administrateur")> Public Property Administrateur() As Boolean?
        Set(ByVal value As Boolean?)
            If Not IsEquals(_Administrateur, value) Then
                _Administrateur = value : OnPropertyChanged("Administrateur")
            End If
        End Set
        Get
            Return _Administrateur
        End Get
    End Property

    Dim _Code_langue As Integer? : <Column(storage:="_Code_langue")> Public Property Code_langue() As Integer?
        Set(ByVal value As Integer?)
            If Not IsEquals(_Code_langue, value) Then
                _Code_langue = value : OnPropertyChanged("Code_langue")
            End If
        End Set
        Get
            Return _Code_langue
        End Get
    End Property

    ''' <summary>
    ''' Valider cuts this to its first 15 characters.
    ''' </summary>
    Dim _Code_gescom As String : <Column(storage:="_Code_gescom")> Public Property Code_gescom() As String
        Set(ByVal value As String)
            If Not IsEquals(_Code_gescom, value) Then
                _Code_gescom = value : OnPropertyChanged("Code_gescom")
            End If
        End Set
        Get
            Return _Code_gescom
        End Get
    End Property

    Dim _Code_heracles As String : <Column(storage:="_Code_heracles")> Public Property Code_heracles() As String
        Set(ByVal value As String)
            If Not IsEquals(_Code_heracles, value) Then
                _Code_heracles = value : OnPropertyChanged("Code_heracles")
            End If
        End Set
        Get
            Return _Code_heracles
        End Get
    End Property

    Dim _Commentaire As String : <Column(storage:="_Commentaire")> Public Property Commentaire() As String
        Set(ByVal value As String)
            If Not IsEquals(_Commentaire, value) Then
                _Commentaire = value : OnPropertyChanged("Commentaire")
            End If
        End Set
        Get
            Return _Commentaire
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other properties, this setter has no equality guard and raises no notification.
    ''' </summary>
    Dim _Statut As Byte? : <Column(storage:="_Statut")> Public Property Statut() As Byte?
        Set(ByVal value As Byte?)
            _Statut = value
        End Set
        Get
            Return _Statut
        End Get
    End Property

    ''' <summary>
    ''' Assigning Nothing clears the entity but leaves Code_pays as it was. Assigning a country
    ''' copies its key without a Code_pays notification. LangueX below behaves the same way for
    ''' Code_langue.
    ''' </summary>
    Dim _PaysX As EntityRef(Of Pays) : <Association(Storage:="_PaysX", ThisKey:="Code_pays")> Public Property PaysX() As Pays
        Set(ByVal value As Pays)
            _PaysX.Entity = value
            If Not IsNothing(value) Then _Code_pays = value.Code_pays
        End Set
        Get
            Return _PaysX.Entity
        End Get
    End Property

    Dim _LangueX As EntityRef(Of Langue) : <Association(Storage:="_LangueX", ThisKey:="Code_langue")> Public Property LangueX() As Langue
        Set(ByVal value As Langue)
            _LangueX.Entity = value
            If Not IsNothing(value) Then _Code_langue = value.Code_langue
        End Set
        Get
            Return _LangueX.Entity
        End Get
    End Property


#End Region

#Region " Propriétés des objets associés "

    ''' <summary>
    ''' Unmapped. Valider reads its Count, so it must be assigned before validation. EstEgalMondial
    ''' compares it through EstStatutChange.
    ''' </summary>
    Public Property ListeRegions As List(Of Region)

    Dim _ListeRegionsSelectionnes As List(Of Region)
    ''' <summary>
    ''' Raises a notification on every assignment, even when the same list is assigned again.
    ''' </summary>
    Public Property ListeRegionsSelectionnes() As List(Of Region)
        Set(ByVal value As List(Of Region))
            _ListeRegionsSelectionnes = value
            OnPropertyChanged("ListeRegionsSelectionnes")
        End Set
        Get
            Return _ListeRegionsSelectionnes
        End Get
    End Property
    Dim _regionX As Region
    Public Property RegionX() As Region
        Set(ByVal value As Region)
            _regionX = value
            OnPropertyChanged("RegionX")
        End Set
        Get
            Return _regionX
        End Get
    End Property
#End Region

#Region " Autres propriétés "
    Public Property ListePays() As List(Of Pays)
    Public Property ListeLangues() As List(Of Langue)
    ''' <summary>
    ''' Queries db.RegionTechnicien on every read and returns the region of the first matching row,
    ''' or Nothing when the technician has no row. With no Order By, the database decides which row
    ''' comes first.
    ''' </summary>
    Public ReadOnly Property PremierRegionX() As Region
        Get
            Return (From rt As RegionTechnicien In db.RegionTechnicien Where rt.Code_technicien = Code_technicien Select rt.RegionX).FirstOrDefault
        End Get
    End Property
    ''' <summary>
    ''' A plain stored value, not computed from PremierRegionX; callers must fill it.
    ''' </summary>
    Dim _NomPremierRegion As String
    Public Property NomPremierRegion() As String
        Set(ByVal value As String)
            _NomPremierRegion = value
        End Set
        Get
            Return _NomPremierRegion
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns False at the first field that differs, and True only when every listed field matches
    ''' and EstStatutChange returns True for the two region lists. Nullable fields such as
    ''' Administrateur and Date_fin_activite go through IsEquals.
    ''' </summary>
    Public Function EstEgalMondial(ByRef obj As Technicien)
        If obj.Code_technicien <> Me.Code_technicien Then Return False
        If obj.Nom <> Me.Nom Then Return False
        If obj.Prenom <> Me.Prenom Then Return False
        If obj.Code_pays <> Me.Code_pays Then Return False
        If obj.Adresse1 <> Me.Adresse1 Then Return False
        If obj.Adresse2 <> Me.Adresse2 Then Return False
        If obj.Adresse3 <> Me.Adresse3 Then Return False
        If obj.Code_postal <> Me.Code_postal Then Return False
        If obj.Ville <> Me.Ville Then Return False
        If obj.No_fax_bureau <> Me.No_fax_bureau Then Return False
        If obj.No_telephone_domicile <> Me.No_telephone_domicile Then Return False
        If obj.No_telephone_portable <> Me.No_telephone_portable Then Return False
        If obj.No_telephone_bureau <> Me.No_telephone_bureau Then Return False
        If obj.Email <> Me.Email Then Return False
        If obj.Inactif <> Me.Inactif Then Return False
        If obj.Inactif AndAlso Not IsEquals(obj.Date_fin_activite, Me.Date_fin_activite) Then Return False
        If Not IsEquals(obj.Administrateur, Me.Administrateur) Then Return False
        If obj.Connecte_internet <> Me.Connecte_internet Then Return False
        If obj.Version_test <> Me.Version_test Then Return False
        If obj.Version_premium <> Me.Version_premium Then Return False
        If obj.Code_langue <> Me.Code_langue Then Return False
        If obj.Code_gescom <> Me.Code_gescom Then Return False
        If obj.Code_heracles <> Me.Code_heracles Then Return False
        If obj.Commentaire <> Me.Commentaire Then Return False
        If obj.Chercheur <> Me.Chercheur Then Return False
        If obj.Code_application_jalvelio <> Me.Code_application_jalvelio Then Return False
        If Not EstStatutChange(obj.ListeRegions, Me.ListeRegions, True) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Compares the workshop, presentation and module states through EstStatutActiveChange, then
    ''' the calculation-action states of each production, then selected modules. The method stops at
    ''' the first difference.
    ''' </summary>
    Public Function EstEgalRegional(ByRef obj As Technicien)
        If Not EstStatutActiveChange(obj.ListeAteliers, Me.ListeAteliers) Then Return False
        If Not EstStatutActiveChange(obj.ListePresentations, Me.ListePresentations) Then Return False
        If Not EstStatutActiveChange(obj.ListeModules, Me.ListeModules) Then Return False
        Dim j, k As Integer
        ' Indexes Me's lists with obj's counts, so both instances must hold the same productions
        ' and actions in the same order. A longer list on obj would run past the end of Me's list.
        For j = 0 To obj.ListeProductions.Count - 1
            For k = 0 To obj.ListeProductions(j).ListeActionsCalcul.Count - 1
                Dim o1 As Etat = obj.ListeProductions(j).ListeActionsCalcul(k).Etat
                Dim o2 As Etat = Me.ListeProductions(j).ListeActionsCalcul(k).Etat
                If o1.Visible <> o2.Visible Then Return False
                If o1.EstSelectionne <> o2.EstSelectionne Then Return False
            Next
        Next
        For j = 0 To obj.ListeModules.Count - 1
            Dim o1 As Etat = obj.ListeModules(j).Etat
            Dim o2 As Etat = Me.ListeModules(j).Etat
            ' A module is compared only when it is visible and active in both copies. For example,
            ' a module hidden in either copy is skipped even if its selection or Date_application
            ' differs.
            If o1.Visible = Windows.Visibility.Visible And o2.Visible = Windows.Visibility.Visible Then
                If o1.EstActive And o2.EstActive Then
                    If o1.EstSelectionne <> o2.EstSelectionne Then Return False
                    If obj.ListeModules(j).Date_application <> Me.ListeModules(j).Date_application Then Return False
                End If
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Assigns the key returned by NewCode for the TECHNICIEN table through the property, so a
    ''' notification is raised if the key changes.
    ''' </summary>
    Public Sub SetCodeTechnicien()
        Code_technicien = NewCode("TECHNICIEN")
    End Sub

    ''' <summary>
    ''' Checks the fields in order and returns False at the first failure after showing a message.
    ''' Normalisations already applied, such as the upper-cased Nom, stay in place even when a later
    ''' check fails. Pass modification as True when editing an existing technician, so its own
    ''' record is not reported as a duplicate.
    ''' </summary>
    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        Dim lCodeTech As Integer

        ' Goes through the Nom setter, so Login and the password are recomputed when normalisation
        ' changes the text. For example, " martin" becomes "MARTIN". Running this before the
        ' duplicate lookup means names differing only in case, accents or spaces collide.
        Nom = Trim(UCase(TraitementChaines.SansAccents(Nom)))
        If Len(Nom) = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de technicien correct")
            Return False
        End If

        Prenom = Trim(UCase(TraitementChaines.SansAccents(Prenom)))
        If Len(Prenom) = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_INCORRECT, "le prénom")
            Return False
        End If
        Email = Trim(Email)

        If Inactif Then
            ' A null Date_fin_activite fails IsDate, so an inactive technician without an end date
            ' is rejected.
            If Not IsDate(Date_fin_activite) Then
                MsgBox(Traduire("La date de fin d'activité doit être renseignée !"), MsgBoxStyle.Information, Traduire("Erreur de saisie"))
                Return False
            Else
                If CDate(Date_fin_activite) > Date.Now Then
                    MsgBox(Traduire("La date de fin d'activité ne peut être dans le futur !"), MsgBoxStyle.Information, Traduire("Erreur de saisie"))
                    Return False
                End If
            End If
        Else
            ' Active technicians never keep an end date.
            Date_fin_activite = Nothing
        End If
        If ListeRegions.Count = 0 Then
            MsgBox(Traduire("Vous devez indiquer au moins un client pour ce technicien !"), MsgBoxStyle.Information, Traduire("Erreur de saisie"))
            Return False
        End If
        If IsNothing(Code_langue) OrElse Code_langue = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "la langue parlée")
            Return False
        End If
        If IsNothing(Code_pays) Or Code_pays = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "le pays")
            Return False
        End If
        ' With modification True, a lookup returning 0 (no match) or this technician's own code
        ' passes. For example, editing technician 12 passes on 12 but fails on 7. When creating,
        ' any non-zero result means the name is taken.
        If modification Then
            lCodeTech = TechnicienModel.GetCodeByNomPrenom(Nom, Prenom)
            If lCodeTech <> 0 And lCodeTech <> Code_technicien Then
                AfficherMessageErreur(TypeMessage.ERREUR_NOM_TECHNICIEN)
                Return False
            End If
        Else
            If TechnicienModel.GetCodeByNomPrenom(Nom, Prenom) <> 0 Then
                AfficherMessageErreur(TypeMessage.ERREUR_NOM_TECHNICIEN)
                Return False
            End If
        End If

        ' For example, a 20-character code keeps only its first 15 characters.
        If Not IsNothing(Code_gescom) AndAlso Code_gescom.Length > 15 Then Code_gescom = Left(Code_gescom, 15)
        If IsNothing(Version_premium) Then Version_premium = True

        ' Only a warning: it is shown after all checks have passed and does not stop validation.
        If RenvoieEstResponsableRegion(Code_technicien) Then If Inactif Then MsgBox(Traduire("Attention, ce technicien était responsable client, il faudra en nommer un nouveau !"))

        Return True
    End Function

    ''' <summary>
    ''' Unlike NomPrenom, this always inserts "~", even when Prenom is empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "TECNICIEN:" & _Nom & "~" & _Prenom
    End Function

    ''' <summary>
    ''' Copies every writable public property of origin's runtime type through its setter. Change
    ''' notifications therefore fire, and the Nom and Prenom setters recompute Login. Reference
    ''' values such as lists are assigned, not duplicated. An exception on one property is swallowed
    ''' so the rest are still copied. A null origin leaves this instance unchanged.
    ''' </summary>
    Public Sub CopyFrom(origin As Technicien)
        If Not IsNothing(origin) Then
            For Each p As System.Reflection.PropertyInfo In origin.[GetType]().GetProperties()
                Try
                    If p.CanWrite Then
                        p.SetValue(Me, p.GetValue(origin, Nothing), Nothing)
                    End If
                Catch Exc As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' MemberwiseClone is shallow, so lists and entity references are shared with the original.
    ''' Etat is cloned separately so the copy's state can change without touching the original.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim oResult As Technicien = Me.MemberwiseClone()
        oResult.Etat = DirectCast(Me.Etat.Clone(), Etat)
        Return oResult
    End Function

    ''' <summary>
    ''' Same text as NomPrenom.
    ''' </summary>
    Public ReadOnly Property NomAffichage() As String
        Get
            Return NomPrenom
        End Get
    End Property
    ''' <summary>
    ''' Unmapped list held only in memory.
    ''' </summary>
    Public Property ListeModulesRegionaux() As List(Of Integer)
    ''' <summary>
    ''' Code en fait, bug bloquant empéchait de mettre Code_technicien en enfant dans une classe abstraite et non dérivée
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Code() As Integer
        Get
            ' Lets code that works with the base type read this technician's primary key through
            ' Code.
            Return Code_technicien
        End Get
    End Property
End Class

#End Region
