' PeriodeEngraissementViewModel keeps the criterion lists and the PeriodeEngraissement records of
' one calculation, derives a PV and a GMQ for each period, and validates these values.
' ChargerListes splits economic criteria on their Critere_conduite flag, and ChargerListeCriteres
' stores the production criteria. ChargerListePeriodes reads the conduct list, and when it loads a
' calculation with no usable saved values it also reads the complete production list, so both
' loaders must run before it. ChargerListePeriodes then queries db, fixes the chosen period in
' Donnees, sets each period's flags and fills PV and GMQ, either from saved
' CalculPeriodeEngraissement rows or through RecalculPeriodesEngraissement.
' ChangerPeriodeEngraissement and RecopierCriterePV later move the choice and copy its values back
' into the criteria.
Imports System.Data.Linq.SqlClient

''' <summary>
''' State lives in the five list fields and Donnees. Clone re-points the copy's chosen period to the
''' element at the same index in the copy's own period list.
''' </summary>
Public Class PeriodeEngraissementViewModel

    Implements ICloneable

#Region "Variables"
    'Criteres de conduite
    Private _listeCriteresConduite As List(Of CalculCritereEconomique)
    'Criteres économiques
    Private _listeCriteresEconomique As List(Of CalculCritereEconomique)
    'Critères de production
    Private _listeCriteresProduction As List(Of CalculCritere)
    ''' <summary>
    ''' This is the same list instance that ChargerListeCriteres receives, with PoidsVif, GMQ and
    ''' CritereTypeRation still in it. ValiderCriteres, ValiderCritere and RecopierCriterePV write
    ''' Valeur on its PoidsVif and GMQ entries.
    ''' </summary>
    Private _listeCriteresProductionComplete As List(Of CalculCritere)
    ''' <summary>
    ''' ChargerListePeriodes replaces this with a new list on each reload and adds the displayed
    ''' periods in query order. Donnees.PeriodeChoisi is normally picked from these elements.
    ''' </summary>
    Private _listePeriodesEngraissement As List(Of PeriodeEngraissement)
    'Données
    Private _donnees As PeriodeEngraissementDonnees


#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Like the other setters below, this one changes the backing field only when IsEquals reports
    ''' the new value as different. The getter returns the stored list itself, so callers can modify
    ''' it in place.
    ''' </summary>
    Public Property ListeCriteresConduite() As List(Of CalculCritereEconomique)
        Get
            Return _listeCriteresConduite
        End Get
        Set(value As List(Of CalculCritereEconomique))
            If Not IsEquals(_listeCriteresConduite, value) Then
                _listeCriteresConduite = value
            End If
        End Set
    End Property

    Public Property ListeCriteresEconomique() As List(Of CalculCritereEconomique)
        Get
            Return _listeCriteresEconomique
        End Get
        Set(value As List(Of CalculCritereEconomique))
            If Not IsEquals(_listeCriteresEconomique, value) Then
                _listeCriteresEconomique = value
            End If
        End Set
    End Property

    Public Property ListeCriteresProduction() As List(Of CalculCritere)
        Get
            Return _listeCriteresProduction
        End Get
        Set(value As List(Of CalculCritere))
            If Not IsEquals(_listeCriteresProduction, value) Then
                _listeCriteresProduction = value
            End If
        End Set
    End Property

    Public Property ListeCriteresProductionComplete() As List(Of CalculCritere)
        Get
            Return _listeCriteresProductionComplete
        End Get
        Set(value As List(Of CalculCritere))
            If Not IsEquals(_listeCriteresProductionComplete, value) Then
                _listeCriteresProductionComplete = value
            End If
        End Set
    End Property

    Public Property ListePeriodesEngraissement() As List(Of PeriodeEngraissement)
        Get
            Return _listePeriodesEngraissement
        End Get
        Set(value As List(Of PeriodeEngraissement))
            If Not IsEquals(_listePeriodesEngraissement, value) Then
                _listePeriodesEngraissement = value
            End If
        End Set
    End Property

    Public Property Donnees() As PeriodeEngraissementDonnees
        Get
            Return _donnees
        End Get
        Set(value As PeriodeEngraissementDonnees)
            If Not IsEquals(_donnees, value) Then
                _donnees = value
            End If
        End Set
    End Property

