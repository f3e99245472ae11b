Imports System.Windows

Imports System.Xml.XPath
Imports System.Threading


''' <summary>
''' Variables générales de l'application
''' </summary>
Public Module Declarations

    'Permet de savoir si l'application est déjà démarrée en cas de lancement demandé par l'utilisateur 
    Public _mMutex As Mutex

#Region "       Constantes de l'application"

    ''' <summary>
    ''' Constantes de l'application
    ''' </summary>
    Public Const REG_SZ As Integer = 1
    Public Const REG_EXPAND_SZ As Integer = 2
    Public Const REG_DWORD As Integer = 4
    Public Const REG_OPTION_NON_VOLATILE As Integer = 0
    ''' <summary>
    ''' These literals do not fit a positive Integer, so the hive values are negative when read as
    ''' Integer. For example, &amp;H80000000 is -2147483648 and &amp;H80000001 is -2147483647.
    ''' </summary>
    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const HKEY_USERS As Integer = &H80000003
    Public Const HKEY_PERFORMANCE_DATA As Integer = &H80000004
    Public Const READ_CONTROL As Integer = &H20000
    Public Const KEY_QUERY_VALUE As Integer = &H1
    Public Const KEY_SET_VALUE As Integer = &H2
    Public Const KEY_CREATE_SUB_KEY As Integer = &H4
    Public Const KEY_ENUMERATE_SUB_KEYS As Integer = &H8
    Public Const KEY_NOTIFY As Integer = &H10
    Public Const KEY_CREATE_LINK As Integer = &H20
    ''' <summary>
    ''' This is READ_CONTROL + KEY_QUERY_VALUE + KEY_ENUMERATE_SUB_KEYS + KEY_NOTIFY: &amp;H20000 +
    ''' &amp;H1 + &amp;H8 + &amp;H10 = &amp;H20019. KEY_EXECUTE below carries the same value.
    ''' </summary>
    Public Const KEY_READ As Integer = &H20019
    ''' <summary>
    ''' This is READ_CONTROL + KEY_SET_VALUE + KEY_CREATE_SUB_KEY: &amp;H20000 + &amp;H2 + &amp;H4 =
    ''' &amp;H20006.
    ''' </summary>
    Public Const KEY_WRITE As Integer = &H20006
    Public Const KEY_EXECUTE As Integer = &H20019
    ''' <summary>
    ''' This is READ_CONTROL plus the six KEY_ flags above, &amp;H1 to &amp;H20, which sum to
    ''' &amp;H3F.
    ''' </summary>
    Public Const KEY_ALL_ACCESS As Integer = &H2003F
    Public Const ERROR_NONE As Integer = 0
    Public Const ERROR_BADKEY As Integer = 2
    Public Const ERROR_ACCESS_DENIED As Integer = 5
    ''' <summary>
    ''' Same value as ERROR_NONE, so either name tests for a zero status.
    ''' </summary>
    Public Const ERROR_SUCCESS As Integer = 0
    ''' <summary>
    ''' This is a path below a hive, not a full key. It has to be opened under one of the HKEY_
    ''' values above.
    ''' </summary>
    Public Const CheminRegistry As String = _
            "Software\Microsoft\Windows\CurrentVersion\WallobeeS2"

    '    VERSION 1 : CRITERES
    Public Const CODE_METHODE_ADDITIVE As Integer = 1
    '    VERSION 3 : MYRIADE
    Public Const CODE_METHODE_MYRIADE As Integer = 3

    'CATEGORIE_PRODUIT
    'Constantes d'atelier
    Public Const ATELIER_VACHES_LAITIERES As Integer = 1
    ''' <summary>
    ''' These workshop codes carry the same numbers as CodesAtelier 1 to 7, and the two lists have
    ''' to stay equal.
    ''' </summary>
    Public Const ATELIER_GENISSES_ELEVAGE As Integer = 2
    Public Const ATELIER_BOVINS_ENGRAISSEMENT As Integer = 3
    Public Const ATELIER_BREBIS_LAITIERES As Integer = 4
    Public Const ATELIER_CHEVRES_LAITIERES As Integer = 5
    Public Const ATELIER_VACHES_ALLAITANTES As Integer = 6
    Public Const ATELIER_BREBIS_ALLAITANTES As Integer = 7

    Public Enum CodesApplicationJalvelio
        Inexistant = -1
        Generique = 0
        Sandifeed
        Icownic
    End Enum

    Public Enum CodesAtelier
        VachesLaitieres = 1
        GenisseDElevage = 2
        BovinsEngraissement = 3
        BrebisLaitieres = 4
        ChevresLaitieres = 5
        VachesAllaitantes = 6
        BrebisAllaitantes = 7
        ''' <summary>
        ''' 8 is unused, and the codes that follow start at 9.
        ''' </summary>
        Genisses03Mois = 9
        Genisses36Mois = 10
        Genisses6Mois = 11
        Veaux = 12
        ChevrettesRenouvellement = 13
        AgnellesRenouvellement = 14
        AgneauxEngraissment = 15
        Broutards = 16
    End Enum

    ''' <summary>
    ''' Like most enums here, this one starts at 1. A field of this type left at its default
    ''' therefore holds 0, which is not a member.
    ''' </summary>
    Public Enum CodesEvremexConditionnement
        Sac = 1
        BB500
        BB1t
        Box
    End Enum

    Public Enum CodesEvremexMix
        MixPERF = 1
        MixDUO
        MixFix
        MixFlore
        MixpH
        MixGEN
    End Enum

    Public Enum CodesEvremexPresentation
        Granule = 1
        Semoulette
        Farine
    End Enum

    Public Enum CodesParametres
        ''' <summary>
        ''' Members are numbered implicitly from 1, so new ones can only go at the end. The later
        ''' additions continue from EfficaciteAlimentaire at 27, starting with Age1ereMiseBas at 28.
        ''' </summary>
        Effectif = 1
        Quota
        NiveauDeProduction  'Production moyenne du lot
        AgeAuVelage
        PptPrimipares       'Pourcentage de primipares. Mis sous forme de lot avec un nombre d'animaux = effectif*ppt/100
        PoidsEntree
        PoidsCarcasseObjectif
        RendementCarcasse
        PrixAchatBroutard
        PrixDuLait
        PrixDeVente
        NbAnimauxTraits
        StadeDeLactation
        LaitBrut
        TB
        TP
        Cellules
        PoidsVifVente
        DateDeDebut
        DateDeVente
        DureeDePresence
        GMQ
        ProlificiteBrebis
        FertiliteBrebis
        MortaliteAgneaux
        ComplementationIndividuelle ' Booléen
        EfficaciteAlimentaire
        'Nouveaux dans la version 2.0
        Age1ereMiseBas
        PoidsALaMiseALaReproduction
        Ingestion
        QteConcentreConsommee
        AgeAbattageAgneau
    End Enum

    Public Enum CodesTypesTables
        Mondial = 1         'PMON
        National            'PNATION
        Regional            'PREGIONAL
        Personel            'PELEVEUR
        Base                'IDEAL_BDELEVEUR
        Technicien
        ProduitsMondiaux
        TechniciensRegionaux
    End Enum

    Public Enum CodesPresentation
        'JD Tableau des têtes de listes déportées
        Sandifeed = 1
        Syvatro           ' Tête de liste régionale
        Velvatra            ' Tête de liste régionale
        Elvevan           ' Tête de liste nationale
        Icownic          ' 11/02/2017
    End Enum

    Public Enum CodesRegion
        Inconnu = 0
        '   en attente
    End Enum

    Public Enum CodesRaces
        Generique = 0
        BascoBearnaise = 1
        Lacaune = 2       '2009.05.20
        Manech = 3        '2009.05.20

        'JD Races des Têtes de Listes déportées
        'Cas en attente
        CroisesLaitiers = 7 ' 2009.05.22 Tête de liste régionale
        ''' <summary>
        ''' Holstein to RaceAViande are 8 to 12 and Charolaise is 13. Then 14 is skipped because
        ''' BlondeDAquitaine is pinned to 15, and SalersAubrac follows at 16.
        ''' </summary>
        Holstein        ' 20090822
        Normande        ' 20090827
        Limousine
        RaceLaitiere
        RaceAViande   ' 20100407
        Charolaise    ' 20100407
        BlondeDAquitaine = 15  ' 20100407
        SalersAubrac   ' 20100407
        BlancBleuBelge = 21
        Montbeliarde = 25  ' 20100120
        ''' <summary>
        ''' After Montbeliarde = 25, Abondance to Saanen take 26 to 29. One more member in this run
        ''' would reach 30 and equal CroisesViande.
        ''' </summary>
        Abondance      ' 20100120
        Tarine       ' 20100416
        Alpine        ' 20100430
        Saanen       ' 20100430

        CroisesViande = 30 ' 2009.12.14   Tête de liste régionale

        'JD Simmental Jersiaise Corse RaceRustique RaceBouchere 12/02/2017
        Simmental
        ''' <summary>
        ''' Simmental to RaceBouchere run from 31 to 35, continuing from CroisesViande = 30.
        ''' </summary>
        Corse
        Jersiaise
        RaceRustique
        RaceBouchere
    End Enum

    Public Enum CodesNiveaux
        Generique = 0
        Velage2Ans3a6Mois = 22
        Velage3Ans3a6Mois = 23
        Velage2Ans6Mois = 31
        Velage3Ans6Mois = 32

        ' Niveaux Capra
        Chevrette4mois = 52     ' 20100924
        Chevrette7mois = 53     ' 20100924
        Chevrette10mois = 54    ' 20100924
    End Enum


    Public Enum CodesPhase
        Generique = 0

        DebutTarie = 1      ' Tête de liste déportée
        PreparationVelage = 2 ' Tête de liste déportée, corrigé le 12/02/2017
    End Enum

    ''' <summary>
    ''' Value 2 here covers both DAC and robot, while CodesTypeRation splits them into 2 and 3. A
    ''' CodesTypeRation of 3 therefore has no counterpart in this enum.
    ''' </summary>
    Public Enum CodesGroupesProduits
        RationComplete = 1
        RationSemiComleteDACRobot = 2
    End Enum

    Public Enum CodesProductions
        ''' <summary>
        ''' VLTarie to BLML take 1 to 12 implicitly, ending just below GE = 13. Inserting any member
        ''' in this run would make BLML equal GE.
        ''' </summary>
        VLTarie = 1
        VLDL
        VLML
        VLFL
        CLTarie
        CLDL
        CLML
        CLFL
        BLpreparationMB
        BLDL
        BL2Mois
        BLML            ' 20090922
        ''' <summary>
        ''' BLFL is pinned to 56, which comes right after CCroiss (55) at the end of the enum. A
        ''' member appended after CCroiss would also get 56 and equal BLFL, because VB accepts
        ''' duplicate enum values.
        ''' </summary>
        BLFL = 56      ' 20100903

        GE = 13        ' Gestant pas encore en service 12/02/2017
        BEJB = 20
        BEVR = 22
        BEGB = 24
        BEBR = 26
        BEB = 28

        VAGest = 30  ' contrairement à nomenclature Access 20091008
        VALact
        BAGest = 40  ' Nouvelles productions
        BALact

        VLRobot = 51            ' MD 20100401 Equivalent VL avec Robot + AEEngr par exemple
        BEGP                    ' 2010/04/20 Gestation précoce
        CLLL                    ' 2010/04/20 Lait longue lactation
        AEEngr                  ' 2010/04/28 Semoulette Magister / HDG 28/16 Ou brebis à l'engraissement traitées hormonales.
        CCroiss                 ' Chevrettes en croissance
        ' Codes named by callers with no value anywhere in the program: chosen past BLFL = 56.
        Lait = 57
        BemAlBaisser = 58
        Brebis = 59
        Chevre = 60
    End Enum

    ' Présentation_personnalisée 2009.08.14 Pour traitement par programme automatique 
    Public Enum CodesBoutons


        ' Ecran 1 : contexte
        Entete = 1              ' Foncé 02C6B8 Clair A3D1D0
        Commentaire             ' Foncé FEFF99 Clair FFFFCC
        REMPrimipares           ' Foncé 02C6B8 Clair A3D1D0 + State_Variable
        REMEtatEngraissement    ' Foncé 02C6B8 Clair A3D1D0 + State_Variable
        RationCommune


        ' Ecran 2.1 : REM
        ComplementationIndividuelle ' Foncé 02C6B8 Clair A3D1D0 + chek_box
        GLUF4                       ' Foncé FC9696 Clair FED7D7
        MAF4                        ' Foncé FC9696 Clair FED7D7
        GR                          ' Foncé FC9696 Clair FED7D7
        Verilait                    ' Foncé FC9696 Clair FED7D7
        GES                         ' Foncé FC9696 Clair FED7D7


        ' Ecran 2.2 : production
        ProductionPermise           ' Foncé 02C6B8 Clair A3D1D0 + State_Variable
        ''' <summary>
        ''' Pinned to 14, which leaves 13 unused. Everything from here down keeps its value whatever
        ''' changes above; CristalSystem is 15, for instance.
        ''' </summary>
        RationSelectionnee = 14

        CristalSystem               ' Foncé




        GMQPetit
        BilanRation
        'UFL : contenu de FR_ucfl.variable
        'UFV : contenu de FR_ucfv.variable
        'PMS : contenu de FR_pms.variable
        'PDI : contenu de FR_pdi.variable 
        AnalysekgMS
        Gph
        IndicateursEconomiques          ' Foncé FC9696 Clair FED7D7

        'D'accord, pour vous, je vous propose deux indicateurs : la Puissance par Tonne de Produit (« PuissTonnProd »)...

        PuissanceTONI
        MGR
        MGB
        MPRc
        MPIc

        RationBovinsEngraissement
        RationGenisses
        EFFI4
        ECMkgMSI
        BesoinEnEau

        PotentielColostral
        AGIRumenColostral
        AGIBypass

        TailleParticules
        OPTIpHibre
        CommentaireOPTIpHibre
    End Enum

    Public Enum CodesTypesITK
        ' Ecran d'accueil : ITK 
        ChevresLaitieres = 1
        BrebisLaitieres
        BrebisAllaitantes
        VachesLaitieres
        VachesAllaitantes
        GenissesDElevage
        JBEngraissement
        GenissesDeBoucherie
        VachesDeBoucherie
        GenissesPrimeur

        BroutardsRepousses

        ' L'ITK Brebis à l'engraissement a été abandonné
    End Enum

    Public Enum CodesTypesEpuisettes
        ChevrettesLaitieres = 1
        ChevresLaitieres
        VachesLaitieres
        BrebisLaitieres
        Broutards
        BroutardsRepousses
        JBEngraissement
        Agneaux
        BrebisAllaitantes
    End Enum

    Public Enum CodesTypeRation
        RationCommune = 0
        RationComplete = 1
        RationSemiComleteDAC = 2
        RationSemiComleteRobot = 3
    End Enum

    Public Enum CodesEtapesCalcul
        ''' <summary>
        ''' The values are not the step numbers, and 1, 4, 10, 12 and 14 are never used. etape85 is
        ''' 16, above etape9 at 15, so sorting by value does not follow the order of the names.
        ''' </summary>
        etape1 = 2
        etape2 = 3
        etape4 = 5
        etape45 = 6
        etape5 = 7
        etape55 = 8
        etape6 = 9
        etape7 = 11
        etape8 = 13
        etape9 = 15
        etape85 = 16
    End Enum

    Public Enum CodesModulesRegionaux
        Evremex = 1
        Eleveurs = 2
        Produits = 3
        Rations = 4
        MineralALaCarte = 5
        BilanMineral = 6
        MineralALaCarteOptimisation = 7
        MineralALaCarteEmpliement = 8
    End Enum

    Public Enum CodesIndicateurs
        ''' <summary>
        ''' These names overlap CodesNutriments but the values differ: GLUF4 is 1 here and 23 there,
        ''' MAF4 is 2 against 99, GR is 3 against 98, and AGI is 4 against 6. Moving a code between
        ''' the two enums needs a mapping, not a cast. 26 has only a layout name (AA_MAT_minimum).
        ''' </summary>
        GLUF4 = 1
        MAF4 = 2
        GR = 3
        AGI = 4
        AGS = 5
        MPRC = 6
        MPIC = 7
        PP = 8
        GPH = 9
        PrixDuLait = 10
        PuissanceToni = 11
        IdealPro = 12
        GMQPetit = 13
        EFFI4 = 14
        Verilait = 15
        ECMKGMSI = 16
        BesoinEnEau = 17
        PotentielColostral = 18
        Appetit = 19
        MGR = 20
        MGRC = 21
        MGP = 22
        AGIR = 23
        AGIRC = 24
        AGIP = 25
        IndicateursEconomiques = 27
        OptipHibreX = 28
        OptipHibreY = 29
        TailleParticules4 = 30
        TailleParticules48 = 31
        TailleParticules819 = 32
        TailleParticules19 = 33
        GES = 34
        EFFIMAT = 35
        BaseEnsilageMais = 36
        BaseMaisHerbe = 37
        BaseFoin = 38
        BaseHerbePaturee = 39
        BaseRationSecheEngraissement = 40
        BaseTousTypesRations = 41
        dNDF = 42
        NDFindig = 43
        RisqueAcidogene = 44
        BalanceAcidesAmines = 45
        ImpactClimatique = 46
        GLRum = 47
        MaFlash = 48
        LysDi = 49
        Metdi = 50
        BACA = 51
        SynchroRuminale = 52
        ''' <summary>
        ''' The names the ration screen's indicator layout gives codes above, as its Caltalin refresh
        ''' numbers them: the two MGR codes, TFV (10), Tenor (13), Dorgeville (17), and in the same
        ''' order the fourteen codes that neither shows (4, 5, 23 to 34).
        ''' </summary>
        IndMakG = MGR
        IndMiG = MGRC
        Indic45GP = PrixDuLait
        IndTenor = GMQPetit
        IndEFO = BesoinEnEau
        Tx0P_quantité = 4
        Tx0P_dhache = 5
        Tx0P_Quantigraine = 23
        AA_minimum = 24
        AA_minimum_et_maximum = 25
        AA_MAT_minimum = 26
        AA_MAT_minimum_et_maximum = 27
        Alim_calcaire = 28
        Remplissage = 29
        R_E = 30
        Adaptation_de_la_ration = 31
        UCL_Volaille = 32
        Mares_et_jars = 33
        Difference_d_indicateurs = 34
    End Enum

