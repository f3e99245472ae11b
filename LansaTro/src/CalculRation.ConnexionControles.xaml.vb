Partial Public Class CalculRation
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

    ''' <summary>
    ''' The markup loader calls this with an id and the object it created for each named element or
    ''' event hookup as the page loads. Each case stores the object in its field so the code-behind
    ''' can reach it. A field stays Nothing until its id has arrived. The ids come from the markup,
    ''' so adding, removing or reordering named elements there moves them, and this table must
    ''' change to match.
    ''' </summary>
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' CType throws InvalidCastException when the object's type differs from the case's type.
        ' Changing an element's type in the markup therefore needs the field and cast changed with
        ' it.
        Select Case connectionId
            ' Each call runs at most one case, because every case label is a distinct constant.
            ' The method keeps no state beyond the fields it writes, so a repeated id overwrites
            ' the field with the newer object. For example, Connect(1, gridA) followed by
            ' Connect(1, gridB) leaves LayoutGrid holding gridB. If target is Nothing, CType
            ' yields Nothing without throwing, and the field is set to Nothing.
            Case 1
                Me.LayoutGrid = CType(target, System.Windows.Controls.Grid)
            Case 2
                ' The cast is to Shapes.Rectangle, so the element with this id must be a Rectangle
                ' or derive from it, whatever the field name suggests.
                Me.borderAlternative = CType(target, System.Windows.Shapes.Rectangle)
            Case 3
                Me.grdLancementCalcul = CType(target, System.Windows.Controls.Grid)
            Case 4
                Me.imgWaiting = CType(target, System.Windows.Controls.Image)
            Case 5
                ' Ids 5, 6 and 7 are a Grid, a Border and a user control in a row. The same
                ' pattern recurs at 8 to 10, 11 to 13, 14 to 16, 202 to 204, 205 to 207 and 223 to
                ' 225. Checking each triple as a unit against the markup catches most renumbering
                ' slips.
                Me.grdListeProduits = CType(target, System.Windows.Controls.Grid)
            Case 6
                Me.UnenabledBorder = CType(target, System.Windows.Controls.Border)
            Case 7
                ' ucListeProduitsEleveur receives a ListeProduitsJalvelio. The markup must create
                ' that control or a subclass of it for the cast to pass.
                Me.ucListeProduitsEleveur = CType(target, LansaTro.ListeProduitsJalvelio)
            Case 8
                Me.grdSauvegarde = CType(target, System.Windows.Controls.Grid)
            Case 9
                Me.UnenabledBorderSauvegarde = CType(target, System.Windows.Controls.Border)
            Case 10
                Me.ucSasieNom = CType(target, LansaTro.SaisieNom)
            Case 11
                Me.grdGrapheCI = CType(target, System.Windows.Controls.Grid)
            Case 12
                Me.graphCIBorder = CType(target, System.Windows.Controls.Border)
            Case 13
                Me.graphCI = CType(target, LansaTro.GraphCI)
            Case 14
                Me.grdListeProduitsEquilibre = CType(target, System.Windows.Controls.Grid)
            Case 15
                Me.UnenabledBorderEquilibre = CType(target, System.Windows.Controls.Border)
            Case 16
                ' ListeAjouter is cast from the LansaTro.Itineraires namespace, not LansaTro.
                ' Moving or renaming that control means updating the qualified name here.
                Me.ucListeProduits = CType(target, LansaTro.Itineraires.ListeAjouter)
            Case 17
                Me.grdCalcul = CType(target, System.Windows.Controls.Grid)
            Case 18
                ' Other fields with this prefix hold Grid objects, but grdIndicateurs is cast to
                ' Canvas. Code using it gets Canvas members and positions children with Canvas
                ' attached properties rather than rows and columns.
                Me.grdIndicateurs = CType(target, System.Windows.Controls.Canvas)
            Case 19
                Me.grpApportsBesoins = CType(target, System.Windows.Controls.GroupBox)
            Case 20
                ' ucApportsBesoins is a GraphApportsBesoins, while ucApportsBesoinsIcownic at id
                ' 151 is an ApportsBesoinsIcownic. These are separate fields of different types.
                Me.ucApportsBesoins = CType(target, LansaTro.GraphApportsBesoins)
            Case 21
                Me.txtJBBiPhase = CType(target, System.Windows.Controls.TextBlock)
            Case 22
                Me.imgAnimal = CType(target, System.Windows.Controls.Image)
            Case 23
                ' The indicators in cases 23 to 33 and case 47 all share the Camembert type, so a
                ' swapped id still casts without error and wires the wrong chart to the wrong
                ' field. Check the id and the name together when editing them.
                Me.indiGLUF4 = CType(target, LansaTro.Camembert)
            Case 24
                Me.indiMAF4 = CType(target, LansaTro.Camembert)
            Case 25
                Me.indiMGR = CType(target, LansaTro.Camembert)
            Case 26
                Me.indiMGP = CType(target, LansaTro.Camembert)
            Case 27
                Me.indiMPR = CType(target, LansaTro.Camembert)
            Case 28
                Me.indiMPI = CType(target, LansaTro.Camembert)
            Case 29
                Me.indiGR = CType(target, LansaTro.Camembert)
            Case 30
                Me.indiIdealPro = CType(target, LansaTro.Camembert)
            Case 31
                Me.indiEffiMat = CType(target, LansaTro.Camembert)
            Case 32
                Me.indiEFFI4 = CType(target, LansaTro.Camembert)
            Case 33
                Me.indiBaca = CType(target, LansaTro.Camembert)
            Case 34
                ' Ids 34 to 41 each cast to a different project type. A target of the wrong kind
                ' for one of these ids therefore tends to surface as an InvalidCastException on
                ' load, rather than a silent mix-up like the one possible among the Camembert ids.
                Me.indiBilletBanque = CType(target, LansaTro.BilletBanque)
            Case 35
                Me.indiGpH = CType(target, LansaTro.GpH)
            Case 36
                Me.indiProductionPermise = CType(target, LansaTro.ProductionPermise)
            Case 37
                Me.indiToni = CType(target, LansaTro.PuissanceToni)
            Case 38
                Me.indiTenor = CType(target, LansaTro.Tenor)
            Case 39
                Me.indiVerilait = CType(target, LansaTro.Verilait)
            Case 40
                Me.indiECMMSI = CType(target, LansaTro.ECMMSI)
            Case 41
                Me.indiGMQvache = CType(target, LansaTro.GMQveau)
            Case 42
                ' btnBoutons is a StackPanel, not a button. The Button fields connected next, ids
                ' 43 to 45, get no Click handler in this method.
                Me.btnBoutons = CType(target, System.Windows.Controls.StackPanel)
            Case 43
                Me.btnDetailRation = CType(target, System.Windows.Controls.Button)
            Case 44
                Me.btnCristalSystem = CType(target, System.Windows.Controls.Button)
            Case 45
                Me.btnOptipHibre = CType(target, System.Windows.Controls.Button)
            Case 46
                Me.indiPotentielColostral = CType(target, LansaTro.PotentielColostral)
            Case 47
                Me.indiAppetit = CType(target, LansaTro.Camembert)
            Case 48
                Me.imgRoboPratik = CType(target, System.Windows.Controls.Image)
            Case 49
                ' The step TabItems arrive at ids 50, 53, 125, 127, 176, 184, 187 and 191. Because
                ' ids follow the markup, inserting one named element in an early step shifts the
                ' ids of every later step, and the whole tail of this table must be renumbered.
                Me.tbEtapesCalcul = CType(target, System.Windows.Controls.TabControl)
            Case 50
                Me.tbEtape1 = CType(target, System.Windows.Controls.TabItem)
            Case 51
                Me.grdEtape1 = CType(target, System.Windows.Controls.Grid)
            Case 52
                Me.ucPremiereEtape = CType(target, LansaTro.PremiereEtapeCalcul)
            Case 53
                Me.tbEtape2 = CType(target, System.Windows.Controls.TabItem)
            Case 54
                Me.grdEtape2 = CType(target, System.Windows.Controls.Grid)
            Case 55
                ' grpChoixNiveauRace opens a run of StackPanel and ComboBox pairs, 56 and 57
                ' through 70 and 71, except that 69 is a TextBlock. Each panel id comes just
                ' before the control it goes with, so a pair moves together when the markup
                ' changes.
                Me.grpChoixNiveauRace = CType(target, System.Windows.Controls.GroupBox)
            Case 56
                Me.stkChoixProduction = CType(target, System.Windows.Controls.StackPanel)
            Case 57
                ' Only cboTypeRation among these combo boxes gets a handler here.
                ' cboChoixProduction, cboNiveau, cboRace, cboTypeRationVL, cboPhase and cboGMQ are
                ' stored with no event wiring in this table.
                Me.cboChoixProduction = CType(target, System.Windows.Controls.ComboBox)
            Case 58
                Me.stkChoixNiveau = CType(target, System.Windows.Controls.StackPanel)
            Case 59
                Me.cboNiveau = CType(target, System.Windows.Controls.ComboBox)
            Case 60
                Me.stkChoixRace = CType(target, System.Windows.Controls.StackPanel)
            Case 61
                Me.cboRace = CType(target, System.Windows.Controls.ComboBox)
            Case 62
                Me.stkTypeRationVL = CType(target, System.Windows.Controls.StackPanel)
            Case 63
                Me.cboTypeRationVL = CType(target, System.Windows.Controls.ComboBox)
            Case 64
                Me.stkPhase = CType(target, System.Windows.Controls.StackPanel)
            Case 65
                Me.cboPhase = CType(target, System.Windows.Controls.ComboBox)
            Case 66
                Me.stkGMQ = CType(target, System.Windows.Controls.StackPanel)
            Case 67
                Me.cboGMQ = CType(target, System.Windows.Controls.ComboBox)
            Case 68
                Me.stkGMQBande = CType(target, System.Windows.Controls.StackPanel)
            Case 69
                Me.txtGMQBande = CType(target, System.Windows.Controls.TextBlock)
            Case 70
                Me.stkTypeRation = CType(target, System.Windows.Controls.StackPanel)
            Case 71
                Me.cboTypeRation = CType(target, System.Windows.Controls.ComboBox)
                ' This is the only event attached in this method, and it is attached as soon as
                ' the combo box exists. SelectionChanged also fires when code sets the selection,
                ' so any later programmatic change to cboTypeRation runs TypeRationChanged too,
                ' not only a user pick.
                AddHandler Me.cboTypeRation.SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.TypeRationChanged)
            Case 72
                ' chkDispersionElevee is one of four CheckBox fields, along with
                ' chkPlanEngraissement (95), chkIdealSystem (110) and chkRationData (121). None of
                ' them gets a handler in this method.
                Me.chkDispersionElevee = CType(target, System.Windows.Controls.CheckBox)
            Case 73
                ' txtAvertissementJB, txtAvertissementBovins (119) and txtAvertissementVL (124)
                ' are all TextBlocks. A swap among their ids loads without error and attaches each
                ' field to another block.
                Me.txtAvertissementJB = CType(target, System.Windows.Controls.TextBlock)
            Case 74
                Me.grpChoixCriteresElevage = CType(target, System.Windows.Controls.GroupBox)
            Case 75
                ' Each criteria DataGrid is followed by ids for its named columns. DataGrid
                ' columns are not visual elements, yet naming them still gives them ids and fields
                ' here, so columns count toward the numbering.
                Me.dgCriteresElevage = CType(target, System.Windows.Controls.DataGrid)
            Case 76
                Me.txtNomCritereElevege = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 77
                ' ValeurCritereElevageColumn is a DataGridTemplateColumn. The name and unit
                ' columns around it are DataGridTextColumn, so the casts differ within one grid.
                Me.ValeurCritereElevageColumn = CType(target, System.Windows.Controls.DataGridTemplateColumn)
            ' Ids 78 and 79 have no case here, so they fall through to Case Else like any other
            ' unlisted id. The same holds for 85, 86, 91, 99 and 100.
            Case 80
                Me.txtUniteMesureCritereElevage = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 81
                Me.grpChoixCriteresProduction = CType(target, System.Windows.Controls.GroupBox)
            Case 82
                Me.dgCriteresProduction = CType(target, System.Windows.Controls.DataGrid)
            Case 83
                Me.txtNomCritere = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 84
                Me.ValeurCritereProductionColumn = CType(target, System.Windows.Controls.DataGridTemplateColumn)
            Case 87
                Me.txtUniteMesureCritere = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 88
                Me.grpChoixCriteresProductionJB = CType(target, System.Windows.Controls.GroupBox)
            Case 89
                ' dgPeriodeEngraissementJB has four named columns: colPerionde, colNomPeriode,
                ' colPV and colGMQ. Only colNomPeriode is a text column; the other three are
                ' template columns, and a swap between a text id and a template id throws on load.
                Me.dgPeriodeEngraissementJB = CType(target, System.Windows.Controls.DataGrid)
            Case 90
                Me.colPerionde = CType(target, System.Windows.Controls.DataGridTemplateColumn)
            Case 92
                Me.colNomPeriode = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 93
                Me.colPV = CType(target, System.Windows.Controls.DataGridTemplateColumn)
            Case 94
                Me.colGMQ = CType(target, System.Windows.Controls.DataGridTemplateColumn)
            Case 95
                Me.chkPlanEngraissement = CType(target, System.Windows.Controls.CheckBox)
            Case 96
                Me.dgCriteresProductionJB = CType(target, System.Windows.Controls.DataGrid)
            Case 97
                Me.txtNomCritereJB = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 98
                Me.ValeurCritereProductionJBColumn = CType(target, System.Windows.Controls.DataGridTemplateColumn)
            Case 101
                Me.txtUniteMesureCritereJB = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 102
                Me.grpChoixCriteresConduite = CType(target, System.Windows.Controls.GroupBox)
            Case 103
                ' For dgCriteresConduite, and for dgCriteresEconomiques at 107, this table
                ' connects only a name column and a unit column. There is no value column field
                ' for these grids, unlike the breeding and production criteria grids.
                Me.dgCriteresConduite = CType(target, System.Windows.Controls.DataGrid)
            Case 104
                Me.txtNomCritereConduitr = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 105
                Me.txtUniteMesureCritereConduite = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 106
                Me.grpChoixCriteresEconomiques = CType(target, System.Windows.Controls.GroupBox)
            Case 107
                Me.dgCriteresEconomiques = CType(target, System.Windows.Controls.DataGrid)
            Case 108
                Me.txtNomCritereEconomoque = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 109
                Me.txtUniteMesureCritereEconomique = CType(target, System.Windows.Controls.DataGridTextColumn)
            Case 110
                Me.chkIdealSystem = CType(target, System.Windows.Controls.CheckBox)
            Case 111
                Me.imgChevrettes = CType(target, System.Windows.Controls.Image)
            Case 112
                ' imgCI1, imgCI1Icownic and imgCI1IcownicEn are three Image fields, as are
                ' imgInfoCI, imgInfoCIIcownic and imgInfoCIIcownicEn at 212 to 214. Swapped ids
                ' among them pass the cast and attach each field to another image.
                Me.imgCI1 = CType(target, System.Windows.Controls.Image)
            Case 113
                Me.imgCI1Icownic = CType(target, System.Windows.Controls.Image)
            Case 114
                Me.imgCI1IcownicEn = CType(target, System.Windows.Controls.Image)
            Case 115
                Me.grpImagesJB = CType(target, System.Windows.Controls.GroupBox)
            Case 116
                Me.imgPVJB = CType(target, System.Windows.Controls.Image)
            Case 117
                Me.imgRecommendationGMQ = CType(target, System.Windows.Controls.Image)
            Case 118
                Me.imgRecommendationGMQ2019 = CType(target, System.Windows.Controls.Image)
            Case 119
                Me.txtAvertissementBovins = CType(target, System.Windows.Controls.TextBlock)
            Case 120
                Me.stpData = CType(target, System.Windows.Controls.StackPanel)
            Case 121
                Me.chkRationData = CType(target, System.Windows.Controls.CheckBox)
            Case 122
                Me.stpDateApplication = CType(target, System.Windows.Controls.StackPanel)
            Case 123
                ' txtDateApplication is a TextBox rather than a TextBlock. Its Text holds whatever
                ' is typed, and nothing in this method checks or parses it.
                Me.txtDateApplication = CType(target, System.Windows.Controls.TextBox)
            Case 124
                Me.txtAvertissementVL = CType(target, System.Windows.Controls.TextBlock)
            Case 125
                Me.tbEtape3 = CType(target, System.Windows.Controls.TabItem)
            Case 126
                Me.grdEtape3 = CType(target, System.Windows.Controls.Grid)
            Case 127
                Me.tbEtape4 = CType(target, System.Windows.Controls.TabItem)
            Case 128
                Me.grdEtape4 = CType(target, System.Windows.Controls.Grid)
            Case 129
                ' Step 4 holds two parallel grids, grdEtape4Caltalin (129) and grdEtape4Icownic
                ' (134). Each has a ProduitRation1 control (130 and 138), an action grid (131 and
                ' 145), an action ComboBox (132 and 146) and a delete Button (133 and 147).
                ' Matching fields in the two sets share a type, so only the id keeps them apart.
                Me.grdEtape4Caltalin = CType(target, System.Windows.Controls.Grid)
            Case 130
                ' ucProduitRationCaltalin here and ucProduitRationIcownic in case 138 share the
                ' ProduitRation1 type. A mix-up between their ids would not fail the cast.
                Me.ucProduitRationCaltalin = CType(target, LansaTro.ProduitRation1)
            Case 131
                Me.grdActionCalculCaltalin = CType(target, System.Windows.Controls.Grid)
            Case 132
                Me.cboActionCalculCaltalin = CType(target, System.Windows.Controls.ComboBox)
            Case 133
                Me.btnSupprimerActionCaltalin = CType(target, System.Windows.Controls.Button)
            Case 134
                Me.grdEtape4Icownic = CType(target, System.Windows.Controls.Grid)
            Case 135
                Me.imgSansLogo = CType(target, System.Windows.Controls.Image)
            Case 136
                Me.imgAvecLogo = CType(target, System.Windows.Controls.Image)
            Case 137
                ' lblAccueil, lblAccueil_Copy (140) and lblAccueil_Copy1 (144) are three distinct
                ' TextBlock fields, each bound to its own element by id.
                Me.lblAccueil = CType(target, System.Windows.Controls.TextBlock)
            Case 138
                Me.ucProduitRationIcownic = CType(target, LansaTro.ProduitRation1)
            Case 139
                ' btnParametrage, btnModifier, btnValider and btnDetailRationIcownic are cast to
                ' project types written with the LansaTro prefix, some spelled like a field. The
                ' field btnDetailRation at id 43 is a plain Button, while LansaTro.btnDetailRation
                ' in case 168 names a type.
                Me.btnParametrage = CType(target, LansaTro.BtnParametrage)
            Case 140
                Me.lblAccueil_Copy = CType(target, System.Windows.Controls.TextBlock)
            Case 141
                Me.ucRappelObjectifs = CType(target, LansaTro.RappelObjectifs)
            Case 142
                Me.grdEffetZootechnique = CType(target, System.Windows.Controls.Grid)
            Case 143
                Me.btnAjouterEffetZootechnique = CType(target, LansaTro.btnEffetZootechnique)
            Case 144
                Me.lblAccueil_Copy1 = CType(target, System.Windows.Controls.TextBlock)
            Case 145
                Me.grdActionCalculIcownic = CType(target, System.Windows.Controls.Grid)
            Case 146
                Me.cboActionCalculIcownic = CType(target, System.Windows.Controls.ComboBox)
            Case 147
                Me.btnSupprimerActionIcownic = CType(target, System.Windows.Controls.Button)
            Case 148
                ' btnExtractionMelange must be a ucExtractionMelange for this cast to pass,
                ' whatever its prefix suggests.
                Me.btnExtractionMelange = CType(target, LansaTro.ucExtractionMelange)
            Case 149
                Me.btnModifier = CType(target, LansaTro.btnModifier)
            Case 150
                Me.btnValider = CType(target, LansaTro.btnValider)
            Case 151
                ' Cases 153 to 162 are CamembertIcownic and cases 163 to 165 are Camembert. Moving
                ' an id across that boundary without changing the cast throws on load.
                Me.ucApportsBesoinsIcownic = CType(target, LansaTro.ApportsBesoinsIcownic)
            Case 152
                Me.ucNutrimentsIcownic = CType(target, LansaTro.NutrimentsIcownic)
            Case 153
                Me.ucGLFlashIcownic = CType(target, LansaTro.CamembertIcownic)
            Case 154
                Me.ucGLRumIcownic = CType(target, LansaTro.CamembertIcownic)
            Case 155
                Me.ucGLPassIcownic = CType(target, LansaTro.CamembertIcownic)
            Case 156
                Me.ucLysDiIcownic = CType(target, LansaTro.CamembertIcownic)
            Case 157
                Me.ucMAFlashIcownic = CType(target, LansaTro.CamembertIcownic)
            Case 158
                Me.ucMARumIcownic = CType(target, LansaTro.CamembertIcownic)
            Case 159
                Me.ucMAPassIcownic = CType(target, LansaTro.CamembertIcownic)
            Case 160
                Me.ucMetDiIcownic = CType(target, LansaTro.CamembertIcownic)
            Case 161
                Me.ucMGRumIcownic = CType(target, LansaTro.CamembertIcownic)
            Case 162
                Me.ucMGPassIcownic = CType(target, LansaTro.CamembertIcownic)
            Case 163
                Me.ucSynchroRuminaleIcownic = CType(target, LansaTro.Camembert)
            Case 164
                Me.ucRisqueAcidogeneIcownic = CType(target, LansaTro.Camembert)
            Case 165
                Me.ucBACAIcownic = CType(target, LansaTro.Camembert)
            Case 166
                ' btnPlanDeComplementation is a plain Button and gets no Click handler here.
                Me.btnPlanDeComplementation = CType(target, System.Windows.Controls.Button)
            Case 167
                ' ucProductionPermise is a ProductionPermiseIcownic. It is a separate field from
                ' indiProductionPermise at 36, which is a ProductionPermise.
                Me.ucProductionPermise = CType(target, LansaTro.ProductionPermiseIcownic)
            Case 168
                Me.btnDetailRationIcownic = CType(target, LansaTro.btnDetailRation)
            Case 169
                Me.btnCristalSystemIcownic = CType(target, LansaTro.btnCristalSystem)
            Case 170
                Me.btnRationAlternativeIcownic = CType(target, LansaTro.btnRationAlternative)
            Case 171
                ' grdBilanEconomique is cast to Border, not Grid, so it holds a single Child
                ' rather than a Children collection with rows and columns.
                Me.grdBilanEconomique = CType(target, System.Windows.Controls.Border)
            Case 172
                Me.ucEfficacite = CType(target, LansaTro.EfficaciteAlimentaire)
            Case 173
                Me.ucBilanEconomique = CType(target, LansaTro.IndicateurEconomiquesRation)
            Case 174
                Me.lblDetailRation = CType(target, System.Windows.Controls.TextBlock)
            Case 175
                ' ucVerilait is a VerilaitRation and indiVerilait at 39 is a Verilait. The similar
                ' names refer to two fields of different types.
                Me.ucVerilait = CType(target, LansaTro.VerilaitRation)
            Case 176
                Me.tbEtape5 = CType(target, System.Windows.Controls.TabItem)
            Case 177
                Me.grdEtape5 = CType(target, System.Windows.Controls.Grid)
            Case 178
                ' grpOptionsCouverture is a Border. The three RadioButton fields after it, 179 to
                ' 181, are stored separately, so reading the chosen option means checking
                ' IsChecked on each one.
                Me.grpOptionsCouverture = CType(target, System.Windows.Controls.Border)
            Case 179
                Me.optUFLPDIN = CType(target, System.Windows.Controls.RadioButton)
            Case 180
                Me.optUFLPDIE = CType(target, System.Windows.Controls.RadioButton)
            Case 181
                Me.optPDINPDIE = CType(target, System.Windows.Controls.RadioButton)
            ' ucProduit1, ucProduit2 and ucMineral in case 186 are all ProduitEquilibre. Only the
            ' id tells them apart, so keep each id tied to its own element.
            Case 182
                Me.ucProduit1 = CType(target, LansaTro.ProduitEquilibre)
            Case 183
                Me.ucProduit2 = CType(target, LansaTro.ProduitEquilibre)
            Case 184
                ' tbEtape6 and grdEtape6 sit between ucProduit2 and ucMineral, so the three
                ' ProduitEquilibre ids are not contiguous. A new element placed before ucMineral
                ' in step 6 moves its id but not those of ucProduit1 and ucProduit2.
                Me.tbEtape6 = CType(target, System.Windows.Controls.TabItem)
            Case 185
                Me.grdEtape6 = CType(target, System.Windows.Controls.Grid)
            Case 186
                Me.ucMineral = CType(target, LansaTro.ProduitEquilibre)
            Case 187
                Me.tbEtape7 = CType(target, System.Windows.Controls.TabItem)
            Case 188
                Me.ucComplementationBE = CType(target, LansaTro.ComplementationBE)
            ' Both complementation controls here share the ComplementationVL type and differ only
            ' by id. The multipares and premipares fields would be exchanged silently if their ids
            ' were swapped.
            Case 189
                Me.ucComplementationVLMultipares = CType(target, LansaTro.ComplementationVL)
            Case 190
                Me.ucComplementationVLPremipares = CType(target, LansaTro.ComplementationVL)
            Case 191
                Me.tbEtape8 = CType(target, System.Windows.Controls.TabItem)
            Case 192
                Me.grdEtape8 = CType(target, System.Windows.Controls.Grid)
            Case 193
                Me.grdEtape9Icownic = CType(target, System.Windows.Controls.Grid)
            Case 194
                Me.imgBandeauBasIcownic = CType(target, System.Windows.Controls.Image)
            Case 195
                Me.lblRoadbook = CType(target, System.Windows.Controls.TextBlock)
            Case 196
                ' cboChoixImpression is a ComboBox with no SelectionChanged handler in this
                ' method, unlike cboTypeRation.
                Me.cboChoixImpression = CType(target, System.Windows.Controls.ComboBox)
            Case 197
                Me.grdCommentaire = CType(target, System.Windows.Controls.StackPanel)
            ' The three comment zones are separate fields of one type, so the same caution about
            ' matching ids applies.
            Case 198
                Me.ucComment1 = CType(target, LansaTro.ZoneCommentaire)
            Case 199
                Me.ucComment2 = CType(target, LansaTro.ZoneCommentaire)
            Case 200
                Me.ucComment3 = CType(target, LansaTro.ZoneCommentaire)
            Case 201
                Me.ucBandeauButtons = CType(target, LansaTro.BandeauButtons)
            Case 202
                Me.grdSaisieEnvironnement = CType(target, System.Windows.Controls.Grid)
            Case 203
                ' UnenabledBorderSaisieEnvironnement is a Border, like the other UnenabledBorder
                ' fields at 6, 9, 15, 206 and 224. A swap among those ids passes every cast.
                Me.UnenabledBorderSaisieEnvironnement = CType(target, System.Windows.Controls.Border)
            Case 204
                Me.ucSaisieEnvironnement = CType(target, LansaTro.SaisieEnvironnement)
            Case 205
                Me.grdSaisiePotentiel = CType(target, System.Windows.Controls.Grid)
            Case 206
                Me.UnenabledBorderSaisiePotentiel = CType(target, System.Windows.Controls.Border)
            Case 207
                Me.ucSaisiePotentiel = CType(target, LansaTro.SaisiePotentiel)
            Case 208
                Me.grdCriteresInfo = CType(target, System.Windows.Controls.Grid)
            Case 209
                ' From 209 to 222, Border and Image fields alternate, except that CIBorder at 211
                ' is followed by three Image fields (212 to 214). Adding an image to one info
                ' block shifts every later id, down to ucSaisieTamisage at 225.
                Me.PVBorder = CType(target, System.Windows.Controls.Border)
            Case 210
                Me.imgInfoPV = CType(target, System.Windows.Controls.Image)
            Case 211
                Me.CIBorder = CType(target, System.Windows.Controls.Border)
            Case 212
                Me.imgInfoCI = CType(target, System.Windows.Controls.Image)
            Case 213
                Me.imgInfoCIIcownic = CType(target, System.Windows.Controls.Image)
            Case 214
                Me.imgInfoCIIcownicEn = CType(target, System.Windows.Controls.Image)
            Case 215
                Me.BrebisBorder = CType(target, System.Windows.Controls.Border)
            Case 216
                Me.imgInfoBrebis = CType(target, System.Windows.Controls.Image)
            Case 217
                Me.THIBorder = CType(target, System.Windows.Controls.Border)
            Case 218
                Me.imgInfoTHI = CType(target, System.Windows.Controls.Image)
            Case 219
                Me.GMQBorder = CType(target, System.Windows.Controls.Border)
            Case 220
                Me.imgInfoGMQ = CType(target, System.Windows.Controls.Image)
            Case 221
                Me.GMQBorder2019 = CType(target, System.Windows.Controls.Border)
            Case 222
                Me.imgInfoGMQ2019 = CType(target, System.Windows.Controls.Image)
            Case 223
                Me.grdSaisieTamisage = CType(target, System.Windows.Controls.Grid)
            Case 224
                Me.UnenabledBorderTamisage = CType(target, System.Windows.Controls.Border)
            Case 225
                ' 225 is the highest id with a case. This case sets ucSaisieTamisage and leaves
                ' _contentLoaded unchanged; only Case Else writes that flag.
                Me.ucSaisieTamisage = CType(target, LansaTro.SaisieTamisage)
            ' Any id not listed above, including any above 225, sets _contentLoaded to True
            ' instead of assigning a field. An element given a new id without a matching case ends
            ' up here and leaves its field Nothing.
            Case Else
                ' Case Else ignores target and performs no cast, so it cannot throw whatever
                ' object arrives. For example, Connect(78, anything) only sets _contentLoaded to
                ' True. Nothing in this method sets the flag back to False.
                Me._contentLoaded = True
        End Select
    End Sub
End Class
