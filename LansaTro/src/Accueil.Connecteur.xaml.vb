Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Partial Public Class Accueil
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Called by the WPF markup loader once for each element in Accueil's markup that has a name or
    ''' an event handler. connectionId is that element's position in markup order, so the markup and
    ''' these branches must stay in step. Inserting, removing or reordering a named element or a
    ''' Click attribute in the markup shifts every later id, and an unchanged branch would then
    ''' store the wrong element or wire the wrong action.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' Each id has exactly one branch. Because the first match returns, a second branch testing
        ' the same id further down would never run.
        If (connectionId = 1) Then
            ' Id 1 is the window itself, so the root element of the markup must carry a name. The
            ' cast fails if that root is not an Accueil.
            Me.window = CType(target,Accueil)
            ' Without this Return the id would fail every later test, since each id appears in
            ' only one branch, and drop to the final assignment of _contentLoaded. Each new branch
            ' needs its own Return for the same reason.
            Return
        End If
        ' Ids run from 1 to 184 with no gaps and no repeats, so the markup holds 184 connected
        ' elements. Ids 2 to 13 only store a MenuItem; nothing in this method makes clicking any
        ' of them run an action.
        If (connectionId = 2) Then
            ' CType throws InvalidCastException when the element at this id is not a MenuItem.
            ' Changing an element's type in the markup therefore means changing both its field and
            ' its cast here.
            Me.MNU_Ouvrir = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 3) Then
            ' Only stored, with no Click handler attached here; whatever this entry does is not
            ' wired by this method.
            Me.MNU_Enregistrer = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        ' Like every stored field here, MNU_Envoyer stays Nothing until Connect has run for its
        ' id. Code that reads any of the fields for ids 2 to 13 before the markup has loaded gets
        ' Nothing rather than the menu entry.
        If (connectionId = 4) Then
            Me.MNU_Envoyer = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 5) Then
            Me.MNU_Sauvegarder = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 6) Then
            Me.MNU_SauvegarderInet = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 7) Then
            Me.MNU_Restaurer = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 8) Then
            Me.MNU_TransfertBase = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 9) Then
            Me.MNU_Compactage = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 10) Then
            Me.MNU_Creer = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 11) Then
            Me.MNU_Centralisation = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 12) Then
            Me.MNU_CentralisationTout = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 13) Then
            Me.MNU_Synchronisation = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 14) Then
            ' MenuItem.Click is a routed event, so each handler named with AddressOf must be
            ' compatible with RoutedEventHandler. AddHandler does not check for duplicates: if
            ' Connect ran twice for the same id, that handler would run twice per click. This item
            ' has no field, so only the handler can reach it.
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamApplication
            Return
        End If
        ' CType of Nothing gives Nothing rather than throwing. A store-only branch would then keep
        ' a null field, while a handler-only branch like this one would throw
        ' NullReferenceException at AddHandler. FicheParamAtelier is attached a second time at id
        ' 116.
        If (connectionId = 15) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamAtelier
            Return
        End If
        ' Unlike ids 14 and 15, this entry is both stored and wired, so code can reach it through
        ' MNU_Region while its Click still runs FicheParamRegion.
        If (connectionId = 16) Then
            Me.MNU_Region = CType(target,System.Windows.Controls.MenuItem)
            ' The field is assigned before the handler is attached through it. Without that
            ' assignment MNU_Region would still be Nothing and AddHandler would throw a
            ' NullReferenceException. Every branch that both stores and wires an item depends on
            ' this same order.
            AddHandler Me.MNU_Region.Click, AddressOf Me.FicheParamRegion
            Return
        End If
        ' MNU_Evremex only holds the entry. Ids 18 and 19 wire the two tarif handlers, and neither
        ' FicheParamEvremexTarif nor FicheParamEvremexTarifRegionaux is attached to any other id,
        ' so each has a single menu path. Keep this field apart from MNU_Evremexes at id 81, which
        ' does run FicheEvremex.
        If (connectionId = 17) Then
            Me.MNU_Evremex = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 18) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamEvremexTarif
            Return
        End If
        If (connectionId = 19) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamEvremexTarifRegionaux
            Return
        End If
        ' MNU_Equations is stored without a handler. The three equation handlers sit on ids 21, 22
        ' and 23, and only the linearisation entry at id 23 can also be reached through a field.
        If (connectionId = 20) Then
            Me.MNU_Equations = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 21) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamEquation
            Return
        End If
        If (connectionId = 22) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamEquationCristal
            Return
        End If
        If (connectionId = 23) Then
            Me.MNU_Linearisation = CType(target,System.Windows.Controls.MenuItem)
            ' None of ids 109 to 175 is stored in a field. Code that disables, hides or relabels a
            ' named item such as MNU_Region or MNU_MotDePasse leaves its twin entry in this range
            ' untouched.
            AddHandler Me.MNU_Linearisation.Click, AddressOf Me.FicheParamEquationLinearisation
            Return
        End If
        ' MNU_Eleveur has no handler here. Ids 25 and 26 are both stored and wired, so MNU_Espece
        ' and MNU_Famille can be changed in code while still running FicheParamEspece and
        ' FicheParamFamille.
        If (connectionId = 24) Then
            Me.MNU_Eleveur = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 25) Then
            Me.MNU_Espece = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Espece.Click, AddressOf Me.FicheParamEspece
            Return
        End If
        If (connectionId = 26) Then
            Me.MNU_Famille = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Famille.Click, AddressOf Me.FicheParamFamille
            Return
        End If
        ' MNU_illustration, spelled with a lower-case i, is stored only. The four handlers on ids
        ' 28 to 31 have no fields, so code cannot reach those entries by name, and each of the
        ' four is wired again, in the same order, at ids 111 to 114.
        If (connectionId = 27) Then
            Me.MNU_illustration = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 28) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamObjetsImprimables
            Return
        End If
        If (connectionId = 29) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamModeleTechnicien
            Return
        End If
        If (connectionId = 30) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamModeleRegional
            Return
        End If
        If (connectionId = 31) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamModeleNational
            Return
        End If
        ' Same split as at id 27: MNU_Indicateur is stored with no handler, while ids 33 and 34
        ' carry the two indicator handlers with no fields. Those handlers reappear at ids 123 and
        ' 124.
        If (connectionId = 32) Then
            Me.MNU_Indicateur = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 33) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamIndicateur
            Return
        End If
        If (connectionId = 34) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamIndicateurComparaison
            Return
        End If
        ' Ids 35 to 37 each store and wire. FicheParamLettresMyriade at id 36 is attached nowhere
        ' else, while FicheParamLangues and FicheParamMonnaie return at ids 125 and 133.
        If (connectionId = 35) Then
            Me.MNU_Langues = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Langues.Click, AddressOf Me.FicheParamLangues
            Return
        End If
        If (connectionId = 36) Then
            Me.MNU_Lettres = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Lettres.Click, AddressOf Me.FicheParamLettresMyriade
            Return
        End If
        If (connectionId = 37) Then
            Me.MNU_Monnaies = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Monnaies.Click, AddressOf Me.FicheParamMonnaie
            Return
        End If
        ' MNU_ITK is stored only. FicheParamProduitEolia on id 39 and FicheParamEoliaITK on id 40
        ' are attached nowhere else, and FicheITK at id 79 is a different handler, run by
        ' MNU_RoadBook.
        If (connectionId = 38) Then
            Me.MNU_ITK = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 39) Then
            Me.MNU_ProduitsEolia = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_ProduitsEolia.Click, AddressOf Me.FicheParamProduitEolia
            Return
        End If
        If (connectionId = 40) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamEoliaITK
            Return
        End If
        ' MNU_Nutriment holds no handler. The nutrient handlers on ids 42 and 43 have no fields
        ' and are repeated at ids 134 and 135.
        If (connectionId = 41) Then
            Me.MNU_Nutriment = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 42) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamNutriment
            Return
        End If
        If (connectionId = 43) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamNutrimentRegional
            Return
        End If
        ' Ids 44 and 45 store and wire, and their handlers are attached again at ids 136 and 137.
        If (connectionId = 44) Then
            Me.MNU_Parametres = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Parametres.Click, AddressOf Me.FicheParamParametre
            Return
        End If
        If (connectionId = 45) Then
            Me.MNU_Pays = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Pays.Click, AddressOf Me.FicheParamPays
            Return
        End If
        If (connectionId = 46) Then
            ' Menu_Production (id 46) and MNU_Production (id 47) are two separate fields, and only
            ' the second gets a Click handler. The same split holds for Menu_Criteres and
            ' MNU_Criteres, Menu_Criteres_economiques and MNU_CriteresEconomiques, and
            ' Menu_Criteres_elevage and MNU_CriteresElevage.
            Me.Menu_Production = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 47) Then
            Me.MNU_Production = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Production.Click, AddressOf Me.FicheParamProduction
            Return
        End If
        ' Menu_Criteres and MNU_Criteres differ only by prefix, yet they hold the elements at ids
        ' 48 and 49. Both are MenuItem fields, so using one in place of the other still compiles.
        If (connectionId = 48) Then
            Me.Menu_Criteres = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        ' Ids 49 to 51 form a three-entry group that ids 53 to 55 and 57 to 59 repeat. Ids 139 to
        ' 147 attach these same nine handlers again in the same order, from
        ' FicheParamCritereProduction to FicheParamCritereElevageExtraction.
        If (connectionId = 49) Then
            Me.MNU_Criteres = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Criteres.Click, AddressOf Me.FicheParamCritereProduction
            Return
        End If
        If (connectionId = 50) Then
            Me.MNU_CriteresValeurs = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_CriteresValeurs.Click, AddressOf Me.FicheParamCritereValeur
            Return
        End If
        If (connectionId = 51) Then
            Me.MNU_CriteresExtraction = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_CriteresExtraction.Click, AddressOf Me.FicheParamCritereExtraction
            Return
        End If
        If (connectionId = 52) Then
            Me.Menu_Criteres_economiques = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 53) Then
            Me.MNU_CriteresEconomiques = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_CriteresEconomiques.Click, AddressOf Me.FicheParamCritereEconomique
            Return
        End If
        ' Field names in this group put Valeurs last while handler names put Valeur first:
        ' MNU_CriteresEconomiquesValeurs runs FicheParamCritereValeurEconomique, and id 58 follows
        ' the same pattern.
        If (connectionId = 54) Then
            Me.MNU_CriteresEconomiquesValeurs = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_CriteresEconomiquesValeurs.Click, AddressOf Me.FicheParamCritereValeurEconomique
            Return
        End If
        If (connectionId = 55) Then
            Me.MNU_CriteresEconomiquesExtraction = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_CriteresEconomiquesExtraction.Click, AddressOf Me.FicheParamCritereEconomiqueExtraction
            Return
        End If
        If (connectionId = 56) Then
            Me.Menu_Criteres_elevage = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 57) Then
            Me.MNU_CriteresElevage = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_CriteresElevage.Click, AddressOf Me.FicheParamCritereElevage
            Return
        End If
        If (connectionId = 58) Then
            Me.MNU_CriteresElevageValeurs = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_CriteresElevageValeurs.Click, AddressOf Me.FicheParamCritereValeurElevage
            Return
        End If
        If (connectionId = 59) Then
            Me.MNU_CriteresElevageExtraction = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_CriteresElevageExtraction.Click, AddressOf Me.FicheParamCritereElevageExtraction
            Return
        End If
        ' Ids 60 to 67 store and wire. The handlers of ids 60, 62 and 63 are repeated at 148 to
        ' 150, while MNU_Contraintes at id 61 and the four product entries at ids 64 to 67 have no
        ' second entry.
        If (connectionId = 60) Then
            Me.MNU_Niveaux = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Niveaux.Click, AddressOf Me.FicheParamNiveauProduction
            Return
        End If
        If (connectionId = 61) Then
            Me.MNU_Contraintes = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Contraintes.Click, AddressOf Me.FicheParamContraintes
            Return
        End If
        If (connectionId = 62) Then
            Me.MNU_Categories = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Categories.Click, AddressOf Me.FicheParamCategorieProduit
            Return
        End If
        If (connectionId = 63) Then
            Me.MNU_Ordre_affichage = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Ordre_affichage.Click, AddressOf Me.FicheParamOrdreAffichage
            Return
        End If
        If (connectionId = 64) Then
            Me.MNU_ProduitsMondiaux = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_ProduitsMondiaux.Click, AddressOf Me.FicheParamProduitMondial
            Return
        End If
        If (connectionId = 65) Then
            Me.MNU_ProduitsNationaux = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_ProduitsNationaux.Click, AddressOf Me.FicheParamProduitNational
            Return
        End If
        If (connectionId = 66) Then
            Me.MNU_ProduitsRegionaux = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_ProduitsRegionaux.Click, AddressOf Me.FicheParamProduitRegional
            Return
        End If
        If (connectionId = 67) Then
            Me.MNU_ProduitsTechnicien = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_ProduitsTechnicien.Click, AddressOf Me.FicheParamProduitTechnicien
            Return
        End If
        If (connectionId = 68) Then
            ' The only Separator in this method. The cast fails if the element at id 68 becomes
            ' any other type. It is stored so code can reach the separator itself, apart from
            ' MNU_prix.
            Me.SEP_prix = CType(target,System.Windows.Controls.Separator)
            Return
        End If
        ' MNU_prix has no handler of its own. Ids 70 and 71 wire FicheParamTypePrix and
        ' FicheParamPrix, and neither is attached anywhere else. SEP_prix and MNU_prix are
        ' separate elements, so hiding one leaves the other shown.
        If (connectionId = 69) Then
            Me.MNU_prix = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 70) Then
            Me.MNU_type_prix = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_type_prix.Click, AddressOf Me.FicheParamTypePrix
            Return
        End If
        If (connectionId = 71) Then
            Me.MNU_prix_produit = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_prix_produit.Click, AddressOf Me.FicheParamPrix
            Return
        End If
        If (connectionId = 72) Then
            Me.MNU_Races = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Races.Click, AddressOf Me.FicheParamRace
            Return
        End If
        If (connectionId = 73) Then
            Me.MNU_SystemeElevage = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_SystemeElevage.Click, AddressOf Me.FicheParamSystemeElevage
            Return
        End If
        ' The handlers of ids 72 to 75 have twins at ids 151 to 154, in the same order; MNU_Usines
        ' at id 76 has none.
        If (connectionId = 74) Then
            Me.MNU_Techniciens = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Techniciens.Click, AddressOf Me.FicheParamTechnicien
            Return
        End If
        If (connectionId = 75) Then
            Me.MNU_Unites = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Unites.Click, AddressOf Me.FicheParamUniteMesure
            Return
        End If
        If (connectionId = 76) Then
            Me.MNU_Usines = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Usines.Click, AddressOf Me.FicheParamUsine
            Return
        End If
        ' MNU_Calcul runs AfficherEcranCalcul, a handler whose name does not follow the field's,
        ' and no later id attaches it again.
        If (connectionId = 77) Then
            Me.MNU_Calcul = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Calcul.Click, AddressOf Me.AfficherEcranCalcul
            Return
        End If
        If (connectionId = 78) Then
            ' MNU_SupprimerCalcul is stored but has no Click handler attached here, unlike
            ' MNU_Calcul just above.
            Me.MNU_SupprimerCalcul = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        ' MNU_RoadBook runs FicheITK, so a search for RoadBook alone will not find this entry's
        ' handler. Ids 79 to 81 each give their handler a single menu path.
        If (connectionId = 79) Then
            Me.MNU_RoadBook = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_RoadBook.Click, AddressOf Me.FicheITK
            Return
        End If
        If (connectionId = 80) Then
            Me.MNU_Epuisette = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Epuisette.Click, AddressOf Me.FicheEpuisette
            Return
        End If
        ' MNU_Evremexes differs from MNU_Evremex at id 17 only by its ending. Both are MenuItem
        ' fields, so using the wrong one still compiles, and only this one is wired, to
        ' FicheEvremex.
        If (connectionId = 81) Then
            Me.MNU_Evremexes = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Evremexes.Click, AddressOf Me.FicheEvremex
            Return
        End If
        ' MnuTraductionClick is attached without a field both here and at id 156, so neither
        ' translation entry can be reached by name.
        If (connectionId = 82) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.MnuTraductionClick
            Return
        End If
        If (connectionId = 83) Then
            ' The field is MNU_Herakles and the handler is FicheLienHeracles; both names must be
            ' used exactly as spelled when referring to them.
            Me.MNU_Herakles = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Herakles.Click, AddressOf Me.FicheLienHeracles
            Return
        End If
        ' Ids 84 to 89 store and wire the six EnvoieMAJ handlers. Ids 157 to 162 attach the same
        ' six in the same order, so each of these actions has two entries, and only the entries in
        ' this first run have fields.
        If (connectionId = 84) Then
            Me.MNU_MAJTechniciens = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_MAJTechniciens.Click, AddressOf Me.EnvoieMAJTechniciens
            Return
        End If
        If (connectionId = 85) Then
            Me.MNU_MAJMondial = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_MAJMondial.Click, AddressOf Me.EnvoieMAJMondiaux
            Return
        End If
        If (connectionId = 86) Then
            Me.MNU_MAJProduitMondial = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_MAJProduitMondial.Click, AddressOf Me.EnvoieMAJProduitsMondiaux
            Return
        End If
        If (connectionId = 87) Then
            Me.MNU_MAJNational = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_MAJNational.Click, AddressOf Me.EnvoieMAJNationaux
            Return
        End If
        If (connectionId = 88) Then
            Me.MNU_MAJRegion = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_MAJRegion.Click, AddressOf Me.EnvoieMAJRegionaux
            Return
        End If
        If (connectionId = 89) Then
            Me.MNU_MAJRegionTechnicien = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_MAJRegionTechnicien.Click, AddressOf Me.EnvoieMAJRegionauxTechnicien
            Return
        End If
        ' MAJDonneesAppli has no field at either of its entries, here and at id 163.
        If (connectionId = 90) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.MAJDonneesAppli
            Return
        End If
        ' MNU_Appuis is stored only. Ids 92 to 94 wire the three handlers that follow it, and ids
        ' 164 to 166 repeat all three in order; only ids 93 and 94 have fields.
        If (connectionId = 91) Then
            Me.MNU_Appuis = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 92) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.ForcerRecupAppuis
            Return
        End If
        If (connectionId = 93) Then
            ' MNU_Arbrorescence is the field's exact name, and references to it must use that
            ' spelling.
            Me.MNU_Arbrorescence = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Arbrorescence.Click, AddressOf Me.FicheCreeArbreAppuis
            Return
        End If
        If (connectionId = 94) Then
            Me.MNU_MAJAppuis = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_MAJAppuis.Click, AddressOf Me.FicheEnvoieMAJAppuis
            Return
        End If
        ' Ids 95 to 97 are stored and wired. FicheTransfertProduits and FichierExtraction have no
        ' twin, while MnuSuppressionProduitClick at id 96 is repeated at id 110.
        If (connectionId = 95) Then
            Me.MNU_Transfert = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Transfert.Click, AddressOf Me.FicheTransfertProduits
            Return
        End If
        If (connectionId = 96) Then
            Me.MNU_SuppressionProduit = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_SuppressionProduit.Click, AddressOf Me.MnuSuppressionProduitClick
            Return
        End If
        If (connectionId = 97) Then
            Me.MNU_Extraction = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Extraction.Click, AddressOf Me.FichierExtraction
            Return
        End If
        ' MNU_ProchainMotDePasse and MNU_MotDePasse are neighbours with separate handlers.
        ' MnuProchainMotDePasseClick is repeated at id 115 and FichierMotDePasse at id 167, far
        ' apart in the second run.
        If (connectionId = 98) Then
            Me.MNU_ProchainMotDePasse = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_ProchainMotDePasse.Click, AddressOf Me.MnuProchainMotDePasseClick
            Return
        End If
        If (connectionId = 99) Then
            Me.MNU_MotDePasse = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_MotDePasse.Click, AddressOf Me.FichierMotDePasse
            Return
        End If
        ' Ids 100 to 105 store and wire, and every handler here is attached again later: id 100 at
        ' id 155, and ids 101 to 105 at ids 168 to 172 in the same order.
        If (connectionId = 100) Then
            Me.MNU_EtatVersions = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_EtatVersions.Click, AddressOf Me.MnuEtatVersionsClick
            Return
        End If
        If (connectionId = 101) Then
            Me.MNU_DemandeCentralisation = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_DemandeCentralisation.Click, AddressOf Me.FichierDemandeCentralisation
            Return
        End If
        If (connectionId = 102) Then
            Me.MNU_ArchivageAutomatique = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_ArchivageAutomatique.Click, AddressOf Me.FichierArchivageAutomatique
            Return
        End If
        If (connectionId = 103) Then
            Me.MNU_RecupererBase = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_RecupererBase.Click, AddressOf Me.FicheRecupererBase
            Return
        End If
        If (connectionId = 104) Then
            Me.MNU_bascule_en_prod = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_bascule_en_prod.Click, AddressOf Me.BasculeEnProduction
            Return
        End If
        If (connectionId = 105) Then
            Me.MNU_ChangerMode = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_ChangerMode.Click, AddressOf Me.MnuChangerModeClick
            Return
        End If
        ' ForcerMaj runs from an unnamed entry here and at id 173, while the field MNU_ForcerMAJ
        ' at id 107 runs ForcerMajDeveloppeur. Code that changes MNU_ForcerMAJ therefore affects
        ' the ForcerMajDeveloppeur entry, not the one running ForcerMaj.
        If (connectionId = 106) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.ForcerMaj
            Return
        End If
        If (connectionId = 107) Then
            Me.MNU_ForcerMAJ = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_ForcerMAJ.Click, AddressOf Me.ForcerMajDeveloppeur
            Return
        End If
        ' ImporterFichier is the last handler of the first run of entries, and id 175 repeats it
        ' to close the second run.
        If (connectionId = 108) Then
            Me.MNU_ImporterFichier = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_ImporterFichier.Click, AddressOf Me.ImporterFichier
            Return
        End If
        If (connectionId = 109) Then
            ' Apart from ids 126 to 132, ids 109 to 175 attach handlers that are already attached
            ' to an entry among ids 14 to 108, so most actions can be started from two menu
            ' entries. Changing one handler changes both entries. A handler that must know which
            ' entry was clicked can only tell them apart by its sender argument.
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamApplication
            Return
        End If
        ' The second run does not follow the first run's order. MnuSuppressionProduitClick, first
        ' wired at id 96, comes second here, and MnuProchainMotDePasseClick from id 98 sits at id
        ' 115. Finding an entry's twin therefore means matching handler names, not counting
        ' positions.
        If (connectionId = 110) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.MnuSuppressionProduitClick
            Return
        End If
        If (connectionId = 111) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamObjetsImprimables
            Return
        End If
        If (connectionId = 112) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamModeleTechnicien
            Return
        End If
        If (connectionId = 113) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamModeleRegional
            Return
        End If
        If (connectionId = 114) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamModeleNational
            Return
        End If
        If (connectionId = 115) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.MnuProchainMotDePasseClick
            Return
        End If
        If (connectionId = 116) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamAtelier
            Return
        End If
        If (connectionId = 117) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamRegion
            Return
        End If
        ' Ids 118 to 125 repeat handlers from ids 21 to 35 in first-run order. The handlers of ids
        ' 28 to 31 were already repeated at ids 111 to 114, and those of ids 18 and 19 are never
        ' repeated.
        If (connectionId = 118) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamEquation
            Return
        End If
        If (connectionId = 119) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamEquationCristal
            Return
        End If
        If (connectionId = 120) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamEquationLinearisation
            Return
        End If
        If (connectionId = 121) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamEspece
            Return
        End If
        If (connectionId = 122) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamFamille
            Return
        End If
        If (connectionId = 123) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamIndicateur
            Return
        End If
        If (connectionId = 124) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamIndicateurComparaison
            Return
        End If
        If (connectionId = 125) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamLangues
            Return
        End If
        If (connectionId = 126) Then
            ' Ids 126 to 132 are the only entries wired to the Btn handlers, and none of these
            ' handlers is attached to any other id.
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.BtnCDCClick
            Return
        End If
        If (connectionId = 127) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.BtnCDCNationalClick
            Return
        End If
        If (connectionId = 128) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.BtnConditionnementClick
            Return
        End If
        If (connectionId = 129) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.BtnMargeClick
            Return
        End If
        ' Despite their Btn prefix, these handlers are attached to MenuItem entries. Turning any
        ' element at ids 126 to 132 into a Button in the markup would make its CType throw.
        If (connectionId = 130) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.BtnPresentationsClick
            Return
        End If
        If (connectionId = 131) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.BtnTonnageClick
            Return
        End If
        If (connectionId = 132) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.BtnZoneClick
            Return
        End If
        ' After the Btn handlers, ids 133 to 175 go back to repeating handlers from the first run,
        ' starting with FicheParamMonnaie from id 37.
        If (connectionId = 133) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamMonnaie
            Return
        End If
        If (connectionId = 134) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamNutriment
            Return
        End If
        If (connectionId = 135) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamNutrimentRegional
            Return
        End If
        If (connectionId = 136) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamParametre
            Return
        End If
        If (connectionId = 137) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamPays
            Return
        End If
        If (connectionId = 138) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamProduction
            Return
        End If
        If (connectionId = 139) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamCritereProduction
            Return
        End If
        If (connectionId = 140) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamCritereValeur
            Return
        End If
        If (connectionId = 141) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamCritereExtraction
            Return
        End If
        If (connectionId = 142) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamCritereEconomique
            Return
        End If
        If (connectionId = 143) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamCritereValeurEconomique
            Return
        End If
        If (connectionId = 144) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamCritereEconomiqueExtraction
            Return
        End If
        If (connectionId = 145) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamCritereElevage
            Return
        End If
        If (connectionId = 146) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamCritereValeurElevage
            Return
        End If
        If (connectionId = 147) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamCritereElevageExtraction
            Return
        End If
        If (connectionId = 148) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamNiveauProduction
            Return
        End If
        If (connectionId = 149) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamCategorieProduit
            Return
        End If
        If (connectionId = 150) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamOrdreAffichage
            Return
        End If
        If (connectionId = 151) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamRace
            Return
        End If
        If (connectionId = 152) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamSystemeElevage
            Return
        End If
        If (connectionId = 153) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamTechnicien
            Return
        End If
        If (connectionId = 154) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheParamUniteMesure
            Return
        End If
        ' MnuEtatVersionsClick and MnuTraductionClick appear here in the reverse of their
        ' first-run order, where they sat at ids 100 and 82.
        If (connectionId = 155) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.MnuEtatVersionsClick
            Return
        End If
        If (connectionId = 156) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.MnuTraductionClick
            Return
        End If
        If (connectionId = 157) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.EnvoieMAJTechniciens
            Return
        End If
        If (connectionId = 158) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.EnvoieMAJMondiaux
            Return
        End If
        If (connectionId = 159) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.EnvoieMAJProduitsMondiaux
            Return
        End If
        If (connectionId = 160) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.EnvoieMAJNationaux
            Return
        End If
        If (connectionId = 161) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.EnvoieMAJRegionaux
            Return
        End If
        If (connectionId = 162) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.EnvoieMAJRegionauxTechnicien
            Return
        End If
        If (connectionId = 163) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.MAJDonneesAppli
            Return
        End If
        If (connectionId = 164) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.ForcerRecupAppuis
            Return
        End If
        If (connectionId = 165) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheCreeArbreAppuis
            Return
        End If
        If (connectionId = 166) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheEnvoieMAJAppuis
            Return
        End If
        If (connectionId = 167) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FichierMotDePasse
            Return
        End If
        If (connectionId = 168) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FichierDemandeCentralisation
            Return
        End If
        If (connectionId = 169) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FichierArchivageAutomatique
            Return
        End If
        If (connectionId = 170) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.FicheRecupererBase
            Return
        End If
        If (connectionId = 171) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.BasculeEnProduction
            Return
        End If
        If (connectionId = 172) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.MnuChangerModeClick
            Return
        End If
        ' Ids 173 to 175 repeat ids 106 to 108 in order. The ForcerMaj entry here has no field,
        ' like its twin at id 106.
        If (connectionId = 173) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.ForcerMaj
            Return
        End If
        If (connectionId = 174) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.ForcerMajDeveloppeur
            Return
        End If
        If (connectionId = 175) Then
            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, AddressOf Me.ImporterFichier
            Return
        End If
        If (connectionId = 176) Then
            ' MNU_Quitter is stored without a Click handler here, so choosing it does nothing
            ' through this method.
            Me.MNU_Quitter = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        ' MNU_Question is stored without a handler, and so is MNU_Nouveautes at id 179. Their
        ' neighbours MNU_Assistance and MNU_APropos, at ids 178 and 180, are stored and wired.
        If (connectionId = 177) Then
            Me.MNU_Question = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 178) Then
            Me.MNU_Assistance = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_Assistance.Click, AddressOf Me.MnuAssistanceClick
            Return
        End If
        If (connectionId = 179) Then
            Me.MNU_Nouveautes = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        ' AProposeAffichage and MnuAssistanceClick are each attached only once in this method, so
        ' each has exactly one menu entry.
        If (connectionId = 180) Then
            Me.MNU_APropos = CType(target,System.Windows.Controls.MenuItem)
            AddHandler Me.MNU_APropos.Click, AddressOf Me.AProposeAffichage
            Return
        End If
        If (connectionId = 181) Then
            ' AppVersion is a MenuItem, not a text element, so code that shows text in it has to
            ' go through MenuItem members such as Header.
            Me.AppVersion = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 182) Then
            ' Ids 182 to 184 are the only elements in this method that are not menu parts: a
            ' ScrollViewer, a Frame and a TextBlock. Each cast fails if the markup type at that id
            ' changes.
            Me.scrollViewer = CType(target,System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 183) Then
            ' fraCadreCentral is typed as Frame, so code using it gets Frame members such as
            ' Navigate and Content.
            Me.fraCadreCentral = CType(target,System.Windows.Controls.Frame)
            Return
        End If
        If (connectionId = 184) Then
            ' lblPatience is a TextBlock, not a Label, despite its prefix, so its text is set
            ' through Text rather than Content.
            Me.lblPatience = CType(target,System.Windows.Controls.TextBlock)
            ' A named element or handler added after lblPatience in the markup would get id 185.
            ' Without a branch for it, the call for that id falls through to the final assignment
            ' and the element is never stored.
            Return
        End If
        ' Every branch above returns as soon as its work is done. Only an id that matches none of
        ' them reaches this line, so ids 1 to 184 never set _contentLoaded here.
        Me._contentLoaded = true
    End Sub
End Class