#End Region


#Region "       Variables générales de l'application"
    ''' <summary>
    ''' Variable contenant la version de l'application
    ''' </summary>
    ''' <remarks></remarks>
    Public VersionApplication As IVersion
    'Contient un booléen
    'FAux si toutes les tables sont à jour, true sinon
    Public MAJ_LOCALE As Boolean

    ''' <summary>
    ''' Bases de données de l'application
    ''' </summary>
    ''' <remarks></remarks>
    Public db As Basesandeasy
    Public dbTransfert As Basesandeasy

    Public currentCritereCell As Object
    Public currentCritereEconomiqueCell As Object
    Public currentCritereElevageCell As Object
    Public ADMINISTRATEUR As Boolean
    Public DEVELOPPEUR As Boolean
    Public EST_RESPONSABLE_REGION As Boolean
    Public EST_RESPONSABLE_NATION As Boolean

    'Permet l'affichage de messages intermédiaires d'avancette de travaux
    Public VERBEUX As Boolean

    Public SYMBOLE_MONETAIRE As String
    'Programme transfert
    Public CODE_HERACLES_ELEVEUR As String
    Public CODE_EPUISETTE_HERACLES As String

    'MD Canada
    Public myBaseConnector As IConnector
    Public myTransfertConnector As IConnector
    Public myTraductionConnector As IConnector

    'MD French
    Public VERSION_EXCEL As String
    Public LANGUE_DEFAUT As String

    Public LISTE_URL As List(Of String)

    Public Const CHEMIN_URL_HTTP = "www.logiciels-elevage.example/telechargement/sandeasy/"
    Public SERVICE_RUMINANT As Boolean
    Public GESTION_ERREUR As Boolean
    Public GESTION_ADSL As Boolean

    Public SOCIETE As String
    Public COURT_CIRCUIT As Boolean

    'Evolution
    Public CALCUL_AUTOMATIQUE As Boolean

    Public REP_BUREAU As String
    Public REP_COMMONDOC As String
    Public REP_PROGRAMM As String
    Public REP_MESDOCS As String
    Public REP_USER As String
    Public REP_INI As String
    Public REP_TEMP As String
    Public REP_LOG As String
    'Répertoire de l'exécutable du programme
    Public REP_EXECUTABLE As String

    'Récupère le nom du fichier de log a été récupérer
    Public NOM_LOG As String

    Public NOM_FICHIER_INI As String
    Public NOM_SCHEMA As String

    Public TRADUCTION_OUVERTE As Boolean

    Public SeparateurUtilise As String
    ' ImpressionDetaillee

    Public IMPRIMANTE_ORIGINE As String


    Public IMPRESSION_PDF As Boolean

    Public QUI_SUIS_JE As String

    'Mots de passe fournis par le programme fin de développement et de maintenance
    Public MOT_DE_PASSE As String
    Public MOT_DE_PASSE_SUIVANT As String

    'Mot de passe à signaler pour l'administrateur
    Public MOT_DE_PASSE_A_SIGNALER As String

    'Paramètres de connexion Internet
    'Valeurs du fichier paramètre.xml
    Public SERVEUR_ADSL As String
    Public UID_ADSL As String
    Public PWD_ADSL As String
    Public BASE_ADSL As String

    Public ECRITURE_FTP As Boolean 'XVB

    Public DATE_SIGNALEMENT As DateTime

    Public IMPRIMANTE_GENERIQUE As String

    Public URL_APPLI As String
    Public URL_DATA_FTP As String
    Public PUBLICATION_FTPS As Boolean = False
    Public GESTION_PORT As Boolean = False
    Public PORT_SFTP As Integer = 22
    Public PORT_FTP As Integer = 21

    'JB Avril 2013 Gestion des melanges en cartes
    Public GESTION_MELANGE_CARTE As Boolean
    Public NOM_MYRIADE As String
    Public OPTIMISATION_PRIX_REVIENT As Boolean
    Public LOT_MINI_MELANGE As Integer
    Public RATION_MELANGE_BRUT As Boolean
    Public NB_MAX_CALCULS As Integer

    Public PRIX_LITRE_LAIT As Single

    'Paramètres de la SQC CE
    'Booleen pour le choix de BO de SqlCe
    Public SQLCE As Boolean

    Public DISQUE_BASE As String
    Public REPERTOIRE_BASE As String

    'Nom de la base
    Public NOM_BASE As String
    Public REP_SUNOPSIS As String

    Public NOM_SERVEUR_SQL As String
    Public LOGIN_SQL As String
    Public PWD_SQL As String

    ''' <summary>
    ''' Levels with matching names carry different values in CodesTypesTables: MONDIAL is 3 here and
    ''' Mondial is 1 there, REGIONAL is 1 against 3, and TECHNICIEN is 5 against 6. Only NATIONAL
    ''' coincides, at 2, so one enum cannot be cast to the other.
    ''' </summary>
    Public Enum Location
        ELEVEUR = 0
        REGIONAL = 1
        NATIONAL = 2
        MONDIAL = 3
        PRODUITS_MONDIAUX = 4
        TECHNICIEN = 5
        TECHNICIENS_REGIONAUX = 6
    End Enum

    Public LANGUE_ABBR As String

    'JC 08/10/2010
    Public LISTE_MODULES As List(Of Integer)

    'JD 20010202 100416
    Public LOGO_SOCIETE As String

    'JD 20001124 APPUIS DEE
    Public NOM_TECHNICIEN_INI As String
    Public CODE_TECHNICIEN_INI As Integer

    'JD 20110121 Usine par usine
    Public USINE_PAR_DEFAUT As String
    Public PAYS_DEFAUT As String
    Public MARQUE_DEFAUT As String

    Public DATE_MAJ_APPUIS As DateTime

    'Variable permettant de savoir que la traduction a été mise à jour depuis
    'l'ouverture de l'application
    Public DATE_MAJ_TRADUCTION_INTERNET As DateTime


    'MD SuendeasySQL
    Public CRISTAL_SYSTEM As Boolean
    Public REP_APPLI As String
    Public REP_TRADUCTION As String

    'Images (REP_PP) and translated labels (REP_TRADUC...) that the markup binds by name
    Public ReadOnly REP_PP As New RepertoireParNom(Function(nom) FunctionsApplication.LoadImageFromFile("/Images/" & nom & ".png"))
    Public ReadOnly REP_TRADUC As New RepertoireParNom(Function(nom) TraitementChaines.Traduire(RepertoireParNom.Libelle(nom)))
    Public ReadOnly REP_TRADUC_BOUTONS As RepertoireParNom = REP_TRADUC
    Public ReadOnly REP_TRADUC_ABRV As RepertoireParNom = REP_TRADUC
    Public ReadOnly REP_TRADUC_LABELS As RepertoireParNom = REP_TRADUC

    'Nom de la base (on utilise aussi Nom_base)
    Public ANCIEN_NOM_BASE As String

    'Gestion des mots de passe
    Public DATE_PASSWORD As Date
    Public DLIM As Date


    Public Cause_password_errone As Integer

    'Réglage des aspects approximatifs ou definitifs
    Public SAMIE As Boolean

    'Réglage de l'open data
    Public PROJET_DATA As Boolean
    'Réglage du format concernant l'origine du produit AEE
    Public ORIGINE_PRODUIT_REQUISE As Boolean

    'Répertoire de windows utilisé pour contrôler le signalement de version zip
    Public REP_WINDOWS As String

    'Détermine si Heracles est présent sur le PC que l'on utilise
    Public HERACLES_PRESENT As Boolean
    Public CHEMIN_HERACLES As String

    Public APP_PATH As String

    Public Enum CodesNutriments
        MS = 1
        MM = 3                                                                  ' g/kg
        MG = 4                                                                  ' g/kg
        ''' <summary>
        ''' Cellulose, further down, is also 5. Any comparison or Select Case treats CB and
        ''' Cellulose as the same value.
        ''' </summary>
        CB = 5                                                                  ' g/kg
        AGI = 6
        AGS = 7

        UFL = 10
        UFV = 11

        LYSDI = 20
        METDI = 21


        GLUF4 = 23
        'Création 20091007_Base_eleveur_v0_4.zip
        P = 31
        'Création 20091007_Base_eleveur_v0_4.zip
        Pabs = 32

        Ca = 33
        Caabs = 39

        BACA = 34
        NDF = 35
        'Constante crée pour cause d'erreur dans table de jointure
        TAMPONS = 36
        TailleP = 37
        Magnesium = 57                                                          ' A verifier
        CO2 = 60
        PDIA = 70                                                               ' PDI alimentaire
        PDIN = 71                                                               ' PDI mélange : Minimum de la PDIA et de la PDIME
        PDIE = 72                                                               ' PDI Energie
        ' Nous avons inversé MAT et PDIm dans l'appel des filtres
        MAT = 73

        MPRc = 81
        MPIc = 82


        ' ICI 17
        GR = 98

        ' ICI 15
        MAF4 = 99
        MGr = 126
        MGb = 127 ' Le 20 mars 2013
        AGIr = 128
        AGIb = 129 ' Le 20 mars 2013



        Tamisage19 = 133
        Tamisage8_9 = 134
        Tamisage4_8 = 135
        Tamisage4 = 136 ' 20100705 Concerne des valeurs réelles de 0 à 4

        'JD 20010203
        PMS = 137

        ''' <summary>
        ''' NDFDig is declared after PMS but valued 132, below it. Every member of this enum is
        ''' explicit, so position in the list does not matter.
        ''' </summary>
        NDFDig = 132


        'JD 20010310
        DNDF = 151
        NDFIndig = 152
        'JD 20010310

        ' JD 20010416
        PourC2 = 144
        MaEff = 145
        ' Modif le 30 mars 2013
        TPM = 153

        'JB le 19 fev 2014
        GLFlash = 147 'HECTOR | Glucides Flash
        'Amidon valeur recup depuis Hector
        Amidon = 130
        'Cellulose valeur recup depuis Hector
        Cellulose = 5
        'GL RUM réintroduit le 24 juin 2016
        GLRum = 148
        MaFlash = 146


        'Vitamines et minéraux
        ' Minéraux calculés
        K = 42
        Na = 41
        Cl = 43
        S = 44

        'Traces métaux vitamines
        ' Ajout de Se organique le 20/10/2010
        Se = 53
        SeOrg = 123
        Cu = 51
        CuOrg = 121
        Zn = 52
        ZnOrg = 122
        Mn = 56
        MnOrg = 124
        I = 54
        Co = 55
        VitA = 97
        VitD3 = 103
        VitE = 101
        VitB1 = 102

    End Enum

    '***************************
    'DC les deux valeurs suivantes ceci ne reflète plus l'état du programme de démarrage
    'Id de l'atelier choisi par l'utilisateur
    'Remplacé par code_atelier dans accueil

    Public AtelierChoisi As Integer = 0

    Public AppuisARecuperer As Boolean = False


    '******************************
    Public PARAM_BASE As Base

    ''' <summary>
    ''' This is a Const, so any test of it is fixed when the code is compiled. Changing it takes a
    ''' rebuild, not a settings change.
    ''' </summary>
    Public Const OPTIPHIBRE_OK As Boolean = False

    Public CODE_TECHNICIEN_BASE As Integer
    Public NOM_TECHNICIEN_BASE As String
    Public CODE_PAYS_BASE As Integer
    Public CODE_REGION_BASE As Integer
    Public CEST_MA_BASE As Boolean

    Public ParamAppliValide As Boolean
    Public PAS_DE_CONTROLE_PING As Boolean
    Public NB_URL As Integer

    Public SYNC_DROPBOX As Boolean
    Public CHEMIN_DROPBOX As String
    Public SYNC_ONEDRIVE As Boolean
    Public CHEMIN_ONEDRIVE As String

    Public MODE_DEBOGAGE As Boolean
    Public CODE_CALCUL_EN_COURS As Integer
    Public ERREUR_EVAL As Boolean

    Public VersionApplicationTxt As String
    Public DateApplication As String

    Public APPUI_AFFICHE As Boolean

    Public Const STATUT_CREATION As Byte = 1
    Public Const STATUT_MODIFICATION As Byte = 2
    Public Const STATUT_SUPPRESSION As Byte = 3

    ' ******************************
    Public VERSION_TEST As Boolean = False

    ' JC 08/12/2010
    Public PUBLICATION_CDC_NOV_2018 As Boolean = False

    ' JC 08/12/2010
    Public PUBLICATION_CDC_OCT_2019 As Boolean = False

    ' JC 08/12/2010
    Public PUBLICATION_CDC_FEV_2019 As Boolean = True

    ' JC 08/12/2010
    Public PUBLICATION_CDC_EVREMEX As Boolean = False

    ' JC 08/12/2010
    Public PUBLICATION_CDC_OPTIPHIBRE As Boolean = False

    ' GRY 16/02/2013
    Public PUBLICATION_CDC_PARAMETRAGE As Boolean = True

    ' JC 08/12/2010
    Public PUBLICATION_CDC_ALIMENT As CDCAliment = New CDCAliment()

    ' JC 08/12/2010
    Public PUBLICATION_CDC_OPTIMISATION As CDCOptimisation = New CDCOptimisation()

    ''' <summary>
    ''' This field has no As clause, so it is typed Object and holds a boxed Boolean rather than
    ''' being a Boolean. Every use of it goes through run-time conversions from Object.
    ''' </summary>
    Public produitsMondiauxAVerifier = False

    Public ARCHIVAGE_CALCUL As Boolean = True

    Public NOUVEAU_TRANSFERT As Boolean = False

    Public GestionInterfaces As GestionInterface = New GestionInterface()

    ''' <summary>
    ''' This starts as an empty list. LISTE_URL and LISTE_MODULES, by contrast, have no initializer
    ''' and stay Nothing until assigned.
    ''' </summary>
    Public ListeDernieresBases As List(Of String) = New List(Of String)()

    Public AppelFicheProduit As Integer = 0

    Public CHERCHEUR As Boolean = False

    ''' <summary>
    ''' Values are implicit from BIO = 0 through NEC at the end. Inserting a member anywhere but the
    ''' end renumbers every later one; for example, GLUF4 is 7 only while seven members precede it.
    ''' </summary>
    Public Enum Appuis
        BIO = 0

        AGIR
        AGIP

        ActionCalcul
        IdealSystem

        ' Annee 2012 Dans la fiche détaillée ration
        BesoinEnEau

        ' Annee 2011 MMXc
        ECMMSI
        GLUF4
        MAF4
        EFFI4
        GR

        ' Début de liste : avril 2010
        MGR
        MGP
        MPR
        MPI

        IdealPro
        ' Version 3.0

        'JB Le 9 avril 2013 - Pour externalisation des appuis vers des applications SRD
        CO2

        'JB Le 15 avril 2013 - Vérilait
        Verilait
        'JB Le 17 janvier 2014 - GpH
        GpH
        'JB Le 18 mai 2014 - Cristal System
        CristalSystem

        ' Fin  de liste : avril 2010

        CIMSTI
        CIUFL
        CIMAT

        PotentielColostral

        TailleParticules
        OptipHibre
        'JB 18 avril 2018
        EffiMat
        'JB avril 2018
        NDFDig
        'JB Octobre 2018
        Baca
        GLRum
        'JB Nov 2018
        Lysdi
        Metdi
        '19/02/2019
        Efficacite
        'JB Oct 2019
        NEC
    End Enum

    Public NOM_APPLI As String = "Sandifeed"
    Public NOM_APPLI_AFFICHAGE As String = "Sandifeed"

    Public CONNEXION_ADSL As Boolean = True


    Public LECTURE_HTTP As Boolean = False

    Public BaseAChanger As Boolean = False
    Public LANGUE_TXT As String = ""

    Public QUANTITE_MODULES As Integer = 1

    Public CODE_MARQUE_DEFAUT As Integer = 0

    Public APPLICATION_LANCEE As Boolean = False

    Public CENTRALISATION As Boolean

    Public MAJ_DONNEES_A_FORCER As Boolean = False

    Public PARAM_APPLI As Param = Nothing

    ' JC 03/12/2011
    Public CentralisationPossible As Boolean = False


    Public ADMINISTRATEUR_APPLICATION As Boolean = False
    Public CONNEXION_ADSL_OUVERTE As Boolean = True
    Public MAJ_PRODUITS_REGIONAUX As Boolean = False
    Public MAJ_PRODUITS_NATIONAUX As Boolean = False


    Public DEMARRAGE_EN_COURS As Boolean = True


    ' JC 31/01/2013
    Public VERSION_PREMIUM = True

    Public RATION_MAT As Boolean = True

    Public ETAPE4 As Boolean = False

    Public VERIFIE_CHANGEMENT_REGION As Boolean = False

    ' JC 03/06/2014
    Public MyMainWindow As Accueil = New Accueil()

    ' JD 151001 
    Public ParcourirProjet As Boolean = False

    ' 31/07/2015
    Public ListeProduitsRegionauxAModifier As List(Of ProduitRegional) = Nothing
    ' 31/07/2015
    Public ListeProduitsNationauxAModifier As List(Of ProduitNational) = Nothing


    ' 03/03/2017
    Public ListeProduitsNationauxVersRegonauxAModifier As List(Of ProduitNational) = Nothing


    ' Modif CCroiss MD 09/04/2017
    Public ListeCategoriesAMAJ As List(Of Integer) = Nothing


    Public ECRASER_PRODUITS As Boolean = False


    ' JC  8 juillet
    Public PATCH_32_ABANDONNE As Boolean = False

    '18 04 2018
    Public ECRIT_LOG As Boolean = True

    Public Enum URLEcriture As Integer
        '01/03/2013 Modif pour paramétrage vers Sandeasy
        ' Ecriture vers le serveur principal :   ajout du paramètre projet avec modificaiton des flags de rite_paramappli, rite_paramvalue
        ' et ecriture des paramètres avec ( numétude + "P" + Projet)
        Solvivia = 0
        ' Ecriture vers Sandeasy :   ajout du paramètre projet avec modificaiton des flags de rite_paramappli, rite_paramvalue
        ' et ecriture des paramètres avec ( numétude + "P" + Projet)
        Sandeasy = 1
        'JC 28/08/2014
        Synchronisation = 2
        SolviviaNouveau = 3
        'JD26/07/2018
        SolviviaFtpPublique = 4
    End Enum

    '---------Déclacation pour Filtre dans EcranSaisieEconomique----------------

    Public Const COLOR_WHITE As Integer = 1
    Public Const COLOR_RED As Integer = 2
    Public Const COLOR_ORANGE As Integer = 3
    Public Const COLOR_GREEN As Integer = 4
    ''' <summary>
    ''' Each selection code is its plain colour plus 4. For example, COLOR_RED is 2 and
    ''' COLOR_RED_SELECTION is 6.
    ''' </summary>
    Public Const COLOR_WHITE_SELECTION As Integer = 5
    Public Const COLOR_RED_SELECTION As Integer = 6
    Public Const COLOR_ORANGE_SELECTION As Integer = 7
    Public Const COLOR_GREEN_SELECTION As Integer = 8

#End Region
    Public ListeExpressions As List(Of VariableEquationTypeEquation)

#Region "       Enumérations de l'application"

    '##################################################################################
    '           ENUMERATIONS DE L'APPLICATION 
    '##################################################################################

    Public Enum CodesCriteres
        ''' <summary>
        ''' No member has the value 1 or 17. Every value is explicit, so the order of the lines has
        ''' no effect.
        ''' </summary>
        PoidsVif = 3   'PoidsVif
        ProductionDeLait = 2
        TP = 4
        TB = 5
        PoidsPortee = 6
        GMQ = 7
        MSFIMSTI = 8
        NiveauProductionVL = 9 ' Qté de pertes de lait
        PotentielGMQ = 10
        PourcentagePrimitape = 11
        Age1MB = 12
        MML = 13
        PoidsVeau = 14
        PrixLitre = 15
        NbAgneaux = 16
        GMQAgneaux = 18
        CritereTypeRation = 19
        'JC Le 14 Mars 2013 rebasculage sur MSFison
        RationAuge = 20 ' ManqueMSFAge mis en commentha
        PLRationDeBase = 21
    End Enum

    ' Enum permettant la gestion des cas des critères lors de la creation
    Public Enum CodesCriteresEconomiques
        PrixLait = 1
        PoidsEntree
        PrixAchatKgVif
        PrixAchatAnimal
        Rendement
        PoidsCarcasse
        PrixVente
        AgeEntree
        PoidsVifSortie
        PrixVenteVif
        PoidsSevrage
    End Enum

    ' Enum permettant la gestion des cas des critères lors de la creation
    Public Enum CodesCriteresElevage
        EffetTroupeau = 1
        Temperature
        EffetGpH
        Environnement
        PotentielGenetique
        EffetAdaptation
        Parcours
        NEC
        ''' <summary>
        ''' NECMB is pinned to 12 and Humidite restarts at 9, so THI is 10 and FacteurPerformance is
        ''' 11. A member added after FacteurPerformance would get 12 and collide with NECMB.
        ''' </summary>
        NECMB = 12
        Humidite = 9
        THI
        FacteurPerformance
    End Enum

    Public Enum CodesPeriodes
        DebutEngraissement = 1
        MilieuEngraissement
        FinEngraissement
    End Enum

    'Enumération des écrans de l'application Eniche



    Public Enum EcranAtelier
        ITK
        Epuisette
        Evremex
        ' Ajout CP 11/02/2010
    End Enum


    'Enumération des états de l'application eniche
    Public Enum EtatEcran
        ''' <summary>
        ''' CONSULTATION_LISTE is 0, so an EtatEcran that was never set reads as list consultation.
        ''' </summary>
        CONSULTATION_LISTE = 0
        CONSULTATION_FICHE
        MODIFICATION
        AJOUT
        ECRAN_ATELIER
        ECRAN_CALCUL
        ECRAN_EVREMEX
        ECRAN_EXPLOITATION
        ECRAN_PARAMETRAGE
        ECRAN_RESULTATS
        ECRAN_ITK
        ECRAN_EPUISETTES
        ECRAN_CRITERES
        SELECTION
        RECHERCHE
    End Enum


    Public Enum TypeMessage
        ' Use when one or several boxes that must be filled are empty
        ERREUR_CHAMP_VIDE

        ' Used by the "placard" to save a meal
        ERREUR_DOUBLON

        ' verification d'une nullité dans 
        ERREUR_SELECTION

        ERREUR_CHAMP_INCORRECT

        'JD 090810
        ERREUR_CHAMP_RENSEIGNE

        'JD 100622
        ERREUR_NOM_TECHNICIEN

        'JD 110309
        ERREUR_PRODUIT_COMPOSE_MYRIADE

        'JD 110318
        ERREUR_EST_REFERENCE
        ERREUR_PRODUIT_DOUBLON

        'JD 20140615
        ERREUR_NOM_RATION_FIN_ENGRAISSEMENT
        ERREUR_NOM_RATION_ALTERNATIVE
    End Enum

    Public Enum TypeCamembert
        Camembert3 = 0

        Camembert2
        CamembertGR
        CamembertMPI
        CamembertMgrAgir
        CamembertMgrAgirChevres
        'camembert risque acidogene , baca .... pour tous les atleiers
        CamembertRisqueAcidogene
        CamembertBACA
        CamembertBACADebut ' debut de tarie BACA BL
        CamembertBACAVelage ' preparation au velage BACA BL
        CamembertSynchroRuminale
        CamembertDebutTarie

    End Enum


    ' Enumération des patés à construire
    Public Enum CodesPave
        ' Attention l'ordre a de l'importance
        Besoins = 1
        General
        Proteine
        Glucides
        Fibre
        MatiereGrasse
        Mineraux
    End Enum


    'DC MD Fiche produit bouton AlimentDeBase
    Public Enum CodesCategories
        Inconnue = 0
        AlimentComletEnergie15MAT
        AlimentComletEnergie35MAT
        FourrageGrossierSec
        EnsilageAmidon
        EnsilageCellulose
        AlimentProteique ' ProtView1
        AlimentComplet
        Mineral
        ActivateurAlimentaire
        FourragePature
        Liquide
    End Enum


    ''' <summary>
    ''' NW is 0, so a Corner left at its default means NW, not Rien. Rien is 4, after the four
    ''' corners.
    ''' </summary>
    Public Enum Corner
        NW = 0
        NE
        SW
        SE
        Rien
    End Enum

    'Enumération de couleur pour le placage de la courbe MSFI / MSTI
    Public Enum GraphColor
        Green
        Orange
        Red
    End Enum

    Public Enum GraphType
        MSTI
        UFL
        MAT
        PMS
        PDIN
        PDIE
        P
        Ca
        Lysdi '20151215
        Metdi
    End Enum


    Public Enum OptionCouverture
        UFL_MAT
        UFL_PDIN
        UFL_PDIE
        PDIN_PDIE
    End Enum

    Public Enum TypeCritere
        Critere
        CritereEconomique
        CritereElevage
    End Enum

