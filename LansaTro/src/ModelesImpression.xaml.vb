' Manages templates at three levels (ELEVEUR, REGIONAL and NATIONAL) on one page that switches
' between a list view and a template sheet. EcranModeleEnCours chooses the level everywhere: which
' table lists the templates, which row type each button's characteristic list holds, and which
' cast is applied to ModeleEnCours. The characteristic list of a button comes from merging two
' sources. The button's base definitions set which rows appear and in what order, and saved values
' from the current template, or from a copied one, are laid over them. All queries go through the
' shared db context and are scoped to the base's CODE_TECHNICIEN_BASE, CODE_REGION_BASE or
' CODE_PAYS_BASE keys.
Imports System.Windows.Media.Effects
Imports System.Data.Linq.SqlClient
Imports System.Windows.Controls.Primitives
Imports System.Runtime.InteropServices
Imports System.Windows.Threading
Imports LansaTro.WinSCP
Imports LansaTro.Itineraires
Imports System.Data.Linq


Partial Public Class ModelesImpression
    Inherits System.Windows.Controls.Page

#Region "Eléments Graphiques"

#Region "Affichage d'objets"

    ''' <summary>
    ''' Construit la liste des caractéristiques modèles d'un bouton et la donne au bouton
    ''' </summary>
    Private Sub GetListCaracteristique(ByVal codeBouton As Integer, ByVal codeIllustration As Integer?, ByRef myBouton As UcBouton, Optional ByVal modeleCopie As Object = Nothing,
                                        Optional ByVal typeModeleCopie As Location = Location.ELEVEUR, Optional ByVal creation As Boolean = False, Optional ByVal page As Integer? = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' When no page is given, the current noPage is used. The saved-template queries and
        ' the copy queries filter on it.
        If IsNothing(page) Then
            page = noPage
        End If

        Dim caracMotifeur As Caracteristique

        Try
            ' SingleOrDefault returns Nothing when the button has no row for characteristic 13. If
            ' several rows match, it throws, the Catch below logs the exception, and IsScalable is
            ' not touched.
            caracMotifeur = (From carBout In db.CaracteristiqueBouton
                             Join caract In db.Caracteristique On carBout.Code_caracteristique Equals caract.Code_caracteristique
                             Where (carBout.Code_bouton = codeBouton) AndAlso (caract.Code_caracteristique = 13)
                             Order By carBout.No_Ordre
                             Select caract).SingleOrDefault

            If Not IsNothing(caracMotifeur) Then
                ' IsScalable is only ever set to True here, so a button without code 13 keeps
                ' whatever value it already had.
                myBouton.IsScalable = True
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        Try

            ' These base rows decide which characteristics the button gets and, through No_Ordre,
            ' their order in the final list.
            Dim mesCaracteristiquesBoutons As List(Of CaracteristiqueBouton) = (From carBout In db.CaracteristiqueBouton
                                                                                Where (carBout.Code_bouton = codeBouton)
                                                                                Order By carBout.No_Ordre
                                                                                Select carBout).ToList
            ' Both variables are untyped, so Add, Count and the property accesses below are
            ' resolved at run time. ListeCaracteristiqueModele stays Nothing in creation mode.
            Dim ListeCaracteristiqueModele = Nothing
            Dim mesCaracteristiques

            '-------------
            ' Selection des caractéristiques modèles associés à ce modèle
            '-------------
            If IsNothing(modeleCopie) Then

                ' The element type of the result list follows the level being edited, whatever the
                ' source of the values.
                Select Case EcranModeleEnCours
                    Case Location.ELEVEUR
                        mesCaracteristiques = New List(Of CaracteristiqueModeleBouton)
                    Case Location.REGIONAL
                        mesCaracteristiques = New List(Of CaracteristiqueModeleRegionalBouton)
                    Case Location.NATIONAL
                        mesCaracteristiques = New List(Of CaracteristiqueModeleNationalBouton)
                    Case Else
                        mesCaracteristiques = Nothing
                End Select

                ' In creation mode no saved values are read, so every characteristic keeps its
                ' default (see the code 18 case below).
                If Not creation Then
                    Select Case EcranModeleEnCours
                        Case Location.ELEVEUR
                            ' ModeleEnCours must be a Modele here, a ModeleRegional in the next
                            ' case and a ModeleNational in the last. A mismatch makes CType throw,
                            ' and the outer Catch handles it.
                            ListeCaracteristiqueModele = (From car In db.CaracteristiqueModeleBouton
                                                          Where (car.Code_bouton = codeBouton) And (car.Code_modele = CType(ModeleEnCours, Modele).Code_modele) And (car.Code_user = CODE_TECHNICIEN_BASE) And (car.Code_region_user = CODE_REGION_BASE) And (car.Code_illustration = codeIllustration) And (car.No_page = page)
                                                          Select car).ToList
                        Case Location.REGIONAL
                            ListeCaracteristiqueModele = (From car In db.CaracteristiqueModeleRegionalBouton
                                                          Where (car.Code_bouton = codeBouton) And (car.Code_modele_regional = CType(ModeleEnCours, ModeleRegional).Code_modele_regional) And (car.Code_illustration = codeIllustration) And (car.Code_region = CODE_REGION_BASE) And (car.No_page = page)
                                                          Select car).ToList
                        Case Location.NATIONAL
                            ListeCaracteristiqueModele = (From car In db.CaracteristiqueModeleNationalBouton
                                                          Where (car.Code_bouton = codeBouton) And (car.Code_modele_national = CType(ModeleEnCours, ModeleNational).Code_modele_national) And (car.Code_illustration = codeIllustration) And (car.Code_pays = CODE_PAYS_BASE) And (car.No_page = page)
                                                          Select car).ToList
                        Case Else
                            ListeCaracteristiqueModele = Nothing
                    End Select
                End If

            Else

                ' The target row type follows EcranModeleEnCours, while the source table follows
                ' typeModeleCopie, so values can cross levels. For example, copying a NATIONAL
                ' template while on the REGIONAL screen builds CaracteristiqueModeleRegionalBouton
                ' rows whose values come from CaracteristiqueModeleNationalBouton.
                Select Case EcranModeleEnCours
                    Case Location.ELEVEUR
                        mesCaracteristiques = New List(Of CaracteristiqueModeleBouton)
                    Case Location.REGIONAL
                        mesCaracteristiques = New List(Of CaracteristiqueModeleRegionalBouton)
                    Case Location.NATIONAL
                        mesCaracteristiques = New List(Of CaracteristiqueModeleNationalBouton)
                    Case Else
                        mesCaracteristiques = Nothing
                End Select

                Select Case typeModeleCopie
                    Case Location.ELEVEUR
                        ' Only rows from the requested page of the copied template are
                        ' candidates.
                        ListeCaracteristiqueModele = (From car In db.CaracteristiqueModeleBouton
                                                      Where (car.Code_bouton = codeBouton) And (car.Code_modele = CType(modeleCopie, Modele).Code_modele) And (car.Code_illustration = codeIllustration) And (car.Code_user = CODE_TECHNICIEN_BASE) And (car.Code_region_user = CODE_REGION_BASE) And (car.No_page = page)
                                                      Select car).ToList
                    Case Location.REGIONAL
                        ListeCaracteristiqueModele = (From car In db.CaracteristiqueModeleRegionalBouton
                                                      Where (car.Code_bouton = codeBouton) And (car.Code_illustration = codeIllustration) And (car.Code_modele_regional = CType(modeleCopie, ModeleRegional).Code_modele_regional) And (car.Code_region = CODE_REGION_BASE) And (car.No_page = page)
                                                      Select car).ToList
                    Case Location.NATIONAL
                        ListeCaracteristiqueModele = (From car In db.CaracteristiqueModeleNationalBouton
                                                      Where (car.Code_bouton = codeBouton) And (car.Code_illustration = codeIllustration) And (car.Code_modele_national = CType(modeleCopie, ModeleNational).Code_modele_national) And (car.Code_pays = CODE_PAYS_BASE) And (car.No_page = page)
                                                      Select car).ToList
                    Case Else
                        ListeCaracteristiqueModele = Nothing
                End Select

            End If

            '------------
            ' Parcourt la liste des caractéristiques du bouton
            ' et vérifie si la caractéristique à été personnalisée
            ' si c'est le cas, on récupère sa valeur
            'le cas échéant on ajoute la caractéristique de base à la liste des caractéristiques modèles
            '------------
            For Each carBouton In mesCaracteristiquesBoutons

                Dim car

                ' Each row is new and keyed to ModeleEnCours, never to modeleCopie, so a copy
                ' yields rows that belong to the template being edited.
                Select Case EcranModeleEnCours

                    Case Location.ELEVEUR

                        Dim carEleveur As New CaracteristiqueModeleBouton

                        carEleveur.Code_modele = ModeleEnCours.Code_modele
                        carEleveur.Code_user = CODE_TECHNICIEN_BASE
                        carEleveur.Code_region_user = CODE_REGION_BASE
                        carEleveur.Code_illustration = codeIllustration
                        car = carEleveur

                    Case Location.REGIONAL

                        Dim carRegional As New CaracteristiqueModeleRegionalBouton

                        carRegional.Code_modele_regional = ModeleEnCours.Code_modele_regional
                        carRegional.Code_region = CODE_REGION_BASE
                        carRegional.Code_illustration = codeIllustration
                        car = carRegional

                    Case Location.NATIONAL

                        Dim carNational As New CaracteristiqueModeleNationalBouton

                        carNational.Code_modele_national = ModeleEnCours.Code_modele_national
                        carNational.Code_pays = CODE_PAYS_BASE
                        carNational.Code_illustration = codeIllustration
                        car = carNational

                    Case Else
                        car = Nothing

                End Select

                ' If the level fell into Case Else, car is Nothing and this access throws. The
                ' outer Catch then logs it, and the button list is not replaced.
                car.Code_bouton = carBouton.Code_bouton
                car.Code_caracteristique = carBouton.Code_caracteristique
                Dim codeCaracteristique As Integer = car.Code_caracteristique
                ' CaracteristiqueX is left as Nothing when no Caracteristique row has this code.
                car.CaracteristiqueX = (From car2 In db.Caracteristique Where car2.Code_caracteristique = codeCaracteristique Select car2).SingleOrDefault
                ' The page comes from the page argument.
                car.No_page = page

                ' Saved values are matched on the characteristic code. If several saved rows
                ' match, the last one wins. A characteristic with no saved row keeps the new
                ' object's default Valeur, and the code 18 default is not applied in that case.
                If (Not IsNothing(ListeCaracteristiqueModele)) AndAlso (ListeCaracteristiqueModele.Count > 0) Then
                    For Each carM In ListeCaracteristiqueModele
                        If (carM.Code_caracteristique = car.Code_caracteristique) Then
                            car.Valeur = carM.Valeur
                        End If
                    Next
                Else
                    ' The code 18 default of 1 applies only when no saved rows were found at all,
                    ' as in creation mode or for a template with nothing saved for this button on
                    ' this page.
                    Select Case car.Code_caracteristique
                        Case 18
                            car.Valeur = 1
                    End Select
                End If

                car.RemplitTypeCaractiristique()
                mesCaracteristiques.Add(car)

            Next

            '----------
            ' On donne la liste des caractéristiques modèles final au bouton
            '---------
            myBouton.ListeCaracteristiques = mesCaracteristiques

        Catch ex As Exception
            ' Any failure in this block, including a bad cast or an unknown level, skips the final
            ' assignment, so myBouton keeps its previous ListeCaracteristiques.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Shows the list for CONSULTATION_LISTE and the template sheet otherwise, then updates the
    ''' band buttons.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' EcranEnCours must be updated first, since both the visibility test and
        ' MiseAJourAffichageBoutonAction read it.
        EcranEnCours = newEcran
        If EcranEnCours = EtatEcran.CONSULTATION_LISTE Then
            grdListe.Visibility = Visibility.Visible
            grdFiche.Visibility = Visibility.Collapsed
        Else
            grdListe.Visibility = Visibility.Collapsed
            grdFiche.Visibility = Visibility.Visible
        End If
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Passes the current screen state, the selected list index (-1 when nothing is selected) and
    ''' the level to the band control, which decides which action buttons to show.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, lvModeles.SelectedIndex, EcranModeleEnCours)
    End Sub

    ''' <summary>
    ''' Lists the templates of the level being managed for this base: the obsolete ones when
    ''' chkObsolete is ticked, the others when it is not.
    ''' </summary>
    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' A checkbox in the indeterminate (null) state counts as unticked, so non-obsolete
            ' templates are listed.
            Dim obsoletes As Boolean = chkObsolete.IsChecked.GetValueOrDefault
            Select Case EcranModeleEnCours
                Case Location.ELEVEUR
                    ' A template whose Obsolete is null counts as not obsolete. Results are sorted
                    ' by Nom and turned into a list before being bound.
                    lvModeles.ItemsSource = (From modele In db.Modele Where modele.Code_user = CODE_TECHNICIEN_BASE AndAlso modele.Code_region_user = CODE_REGION_BASE _
                                             AndAlso modele.Obsolete.GetValueOrDefault = obsoletes Order By modele.Nom).ToList
                Case Location.REGIONAL
                    lvModeles.ItemsSource = (From modele In db.ModeleRegional Where modele.Code_region = CODE_REGION_BASE _
                                             AndAlso modele.Obsolete.GetValueOrDefault = obsoletes Order By modele.Nom).ToList
                Case Location.NATIONAL
                    lvModeles.ItemsSource = (From modele In db.ModeleNational Where modele.Code_pays = CODE_PAYS_BASE _
                                             AndAlso modele.Obsolete.GetValueOrDefault = obsoletes Order By modele.Nom).ToList
            End Select
        Catch ex As Exception
            ' On a query failure the exception is logged, and lvModeles keeps its previous
            ' ItemsSource. A level outside the three cases also leaves it unchanged.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

End Class
