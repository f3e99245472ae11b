''' <summary>
''' Its enums can be named with or without the EnumsApplication prefix (a project import); a bare
''' name that Declarations also holds is Declarations' enum.
''' Most values are explicit and have gaps, so a new member needs an unused number, and an existing
''' member must keep its value.
''' </summary>
Public Class EnumsApplication

    ''' <summary>
    ''' Values run 0 to 33 with no gap, so the next free one is 34. A name shared with another enum
    ''' does not reliably keep its number. GLUF4 is 7 here and in CodesBoutons but 1 in
    ''' CodesIndicateurs. GR is 10 here, 9 in CodesBoutons, 3 in CodesIndicateurs and 98 in
    ''' CodesNutriments. Map between these enums by name only.
    ''' </summary>
    Public Enum Appuis
        BIO = 0
        AGIR = 1
        AGIP = 2
        ActionCalcul = 3
        IdealSystem = 4
        BesoinEnEau = 5
        ECMMSI = 6
        GLUF4 = 7
        MAF4 = 8
        EFFI4 = 9
        GR = 10
        MGR = 11
        MGP = 12
        MPR = 13
        MPI = 14
        IdealPro = 15
        CO2 = 16
        Verilait = 17
        GpH = 18
        CristalSystem = 19
        CIMSTI = 20
        CIUFL = 21
        CIMAT = 22
        PotentielColostral = 23
        TailleParticules = 24
        OptipHibre = 25
        EffiMat = 26
        NDFDig = 27
        Baca = 28
        GLRum = 29
        Lysdi = 30
        Metdi = 31
        Efficacite = 32
        NEC = 33
    End Enum

    ''' <summary>
    ''' Caltalin is 1 both here and in CodesPresentation, but Icownic is 2 here and 5 there. Never
    ''' convert between the two enums by integer value.
    ''' </summary>
    Public Enum CodesApplicationJalvelio
        ''' <summary>
        ''' The default of this type is 0, which is Generique, so an unassigned variable reads as
        ''' Generique and never as Inexistant.
        ''' </summary>
        Inexistant = -1
        Generique = 0
        Caltalin = 1
        Icownic = 2
    End Enum

    ''' <summary>
    ''' Value 8 is skipped, so members run 1 to 7 and then 9 to 16; 0, the unassigned value, names
    ''' no member.
    ''' </summary>
    Public Enum CodesAtelier
        VachesLaitieres = 1
        GenisseDElevage = 2
        BovinsEngraissement = 3
        BrebisLaitieres = 4
        ChevresLaitieres = 5
        VachesAllaitantes = 6
        BrebisAllaitantes = 7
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
    ''' Value 13 is skipped between ProductionPermise and RationSelectionnee, and the highest value
    ''' is 36; 0 names no member.
    ''' </summary>
    Public Enum CodesBoutons
        Entete = 1
        Commentaire = 2
        REMPrimipares = 3
        REMEtatEngraissement = 4
        RationCommune = 5
        ComplementationIndividuelle = 6
        GLUF4 = 7
        MAF4 = 8
        GR = 9
        Verilait = 10
        GES = 11
        ProductionPermise = 12
        RationSelectionnee = 14
        CristalSystem = 15
        GMQPetit = 16
        BilanRation = 17
        AnalysekgMS = 18
        Gph = 19
        IndicateursEconomiques = 20
        PuissanceTONI = 21
        MGR = 22
        MGB = 23
        MPRc = 24
        MPIc = 25
        RationBovinsEngraissement = 26
        RationGenisses = 27
        EFFI4 = 28
        ECMkgMSI = 29
        BesoinEnEau = 30
        PotentielColostral = 31
        AGIRumenColostral = 32
        AGIBypass = 33
        TailleParticules = 34
        OPTIpHibre = 35
        CommentaireOPTIpHibre = 36
    End Enum

    ''' <summary>
    ''' Inconnue = 0 is the unassigned value, so a category that is never set reads as Inconnue.
    ''' </summary>
    Public Enum CodesCategories
        Inconnue = 0
        AlimentComletEnergie15MAT = 1
        AlimentComletEnergie35MAT = 2
        FourrageGrossierSec = 3
        EnsilageAmidon = 4
        EnsilageCellulose = 5
        AlimentProteique = 6
        AlimentComplet = 7
        Mineral = 8
        ActivateurAlimentaire = 9
        FourragePature = 10
        Liquide = 11
    End Enum

    ''' <summary>
    ''' All three Evremex enums start at 1, so an unassigned variable holds 0, names no member, and
    ''' gives "0" from ToString.
    ''' </summary>
    Public Enum CodesEvremexConditionnement
        Sac = 1
        BB500 = 2
        BB1t = 3
        Box = 4
    End Enum

    Public Enum CodesEvremexMix
        MixPERF = 1
        MixDUO = 2
        MixFix = 3
        MixFlore = 4
        MixpH = 5
        MixGEN = 6
        MixBeef = 7
    End Enum

    Public Enum CodesEvremexPresentation
        Granule = 1
        Semoulette = 2
        Farine = 3
    End Enum

    ''' <summary>
    ''' Numbering starts at 2 and skips 17 between NbAgneaux and GMQAgneaux; 0 and 1 name no member.
    ''' </summary>
    Public Enum CodesCriteres
        ProductionDeLait = 2
        PoidsVif = 3
        TP = 4
        TB = 5
        PoidsPortee = 6
        GMQ = 7
        MSFIMSTI = 8
        NiveauProductionVL = 9
        PotentielGMQ = 10
        PourcentagePrimitape = 11
        Age1MB = 12
        MML = 13
        PoidsVeau = 14
        PrixLitre = 15
        NbAgneaux = 16
        GMQAgneaux = 18
        CritereTypeRation = 19
        RationAuge = 20
        PLRationDeBase = 21
    End Enum

    ''' <summary>
    ''' Values run 1 to 11 with no gap. PoidsEntree is 2 here but 6 in CodesParametres, so do not
    ''' convert between the two by integer.
    ''' </summary>
    Public Enum CodesCriteresEconomiques
        PrixLait = 1
        PoidsEntree = 2
        PrixAchatKgVif = 3
        PrixAchatAnimal = 4
        Rendement = 5
        PoidsCarcasse = 6
        PrixVente = 7
        AgeEntree = 8
        PoidsVifSortie = 9
        PrixVenteVif = 10
        PoidsSevrage = 11
    End Enum

    ''' <summary>
    ''' The three criteria enums number independently. The value 8 is MSFIMSTI in CodesCriteres,
    ''' AgeEntree in CodesCriteresEconomiques and NEC here, so a stored integer means nothing
    ''' without knowing its enum.
    ''' </summary>
    Public Enum CodesCriteresElevage
        EffetTroupeau = 1
        Temperature = 2
        EffetGpH = 3
        Environnement = 4
        PotentielGenetique = 5
        EffetAdaptation = 6
        Parcours = 7
        NEC = 8
        ''' <summary>
        ''' NECMB is listed among the low numbers but holds 12. Members sorted by value, as
        ''' Enum.GetValues returns them, place it after FacteurPerformance = 11 and before Paturage
        ''' = 13.
        ''' </summary>
        NECMB = 12
        Humidite = 9
        THI = 10
        FacteurPerformance = 11
        Paturage = 13
        Flushing = 14
    End Enum

    ''' <summary>
    ''' The digits in a name do not give its value: etape1 is 2, etape4 is 5, and etape85 is 16, one
    ''' above etape9. Values 1, 4, 10, 12 and 14 name no member.
    ''' </summary>
    Public Enum CodesEtapesCalcul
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

    ''' <summary>
    ''' RationComplete is 1 both here and in CodesTypeRation, but this enum has no 0 member, while
    ''' CodesTypeRation uses 0 for RationCommune.
    ''' </summary>
    Public Enum CodesGroupesProduits
        RationComplete = 1
        RationSemiComleteDACRobot = 2
    End Enum

    ''' <summary>
    ''' Values run 1 to 53, and 26 is the only gap, between AGIP and IndicateursEconomiques.
    ''' </summary>
    Public Enum CodesIndicateurs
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
        APG = 53 ' no value anywhere in the program: chosen
    End Enum

    ' CODE_MODULE_MINERAL of the Cynobex family (CDCMineralHelper: 1 outside Icownic).
    Public Enum ModulesMineraux
        ''' <summary>
        ''' An unassigned variable of this type holds 0, which names no member.
        ''' </summary>
        Cynobex = 1
    End Enum

    Public Enum CodesIndicateursEconomiques
        Cout = 1
        CoutKgMs = 2
        CoutLitre = 3
        SCA1000l = 4
        SCAAnimal = 5
        CoutJour = 6
        CoutAnimal = 7
        CoutKgCroit = 8
        Duree = 9
        SCAJour = 10
        SCAAnimal2 = 11
        GMQBandePredit = 12
    End Enum

    Public Enum CodesModulesRegionaux
        Evremex = 1
        Eleveurs = 2
        Produits = 3
        Rations = 4
        MineralALaCarte = 5
        BilanMineral = 6
        MineralALaCarteOptimisation = 7
        MineralALaCarteEmpilement = 8
        Carbonometre = 9
    End Enum

    ''' <summary>
    ''' Apart from Generique = 0, the values sit in three clusters: 22 to 23, 31 to 32 and 52 to 54.
    ''' Any number between the clusters names no member.
    ''' </summary>
    Public Enum CodesNiveaux
        Generique = 0
        Velage2Ans3a6Mois = 22
        Velage3Ans3a6Mois = 23
        Velage2Ans6Mois = 31
        Velage3Ans6Mois = 32
        Chevrette4mois = 52
        Chevrette7mois = 53
        Chevrette10mois = 54
    End Enum

    ''' <summary>
    ''' Members are not listed in value order. Caabs = 39 sits between Ca = 33 and BACA = 34, and
    ''' NDFDig = 132 follows PMS = 137. Check the whole list before choosing a new number; the
    ''' largest in use is NOP = 157.
    ''' </summary>
    Public Enum CodesNutriments
        MS = 1
        MM = 3
        MG = 4
        CB = 5
        AGI = 6
        AGS = 7
        UFL = 10
        UFV = 11
        LYSDI = 20
        METDI = 21
        GLUF4 = 23
        P = 31
        Pabs = 32
        Ca = 33
        Caabs = 39
        BACA = 34
        NDF = 35
        TAMPONS = 36
        TailleP = 37
        Magnesium = 57
        CO2 = 60
        PDIA = 70
        PDIN = 71
        PDIE = 72
        MAT = 73
        MPRc = 81
        MPIc = 82
        GR = 98
        MAF4 = 99
        MGr = 126
        MGb = 127
        AGIr = 128
        AGIb = 129
        Tamisage19 = 133
        Tamisage8_9 = 134
        Tamisage4_8 = 135
        Tamisage4 = 136
        PMS = 137
        NDFDig = 132
        DNDF = 151
        NDFIndig = 152
        PourC2 = 144
        MaEff = 145
        TPM = 153
        GLFlash = 147
        Amidon = 130
        ''' <summary>
        ''' Cellulose holds 5, the same value as CB. The two compare equal, a Select Case cannot
        ''' tell them apart, and ToString on 5 yields only one of the two names.
        ''' </summary>
        Cellulose = 5
        GLRum = 148
        MaFlash = 146
        K = 42
        Na = 41
        Cl = 43
        S = 44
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
        VitD3 = 101
        VitE = 102
        VitB1 = 103
        NOP = 157
    End Enum

    Public Enum CodesParametres
        Effectif = 1
        Quota = 2
        NiveauDeProduction = 3
        AgeAuVelage = 4
        PptPrimipares = 5
        PoidsEntree = 6
        PoidsCarcasseObjectif = 7
        RendementCarcasse = 8
        PrixAchatBroutard = 9
        PrixDuLait = 10
        PrixDeVente = 11
        NbAnimauxTraits = 12
        StadeDeLactation = 13
        LaitBrut = 14
        TB = 15
        TP = 16
        Cellules = 17
        PoidsVifVente = 18
        DateDeDebut = 19
        DateDeVente = 20
        DureeDePresence = 21
        GMQ = 22
        ProlificiteBrebis = 23
        FertiliteBrebis = 24
        MortaliteAgneaux = 25
        ComplementationIndividuelle = 26
        EfficaciteAlimentaire = 27
        Age1ereMiseBas = 28
        PoidsALaMiseALaReproduction = 29
        Ingestion = 30
        QteConcentreConsommee = 31
        AgeAbattageAgneau = 32
    End Enum

    Public Enum CodesPave
        Besoins = 1
        General = 2
        Proteine = 3
        Glucides = 4
        Fibre = 5
        MatiereGrasse = 6
        Mineraux = 7
    End Enum

    Public Enum CodesPeriodes
        DebutEngraissement = 1
        MilieuEngraissement = 2
        FinEngraissement = 3
    End Enum

    ''' <summary>
    ''' Generique = 0 is the unassigned value here, as it is in CodesNiveaux and CodesRaces.
    ''' </summary>
    Public Enum CodesPhase
        Generique = 0
        DebutTarie = 1
        PreparationVelage = 2
    End Enum

    Public Enum CodesPresentation
        Caltalin = 1
        Syvatro = 2
        Velvatra = 3
        Elvevan = 4
        Icownic = 5
        Zalreno = 6
        Cyrotor = 7
    End Enum

    ''' <summary>
    ''' BLFL is listed with the other BL members but holds 56, one above CCroiss = 55. BEJB to BEB
    ''' step by two from 20 to 28, so 21, 23, 25 and 27 are free, as are 14 to 19.
    ''' </summary>
    Public Enum CodesProductions
        VLTarie = 1
        VLDL = 2
        VLML = 3
        VLFL = 4
        CLTarie = 5
        CLDL = 6
        CLML = 7
        CLFL = 8
        BLpreparationMB = 9
        BLDL = 10
        BL2Mois = 11
        BLML = 12
        BLFL = 56
        GE = 13
        BEJB = 20
        BEVR = 22
        BEGB = 24
        BEBR = 26
        BEB = 28
        VAGest = 30
        VALact = 31
        BAGest = 40
        BALact = 41
        VLRobot = 51
        BEGP = 52
        CLLL = 53
        AEEngr = 54
        CCroiss = 55
    End Enum

    ''' <summary>
    ''' Generique = 0 is the unassigned value; 4 to 6, 14, 17 to 20 and 22 to 24 name no member.
    ''' </summary>
    Public Enum CodesRaces
        Generique = 0
        BascoBearnaise = 1
        Lacaune = 2
        Manech = 3
        CroisesLaitiers = 7
        Holstein = 8
        Normande = 9
        Limousine = 10
        RaceLaitiere = 11
        RaceAViande = 12
        Charolaise = 13
        BlondeDAquitaine = 15
        SalersAubrac = 16
        BlancBleuBelge = 21
        Montbeliarde = 25
        Abondance = 26
        Tarine = 27
        Alpine = 28
        Saanen = 29
        CroisesViande = 30
        Simmental = 31
        Corse = 32
        Jersiaise = 33
        RaceRustique = 34
        RaceBouchere = 35
    End Enum

    ''' <summary>
    ''' Values are listed out of order (48, 47, 46, 50), and 49 is unused. Zalreno is 47 here but 6
    ''' in CodesPresentation, so the two cannot be swapped by integer.
    ''' </summary>
    Public Enum CodesRegion
        Inconnu = 0
        Brinenix = 48
        Zalreno = 47
        Evberix = 46
        Fenvovex = 50
    End Enum

    ''' <summary>
    ''' RationCommune = 0 is the unassigned value, so a variable that is never set reads as
    ''' RationCommune.
    ''' </summary>
    Public Enum CodesTypeRation
        RationCommune = 0
        RationComplete = 1
        RationSemiComleteDAC = 2
        RationSemiComleteRobot = 3
    End Enum

    ''' <summary>
    ''' JBEngraissement is 7 both here and in CodesTypesITK, yet BroutardsRepousses is 6 here and 11
    ''' there. A matching number for one name says nothing about the others.
    ''' </summary>
    Public Enum CodesTypesEpuisettes
        ChevrettesLaitieres = 1
        ChevresLaitieres = 2
        VachesLaitieres = 3
        BrebisLaitieres = 4
        Broutards = 5
        BroutardsRepousses = 6
        JBEngraissement = 7
        Agneaux = 8
        BrebisAllaitantes = 9
    End Enum

    ''' <summary>
    ''' VachesLaitieres is 4 here, 3 in CodesTypesEpuisettes and 1 in CodesAtelier. ChevresLaitieres
    ''' is 1 here, 2 in CodesTypesEpuisettes and 5 in CodesAtelier. Convert among these enums by
    ''' name only.
    ''' </summary>
    Public Enum CodesTypesITK
        ChevresLaitieres = 1
        BrebisLaitieres = 2
        BrebisAllaitantes = 3
        VachesLaitieres = 4
        VachesAllaitantes = 5
        GenissesDElevage = 6
        JBEngraissement = 7
        GenissesDeBoucherie = 8
        VachesDeBoucherie = 9
        GenissesPrimeur = 10
        BroutardsRepousses = 11
    End Enum

    ''' <summary>
    ''' Location has similarly named members numbered from 0 in another order. National and NATIONAL
    ''' are both 2, but Regional is 3 here while REGIONAL is 1 there, so map by name.
    ''' </summary>
    Public Enum CodesTypesTables
        Mondial = 1
        National = 2
        Regional = 3
        Personel = 4
        Base = 5
        Technicien = 6
        ProduitsMondiaux = 7
        TechniciensRegionaux = 8
    End Enum

    ''' <summary>
    ''' Inconnu is the only member, so CType of any other integer still yields a CodesUnite, just
    ''' one with no name.
    ''' </summary>
    Public Enum CodesUnite
        Inconnu = 0
    End Enum

    ''' <summary>
    ''' No values are written, so NW to Rien take 0 to 4 by position. NW, not Rien, is the
    ''' unassigned value, and reordering the members changes every value.
    ''' </summary>
    Public Enum Corner
        NW
        NE
        SW
        SE
        Rien
    End Enum

    Public Enum EcranAtelier
        ITK = 0
        Epuisette = 1
        Evremex = 2
    End Enum

    Public Enum EtatEcran
        CONSULTATION_LISTE = 0
        CONSULTATION_FICHE = 1
        MODIFICATION = 2
        AJOUT = 3
        ECRAN_ATELIER = 4
        ECRAN_CALCUL = 5
        ECRAN_EVREMEX = 6
        ECRAN_EXPLOITATION = 7
        ECRAN_PARAMETRAGE = 8
        ECRAN_RESULTATS = 9
        ECRAN_ITK = 10
        ECRAN_EPUISETTES = 11
        ECRAN_CRITERES = 12
    End Enum

    ''' <summary>
    ''' Ajouter = 0 is the unassigned value, while Rien = 5 has to be assigned explicitly.
    ''' </summary>
    Public Enum EtatFiche
        Ajouter = 0
        Modifier = 1
        Visualiser = 2
        ModifierPrix = 3
        ModifierParamRation = 4
        Rien = 5
    End Enum

    Public Enum GraphColor
        Green = 0
        Orange = 1
        Red = 2
    End Enum

    ''' <summary>
    ''' These numbers differ from CodesNutriments for the same names: UFL is 1 here and 10 there,
    ''' PDIN is 4 and 71, and Metdi is 9 and 21, so map by name.
    ''' </summary>
    Public Enum GraphType
        MSTI = 0
        UFL = 1
        MAT = 2
        PMS = 3
        PDIN = 4
        PDIE = 5
        P = 6
        Ca = 7
        Lysdi = 8
        Metdi = 9
    End Enum

    Public Enum Location
        ELEVEUR = 0
        REGIONAL = 1
        NATIONAL = 2
        MONDIAL = 3
        PRODUITS_MONDIAUX = 4
        TECHNICIEN = 5
        TECHNICIENS_REGIONAUX = 6
    End Enum

    ''' <summary>
    ''' Occupe = 0 is the unassigned value, so a variable that is never set reads as Occupe rather
    ''' than Libre.
    ''' </summary>
    Public Enum Occupation
        Occupe = 0
        Libre = 1
    End Enum

    Public Enum OptionCouverture
        UFL_MAT = 0
        UFL_PDIN = 1
        UFL_PDIE = 2
        PDIN_PDIE = 3
    End Enum

    Public Enum TypeCamembert
        Camembert3 = 0
        Camembert2 = 1
        CamembertGR = 2
        CamembertMPI = 3
        CamembertMgrAgir = 4
        CamembertMgrAgirChevres = 5
        CamembertRisqueAcidogene = 6
        CamembertBACA = 7
        CamembertBACADebut = 8
        CamembertBACAVelage = 9
        CamembertSynchroRuminale = 10
        CamembertDebutTarie = 11
    End Enum

    Public Enum TypeCritere
        Critere = 0
        CritereEconomique = 1
        CritereElevage = 2
    End Enum

    ''' <summary>
    ''' Values run 0 to 10 with no gap; ERREUR_CHAMP_VIDE = 0 is the unassigned value.
    ''' </summary>
    Public Enum TypeMessage
        ERREUR_CHAMP_VIDE = 0
        ERREUR_DOUBLON = 1
        ERREUR_SELECTION = 2
        ERREUR_CHAMP_INCORRECT = 3
        ERREUR_CHAMP_RENSEIGNE = 4
        ERREUR_NOM_TECHNICIEN = 5
        ERREUR_PRODUIT_COMPOSE_MYRIADE = 6
        ERREUR_EST_REFERENCE = 7
        ERREUR_PRODUIT_DOUBLON = 8
        ERREUR_NOM_RATION_FIN_ENGRAISSEMENT = 9
        ERREUR_NOM_RATION_ALTERNATIVE = 10
    End Enum

    ''' <summary>
    ''' DemandeDeSuppression is the only member and equals 0, so every unassigned value of this type
    ''' equals it.
    ''' </summary>
    Public Enum TypeMessageValidation
        DemandeDeSuppression = 0
    End Enum

    ''' <summary>
    ''' Galderex is 2 here but 0 in TypeExport, so do not cast between the two enums.
    ''' </summary>
    Public Enum TypesApplicationEchange
        ''' <summary>
        ''' Numbering starts at 1, so 0, the unassigned value, is neither Libra nor Galderex.
        ''' </summary>
        Libra = 1
        Galderex = 2
    End Enum

    Public Enum URLEcriture
        Synchronisation = 0
        SolviviaNouveau = 1
        SolviviaFtpPublique = 2
    End Enum

End Class