#End Region


    ''' <summary>
    ''' True once the technician's update has been checked in this session.
    ''' </summary>
    Public MAJ_TECHNICIEN_VERIFIE As Boolean = False

    ''' <summary>Graph colours (CouleursGraphe.RenvoieCouleur) of a supply under the requirement: red beyond the tolerance, orange within it.</summary>
    Public Const COULEUR_RATION_CORRIGEE_FORTEMEMT_SOUS_ALIMENTATION As GraphColor = GraphColor.Red
    Public Const COULEUR_RATION_CORRIGEE_SOUS_ALIMENTATION As GraphColor = GraphColor.Orange

    ' Passed as the step code of ListeProduitsJalvelio.Init; no value anywhere in the program: chosen.
    Public Enum ChoixFiltresCompositionBE
        GeneriqueEleveurIngredient = 1
    End Enum

    ' The animal-list workshop of the epuisettes (AjoutEpuisette: code 3).
    Public Enum TypeAtelier
        BOVIN = ATELIER_BOVINS_ENGRAISSEMENT
    End Enum

    ' Statut a row takes: a new farmer 1, rows moved to the common farmer 2 (as PatchsBase writes).
    Public Enum eStatutParent As Byte
        Particulier = StatutEnregistrement.Ajoute
        Commun = StatutEnregistrement.AModifier
    End Enum

    ' Statut of the rows a patch inserts: 1, as every other patch's INSERT writes.
    Public Enum Statut As Byte
        VALIDE = StatutEnregistrement.Ajoute
        Statut_Utilisateur = StatutEnregistrement.Ajoute
    End Enum

End Module
