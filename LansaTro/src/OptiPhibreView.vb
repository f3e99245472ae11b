'------------------------------------------------------
Public Class OptiPhibreView
#Region "Propriétés"
    '-------------------
    Public Property Affichage As Windows.Visibility
    ''' <summary>
    ''' Governs the graph header on its own: it is hidden when the model returns no elements, even
    ''' while the main block stays visible.
    ''' </summary>
    Public Property AffichageEnteteOptiphibre As Windows.Visibility
    Public Property txtNDFDig As String   ''L’ otiphibre:'=TXT(E61;"##0")&" g/kgMS"
    Public Property txtTauxNDFDig As String 'Taux digestibilité du NDF:'=TXT(E62;"##0.#")&" %"
    ''' <summary>
    ''' Init appends to this list without clearing it, so each further call on the same instance
    ''' adds another set of graphs.
    ''' </summary>
    Public Property ListeGraphes As New List(Of GrapheOptiphibreView)

    Public Property Entete As String
    Public Property EnteteNDF As String
    Public Property EnteteTauxNDF As String
    Public Property TypeRation As String
    Public Property Repere As String
    Public Property Commentaire As String
    '-------------------
#End Region

    '-------------------
    Public Function Init(ByVal RationEnCours As Ration, Optional donnees As DonneesCalcul = Nothing) As Boolean
        ' Returns True only when TauxNDF exists and the nutrient is found. In every other case
        ' Affichage is Collapsed and the method returns False.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ''Libellés
        Entete = TraitementChaines.Traduire("Diagnostic Opti'pHibre", False, False, "")

        ' All labels are translated before any data check, so they are filled even when the method
        ' returns False.
        EnteteNDF = TraitementChaines.Traduire("NDF dig (g/kgMS)", False, False, "")
        EnteteTauxNDF = TraitementChaines.Traduire("Digestibilité NDF (%)", False, False, "")
        Me.TypeRation = TraitementChaines.Traduire("Type de ration", False, False, "")
        Repere = TraitementChaines.Traduire("Repère niveau de NDF digestible", False, False, "")
        Commentaire = TraitementChaines.Traduire("Les repères sont donnés par rapport à des niveaux moyens attendus par type de ration", False, False, "")


        ' With no data passed in, the data of the ration's current step is used.
        If IsNothing(donnees) Then
            donnees = RationEnCours.EtapeEnCours.Donnees
        End If


        'nutriment132 <=> NDF dig sur RDT Phibre (g/kgMS)
        If Not IsNothing(donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.TauxNDF) Then
            ' Throws if two entries share this code. When the code is absent the whole block is
            ' hidden.
            Dim ndfNutr = donnees.ListeNutrimentsEtapeEnCours.Where(Function(sourceDB) sourceDB.Code_nutriment = BiblioNutrimentsEnum.RDT_Pdig_sur_NDF_cellulase).SingleOrDefault
            If IsNothing(ndfNutr) Then
                Me.Affichage = Windows.Visibility.Collapsed
                Return False
            Else
                ''=If('Fourrages et aliments'!O24>0;'Fourrages et aliments'!O24;"-")
                Me.Affichage = Windows.Visibility.Visible

                ' Val reads the numeric value and "##0" drops the decimals, so 412.6 shows as
                ' "413". The rate keeps one decimal, so 45.26 shows as "45.3".
                Me.txtNDFDig = Format(Val(ndfNutr.Valeur), "##0")
                Me.txtTauxNDFDig = Format(Val(donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.TauxNDF), "##0.#")

                ''Creation des graphes
                Dim optiphibreviewmodel = New OptipHibreViewModel(RationEnCours.Code_production, RationEnCours.Code_race)

                ' The elements depend on the ration's production and breed codes, which are passed
                ' to the model.
                Dim listeIP = optiphibreviewmodel.GetListeElements

                If listeIP.Count = 0 Then
                    Me.AffichageEnteteOptiphibre = Windows.Visibility.Collapsed
                Else
                    Me.AffichageEnteteOptiphibre = Windows.Visibility.Visible

                End If

                ' Each element gets its own graph, built from the same ration and data.
                For Each Indicateur In listeIP
                    Dim Graphe As New GrapheOptiphibreView
                    Graphe.Init(RationEnCours, Indicateur, donnees)
                    Me.ListeGraphes.Add(Graphe)
                Next
                ' Returns True even when no graph was built.
                Return True

            End If

        Else
            ' Without a NDF digestibility rate nothing is shown and no graphs are built.
            Me.Affichage = Windows.Visibility.Collapsed

            Return False
        End If
    End Function
End Class
'------------------------------------------------------