#End Region

#Region "Méthodes"

    Public Function Clone() As Object Implements System.ICloneable.Clone

        ' MemberwiseClone is followed by replacing the five lists and Donnees, whose chosen period
        ' points into the copy's own list.
        Dim source As PeriodeEngraissementViewModel = DirectCast(Me.MemberwiseClone(), PeriodeEngraissementViewModel)

        source.ListeCriteresConduite = CloneListe(Of CalculCritereEconomique)(Me.ListeCriteresConduite)
        source.ListeCriteresEconomique = CloneListe(Of CalculCritereEconomique)(Me.ListeCriteresEconomique)
        source.ListeCriteresProduction = CloneListe(Of CalculCritere)(Me.ListeCriteresProduction)
        source.ListeCriteresProductionComplete = CloneListe(Of CalculCritere)(Me.ListeCriteresProductionComplete)
        source.ListePeriodesEngraissement = CloneListe(Of PeriodeEngraissement)(Me.ListePeriodesEngraissement)

        If Not IsNothing(Me.Donnees) Then
            source.Donnees = DirectCast(Me.Donnees.Clone(), PeriodeEngraissementDonnees)
            If Not IsNothing(Me.ListePeriodesEngraissement) AndAlso Not IsNothing(source.ListePeriodesEngraissement) Then
                ' The index is taken in the original list and reused in the copy, which relies on
                ' CloneListe keeping order and count. When the chosen period is not in the
                ' original list, IndexOf gives -1, and the copy keeps whatever PeriodeChoisi
                ' Donnees.Clone produced.
                Dim index As Integer = Me.ListePeriodesEngraissement.IndexOf(Me.Donnees.PeriodeChoisi)
                If index >= 0 AndAlso index < source.ListePeriodesEngraissement.Count Then
                    source.Donnees.PeriodeChoisi = source.ListePeriodesEngraissement(index)
                End If
            End If
        End If

        Return source

    End Function


#Region "Charger les listes"

    Friend Sub ChargerListes(ByVal listeCalculCritereEconomique As List(Of CalculCritereEconomique))

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' A Nothing argument leaves both lists as they were. Otherwise every element lands in
        ' exactly one of two new lists, according to its Critere_conduite flag.
        If Not IsNothing(listeCalculCritereEconomique) Then
            ListeCriteresConduite =
                (From source In listeCalculCritereEconomique Where source.CritereEconomiqueX.Critere_conduite).ToList()
            ListeCriteresEconomique = 
                (From source In listeCalculCritereEconomique Where Not source.CritereEconomiqueX.Critere_conduite).ToList()
        End If

    End Sub

    Friend Sub ChargerListeCriteres(ByVal listeCalculCritere As List(Of CalculCritere))

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(listeCalculCritere) Then
            ' PoidsVif, GMQ and CritereTypeRation are left out of the production list because PV
            ' and GMQ are carried per period; the complete list below keeps them.
            ListeCriteresProduction =
                (From source In listeCalculCritere Where Not New CodesCriteres() {CodesCriteres.PoidsVif, CodesCriteres.GMQ, CodesCriteres.CritereTypeRation}.Contains(source.CritereX.Code_critere)).ToList()
            ' The argument itself is stored, not a copy, so later writes to Valeur through this
            ' list show up in the caller's objects.
            ListeCriteresProductionComplete = listeCalculCritere
        End If

    End Sub

    ''' <summary>
    ''' The period list is rebuilt only when Donnees is new or one of its five stored inputs
    ''' changed; otherwise the current periods, choice and values stay untouched. When
    ''' ChargementCalcul is set, the choice comes from rationEnCours.Code_periode and PV/GMQ come
    ''' from saved rows, not from recalculation.
    ''' </summary>
    Friend Sub ChargerListePeriodes(ByVal rationEnCours As Ration, ByVal rationUnique As Boolean, ByVal ChargementCalcul As Boolean, ByVal gmq As Single)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        '2020-04-18 : mise à jour du rendement
        Dim ModifierDonnees As Boolean = False

        Dim PoidsEntree As Single
        Dim PoidsCarcasse As Single
        Dim Rendement As Single
        Dim GmqReference As Single = 0

        ' With no conduct criteria, PoidsEntree, PoidsCarcasse and Rendement stay at 0, and those
        ' zeros take part in the change test below.
        If Not IsNothing(ListeCriteresConduite) AndAlso ListeCriteresConduite.Count > 0 Then

            'Les données pour verifier si elles sont modifiées
            PoidsEntree = (From source In ListeCriteresConduite Where source.Code_critere_economique = 2).SingleOrDefault().Valeur
            PoidsCarcasse = (From source In ListeCriteresConduite Where source.Code_critere_economique = 6).SingleOrDefault().Valeur
            Dim PuissenceCarcasse As Single = (From source In ListeCriteresConduite Where source.Code_critere_economique = 5).SingleOrDefault().Valeur


            'le taux de rendement
            '2020-04-18 : calcul du rendement et du gmqReference
            Rendement = 0
            GmqReference = 0
            If PuissenceCarcasse > 0 Then
                ' Example: PoidsCarcasse 420 and a code 5 value of 60 give Rendement 420 / 60 *
                ' 100 = 700. A code 5 value of 0 or less keeps Rendement at 0 instead of dividing
                ' by zero.
                Rendement = PoidsCarcasse / PuissenceCarcasse * 100
            End If

        End If

        If IsNothing(Donnees) Then

            ' A fresh Donnees always counts as changed, so the first call always loads the
            ' periods.
            Donnees = New PeriodeEngraissementDonnees
            ModifierDonnees = True

        Else

            ' A reload happens when any of the four stored values differs or Rendement differs.
            ' The comparisons use exact Single equality, so even a tiny change in gmq triggers a
            ' full reload.
            If Not (Donnees.RationUnique = rationUnique _
                    AndAlso Donnees.GmqBande = gmq _
                    AndAlso Donnees.PoidsEntree = PoidsEntree _
                    AndAlso Donnees.PoidsCarcasse = PoidsCarcasse) OrElse
                    Donnees.Rendement <> Rendement Then

                ModifierDonnees = True

            End If

        End If

        ' The new inputs are stored before the reload, so the next call compares against them.
        If ModifierDonnees Then

            Donnees.RationUnique = rationUnique
            Donnees.GmqBande = gmq
            Donnees.PoidsEntree = PoidsEntree
            Donnees.PoidsCarcasse = PoidsCarcasse
            Donnees.Rendement = Rendement

        End If


        If ModifierDonnees Then

            Dim ListePeriodesEngraissementDonnees As List(Of PeriodeEngraissement)
            If rationUnique Then
                ' With a single ration, every displayed period is offered; otherwise only periods
                ' flagged Ration_biphase are offered.
                ListePeriodesEngraissementDonnees = (From source In db.PeriodeEngraissement Where source.Affiche).ToList()
            Else
                ListePeriodesEngraissementDonnees = (From source In db.PeriodeEngraissement _
                                                     Where source.Ration_biphase = True And source.Affiche).ToList()
            End If

            ListePeriodesEngraissement = New List(Of PeriodeEngraissement)

            ' These are the saved per-period values of this calculation, restricted to the
            ' CODE_TECHNICIEN_BASE user and the CODE_REGION_BASE region.
            Dim ListeCalculPeriodesEngraissement = (From source In db.CalculPeriodeEngraissement _
                                                    Where source.Code_calcul = rationEnCours.Code_calcul _
                                                    And source.Code_user = CODE_TECHNICIEN_BASE _
                                                    And source.Code_region_user = CODE_REGION_BASE Select source).ToList()

            ' A single saved value that Val reads as 0, for example "0", empty or non-numeric
            ' text, discards all saved rows. The empty list then sends the loading path to the
            ' recalculation branch at the end.
            Dim PasDeValeur As Boolean = False
            For Each calculPerEng In ListeCalculPeriodesEngraissement
                If Microsoft.VisualBasic.Val(calculPerEng.Valeur) = 0 Then
                    PasDeValeur = True
                    Exit For
                End If
            Next

            If PasDeValeur Then
                ListeCalculPeriodesEngraissement = New List(Of CalculPeriodeEngraissement)
            End If

            If Not IsNothing(ListePeriodesEngraissementDonnees) AndAlso ListePeriodesEngraissementDonnees.Count > 0 Then

                'On doit choisir un période engraissement

                If ChargementCalcul Then

                    ' A Code_periode of Nothing falls back to the Par_defaut period. Otherwise the
                    ' code must match one loaded period; if it does not, PeriodeChoisi is Nothing
                    ' and reading its Code_periode_engraissement throws. The same throw happens
                    ' when there is not exactly one Par_defaut period.
                    Dim CodePeriodeChoisi As Integer? = rationEnCours.Code_periode
                    'c'est le chargement d'un ration
                    'Si la période = passage -> code_periode = null
                    If Not IsNothing(CodePeriodeChoisi) Then
                        Donnees.PeriodeChoisi = (From source In ListePeriodesEngraissementDonnees Where (source.Code_periode_engraissement = CodePeriodeChoisi)).SingleOrDefault()
                        Donnees.CodePeriodeChoisi = Donnees.PeriodeChoisi.Code_periode_engraissement
                    Else
                        Donnees.PeriodeChoisi = (From source In ListePeriodesEngraissementDonnees Where source.Par_defaut = True).SingleOrDefault()
                        Donnees.CodePeriodeChoisi = Donnees.PeriodeChoisi.Code_periode_engraissement
                    End If

                Else

                    ' Outside loading, an existing choice is kept across reloads, and only an
                    ' empty one is set to the Par_defaut period.
                    If IsNothing(Donnees.PeriodeChoisi) Then

                        Donnees.PeriodeChoisi = (From source In ListePeriodesEngraissementDonnees Where source.Par_defaut = True).SingleOrDefault()
                        Donnees.CodePeriodeChoisi = Donnees.PeriodeChoisi.Code_periode_engraissement

                    End If

                End If

                For Each source In ListePeriodesEngraissementDonnees

                    ' With a single ration, only the chosen period is selected and enabled, and
                    ' the others are unselected and disabled. With two rations, every period is
                    ' selected and enabled.
                    If source.Code_periode_engraissement = Donnees.CodePeriodeChoisi Or rationUnique = False Then
                        source.EstSelectionnePeriodeEngraissement = True
                        source.Disabled = False
                    Else
                        source.EstSelectionnePeriodeEngraissement = False
                        source.Disabled = True
                    End If

                    ' Example: a single ration with chosen code 2 leaves period 2 alone selected
                    ' but re-enables all periods. With chosen code 1, the other periods stay
                    ' disabled.
                    If Donnees.CodePeriodeChoisi = 2 Then
                        source.Disabled = False
                    End If

                    source.EstUnique = rationUnique

                    'On va charger le pv
                    If ChargementCalcul Then

                        ' Only PoidsVif and GMQ rows are copied into the period, and rows with
                        ' other Code_critere values are ignored. When a code appears several
                        ' times, the last row wins.
                        Dim ListePeriod = (From item In ListeCalculPeriodesEngraissement _
                                           Where item.Code_periode = source.Code_periode_engraissement Select item).ToList()


                        If Not IsNothing(ListePeriod) Then

                            For Each period In ListePeriod

                                Select Case period.Code_critere
                                    Case CodesCriteres.PoidsVif
                                        source.PV = period.Valeur
                                    Case CodesCriteres.GMQ
                                        source.GMQ = period.Valeur
                                End Select

                            Next

                        End If

                    End If

                    ListePeriodesEngraissement.Add(source)

                Next

                If Not ChargementCalcul Then

                    ' Outside loading, PV and GMQ of the periods are derived from the conduct
                    ' criteria.
                    RecalculPeriodesEngraissement(ChargementCalcul, gmq)

                Else
                    ' A loaded calculation without usable saved rows first gets computed values.
                    ' Period 2 is then overwritten with the PoidsVif value of the complete
                    ' production list and a GMQ from it, which needs exactly one PoidsVif
                    ' criterion there.
                    If ListeCalculPeriodesEngraissement.Count = 0 Then
                        RecalculPeriodesEngraissement(False, gmq)

                        Dim source As PeriodeEngraissement
                        For Each source In ListePeriodesEngraissement


                            Select Case source.Code_periode_engraissement

                                Case 2

                                    source.PV = (From item In ListeCriteresProductionComplete Where item.Code_critere = CodesCriteres.PoidsVif).SingleOrDefault().Valeur

                                    source.GMQ = CalculeBesoinsJBBR.RenvoieGMQ(source.PV, gmq)

                            End Select

                        Next

                    End If
                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' Does nothing when ChargementCalcul is True or the conduct list is Nothing. Otherwise it
    ''' reads codes 2, 6 and 5 and walks ListePeriodesEngraissement, which must not be Nothing.
    ''' </summary>
    Public Sub RecalculPeriodesEngraissement(ByVal ChargementCalcul As Boolean, ByVal gmq As Single)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not ChargementCalcul Then

            If Not IsNothing(ListeCriteresConduite) Then

                Dim PoidsEntree As Single = (From source In ListeCriteresConduite Where source.Code_critere_economique = 2 Select source.Valeur).SingleOrDefault()
                Dim PoidsCarcasse As Single = (From source In ListeCriteresConduite Where source.Code_critere_economique = 6 Select source.Valeur).SingleOrDefault()
                Dim PuissenceCarcasse As Single = (From source In ListeCriteresConduite Where source.Code_critere_economique = 5 Select source.Valeur).SingleOrDefault()

                'le taux de rendement
                '2020-04-18 : calcul du rendement
                Dim Rendement As Single = 0
                If PuissenceCarcasse > 0 Then
                    Rendement = PoidsCarcasse / PuissenceCarcasse * 100
                End If

                Dim periode As PeriodeEngraissement
                For Each periode In ListePeriodesEngraissement

                    ' Example with PoidsEntree 300, PoidsCarcasse 420 and a code 5 value of 60:
                    ' Rendement is 700, so period 1 gets 0.1 * (700 - 300) + 300 = 340, period 2
                    ' gets 500 and period 3 gets 660.
                    Select Case periode.Code_periode_engraissement

                        Case 1

                            '2018-06-14 : on recalcule le pv en fonction du rendement du lot
                            If PuissenceCarcasse > 0 Then
                                periode.PV = 0.1 * ((PoidsCarcasse / PuissenceCarcasse * 100) - PoidsEntree) + PoidsEntree
                            End If

                        Case 2

                            ' When code 5 is 0, period 1 keeps its previous PV, while periods 2
                            ' and 3 use Rendement 0. With PoidsEntree 300 they get 150 and 30.
                            periode.PV = (Rendement - PoidsEntree) * 0.5 + PoidsEntree

                        Case 3

                            periode.PV = (Rendement - PoidsEntree) * 0.9 + PoidsEntree

                    End Select

                    ' GMQ follows from the new PV through RenvoieGMQ. Periods with other codes
                    ' keep their PV but still get GMQ recomputed when that PV is positive. A PV of
                    ' 0 or less leaves GMQ unchanged.
                    If periode.PV > 0 Then
                        periode.GMQ = CalculeBesoinsJBBR.RenvoieGMQ(periode.PV, gmq)
                    End If

                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' The five lists are checked in order, and the first invalid element returns False. Lists that
    ''' are Nothing are skipped, so True means every present element passed.
    ''' </summary>
    Public Function ValiderCriteres() As Boolean

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim ListeCriteres As Object()
        Dim Critere As Object

        ' Lists are told apart with Equals, which for List(Of T) compares references, so each
        ' branch below runs for the list that is the same instance as that property.
        ListeCriteres = New Object() {ListeCriteresConduite,
                                      ListeCriteresEconomique,
                                      ListeCriteresProduction,
                                      ListeCriteresProductionComplete,
                                      ListePeriodesEngraissement}

        Dim InfoBulle As String

        For Each ListeCriteresSelectionne In ListeCriteres

            If Not IsNothing(ListeCriteresSelectionne) Then

                ' Elements are typed Object and their members are reached by late binding, so each
                ' list's element type must expose the member read for it.
                For Each Critere In ListeCriteresSelectionne

                    InfoBulle = ""
                    If ListeCriteresSelectionne.Equals(ListeCriteresConduite) Then
                        InfoBulle = GestionDonnees.RenvoieNom(Critere.Code_critere_economique, "CRITERE_ECONOMIQUE", "", "", "", False, True, False, "")
                    End If

                    If ListeCriteresSelectionne.Equals(ListeCriteresEconomique) Then
                        InfoBulle = GestionDonnees.RenvoieNom(Critere.Code_critere_economique, "CRITERE_ECONOMIQUE", "", "", "", False, True, False, "")
                    End If

                    If ListeCriteresSelectionne.Equals(ListeCriteresProduction) Then
                        InfoBulle = GestionDonnees.RenvoieNom(Critere.Code_critere, "CRITERE", "", "", "", False, True, False, "")
                    End If

                    If ListeCriteresSelectionne.Equals(ListeCriteresProductionComplete) Then
                        InfoBulle = GestionDonnees.RenvoieNom(Critere.Code_critere, "CRITERE", "", "", "", False, True, False, "")
                    End If


                    If ListeCriteresSelectionne.Equals(ListePeriodesEngraissement) Then

                        ' For each period, the shared GMQ criterion of the complete list receives
                        ' that period's GMQ and is validated with its own rules. After the loop it
                        ' keeps the GMQ of the last period checked, which the caller's list also
                        ' sees. This needs exactly one GMQ criterion in the complete list.
                        Dim critPV As CalculCritere = (From source In ListeCriteresProductionComplete Where source.Code_critere = CodesCriteres.PoidsVif Select source).SingleOrDefault()
                        Dim critGMQ As CalculCritere = (From source In ListeCriteresProductionComplete Where source.Code_critere = CodesCriteres.GMQ Select source).SingleOrDefault()
                        critGMQ.Valeur = DirectCast(Critere, PeriodeEngraissement).GMQ

                        If Not critGMQ.ValiderCritere() Then
                            Return False
                        End If
                    Else
                        ' Every element of the four criterion lists must be a CalculCritereCommun,
                        ' or DirectCast throws InvalidCastException.
                        If Not DirectCast(Critere, CalculCritereCommun).ValiderCritere() Then
                            Return False
                        End If
                    End If

                Next

            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' A period value is validated by copying it into the matching criterion of the complete list
    ''' and calling that criterion's ValiderCritere, so the criterion's Valeur stays changed
    ''' afterwards. Codes other than PoidsVif and GMQ return True without any check. For those two
    ''' codes, a missing criterion makes the assignment throw.
    ''' </summary>
    Public Function ValiderCritere(ByVal periode As PeriodeEngraissement, ByVal codeCritere As Integer) As Boolean

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim critere As CalculCritere = (From source In ListeCriteresProductionComplete Where source.Code_critere = codeCritere Select source).SingleOrDefault()

        Dim valide As Boolean = True

        Select Case codeCritere

            Case CodesCriteres.PoidsVif

                critere.Valeur = periode.PV
                valide = critere.ValiderCritere()

            Case CodesCriteres.GMQ

                critere.Valeur = periode.GMQ
                valide = critere.ValiderCritere()

        End Select

        Return valide

    End Function


    ''' <summary>
    ''' Moves the choice to code_periode and refreshes the selection flags, using the RationUnique
    ''' stored in Donnees rather than a parameter. Nothing happens when Donnees is Nothing.
    ''' </summary>
    Friend Sub ChangerPeriodeEngraissement(ByVal code_periode As Integer)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(Donnees) Then
            Donnees.CodePeriodeChoisi = code_periode

            ' The code is stored before this check, so with no periods Donnees holds the new code
            ' while PeriodeChoisi is unchanged.
            If IsNothing(ListePeriodesEngraissement) OrElse ListePeriodesEngraissement.Count = 0 Then
                Exit Sub
            End If

            Donnees.PeriodeChoisi = (From source In ListePeriodesEngraissement _
                                     Where (source.Code_periode_engraissement = Donnees.CodePeriodeChoisi) Select source).SingleOrDefault()

            ' An unknown code sets PeriodeChoisi to Nothing and leaves every flag as it was, while
            ' CodePeriodeChoisi keeps the unknown code.
            If Not IsNothing(Donnees.PeriodeChoisi) Then

                For Each source In ListePeriodesEngraissement

                    ' The flag rules match ChargerListePeriodes. For example, with RationUnique
                    ' and code 3, only period 3 is selected and the rest are disabled, while code
                    ' 2 re-enables all periods.
                    If (source.Code_periode_engraissement = Donnees.CodePeriodeChoisi) Or Not Donnees.RationUnique Then
                        source.EstSelectionnePeriodeEngraissement = True
                        source.Disabled = False
                    Else
                        source.EstSelectionnePeriodeEngraissement = False
                        source.Disabled = True
                    End If

                    If Donnees.CodePeriodeChoisi = 2 Then
                        source.Disabled = False
                    End If

                Next

            End If

        End If

    End Sub

    '2018-10-16 : Calcul du GMQ bande pour les actions plan rationnement
    Public Shared Function RenvoieGMQBande(ByVal RationBiPhase As Boolean, _
                                           ByVal PremierePhase As Boolean, _
                                           ByVal gmqReference As Single, _
                                           ByVal GMQ_bande As Integer?, _
                                           ByVal actionPlanRationnement As Boolean) As Single

        ' Results pass through the Integer gmqBande, so a fractional gmqReference is rounded by
        ' VB's conversion before being returned as Single: 1200.5 becomes 1200 and 1201.5 becomes
        ' 1202.
        Dim gmqBande As Integer

        ' With PUBLICATION_CDC_NOV_2018 set, only the second phase of a two-phase ration differs,
        ' taking GMQ_bande - 100, and actionPlanRationnement has no effect.
        If PUBLICATION_CDC_NOV_2018 Then

            If Not RationBiPhase Then
                gmqBande = gmqReference
            Else

                If PremierePhase Then
                    gmqBande = gmqReference
                Else
                    gmqBande = GMQ_bande - 100
                End If

            End If

        Else

            ' Without the flag and with gmqReference 1000, a single ration gives 1000, or 1150
            ' with actionPlanRationnement. A two-phase ration gives 1150 in the first phase and
            ' 900 in the second.
            gmqBande = gmqReference

            If Not RationBiPhase Then

                If actionPlanRationnement Then
                    gmqBande = gmqReference + 150
                End If

            Else

                If PremierePhase Then
                    gmqBande = gmqReference + 150
                Else
                    gmqBande = gmqReference - 100
                End If

            End If

        End If

        Return gmqBande

    End Function

    Public Shared Function RenvoiePV(ByVal RationBiPhase As Boolean, _
                                     ByVal PremierePhase As Boolean, _
                                     ByVal pv As Single, _
                                     ByVal gmqReference As Single, _
                                     ByVal PVfin As Single, _
                                     ByVal poidsEntree As Single) As Single

        ' A single ration returns pv unchanged; only two-phase rations derive a new value.
        If RationBiPhase Then

            If PremierePhase Then
                ' Example: poidsEntree 300 and PVfin 700 give 500 for the first phase.
                pv = (poidsEntree + PVfin) / 2
            Else
                ' Example: PVfin 700 and gmqReference 1200 give 700 - 1200 / 1000 * 30 = 664 for
                ' the second phase.
                pv = PVfin - (gmqReference / 1000 * 30)
            End If

        End If

        Return pv

    End Function

    'Recopie le PV et le gmq != de la période choisi
    Public Sub RecopierCriterePV()

        ' The chosen period's PV and GMQ are written, through Val, into the PoidsVif and GMQ
        ' criteria of the complete list. This also replaces any value that ValiderCriteres or
        ' ValiderCritere left in them. Donnees, the complete list and PeriodeChoisi must all be
        ' set; otherwise nothing changes.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(Donnees) AndAlso Not IsNothing(ListeCriteresProductionComplete) AndAlso Not IsNothing(Donnees.PeriodeChoisi) Then

            For Each Critere In ListeCriteresProductionComplete

                If Critere.Code_critere = CodesCriteres.PoidsVif Then
                    Critere.Valeur = Val(Donnees.PeriodeChoisi.PV)
                End If
                
                If Critere.Code_critere = CodesCriteres.GMQ Then
                    Critere.Valeur = Val(Donnees.PeriodeChoisi.GMQ)
                End If

            Next

        End If

    End Sub

#End Region

#End Region

End Class
