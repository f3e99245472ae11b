' Decides which action buttons of the product screens are visible, from the screen state, the
' selected product snapshot, the location level and the form state. MiseAJourAffichageBouton is
' the entry point. It hides every action button, records the location and shows Close, then turns
' buttons on case by case, handing the delete, export and Libra/Excel rules to
' MettreAJourBoutonsProduit. That helper reads the stored _location, so the location must be
' recorded before it runs. IsEcranPrincipal and Obsolete are plain flags set by the owner that
' further narrow which buttons appear.
Option Explicit On


Imports LansaTro.Produits.Model
Imports LansaTro.Produits.Repository
Imports EnumsApplication

Namespace Produits.ViewModel
Public Class ProduitBoutonsViewModel
    Inherits ButtonsView
#Region "Constructeurs"

    ''' <summary>
    ''' Leaves _location at the enum's default until MiseAJourAffichageBouton or the other
    ''' constructor sets it.
    ''' </summary>
    Public Sub New()

    End Sub


    Public Sub New(location As Location)
        _location = location
    End Sub


#End Region

#Region "Membres privés"

    Private _location As Location
    ''' <summary>
    ''' Translated once, when the instance is created.
    ''' </summary>
    Private _TooltipCopier As String = GestionTraduction.Traduire("Copie depuis un produit existant")
    ''' <summary>
    ''' Defaults to True, so a caller that never sets it gets the main-screen buttons.
    ''' </summary>
    Private _isEcranPrincipal As Boolean = True
    Private _obsolete As Boolean = False

#End Region

#Region "Propriétés"

    Public Overrides Property TooltipCopier() As String
        Get
            Return _TooltipCopier
        End Get
        Set(ByVal value As String)
            _TooltipCopier = value

        End Set
    End Property


    Public Property IsEcranPrincipal() As Boolean
        Get
            Return _isEcranPrincipal
        End Get
        Set(ByVal value As Boolean)
            _isEcranPrincipal = value
        End Set
    End Property

    Public Property Obsolete() As Boolean
        Get
            Return _obsolete
        End Get
        Set(ByVal value As Boolean)
            _obsolete = value
        End Set
    End Property
#End Region

#Region "Membres publics"

    ''' <summary>
    ''' Only hides the action buttons; it shows none again.
    ''' </summary>
    Public Overrides Sub MiseAJourAffichageBoutonAction()
        CacherTousLesBoutonsAction()

    End Sub

    Public Sub MiseAJourAffichageBouton(ecran As EtatEcran, produit As ProduitSnapshot, location As Location, etatFiche As EtatFiche)
        ' Hiding first makes each call start from a blank state, so buttons from an earlier screen
        ' state never linger.
        CacherTousLesBoutonsAction()
        ' Must come before MettreAJourBoutonsProduit, which reads _location rather than its
        ' parameters.
        _location = location
        AfficheBtnFermer = Windows.Visibility.Visible
        Select Case ecran
            Case EtatEcran.CONSULTATION_LISTE
                If IsEcranPrincipal AndAlso location <> EnumsApplication.Location.MONDIAL AndAlso location <> EnumsApplication.Location.MONDIAL Then
                    AfficheBtnEuro = Windows.Visibility.Visible
                Else
                    AfficheBtnEuro = Windows.Visibility.Collapsed
                End If
                If IsEcranPrincipal AndAlso location <> EnumsApplication.Location.MONDIAL Then
                    AfficheBtnAfficherListe = Windows.Visibility.Visible
                Else
                    AfficheBtnAfficherListe = Windows.Visibility.Collapsed
                End If
                MettreAJourBoutonsProduit(produit, False)

                If IsEcranPrincipal Then
                    AfficheBtnAjouterProduit = Windows.Visibility.Visible
                End If

                If IsEcranPrincipal Then
                    AfficheBtnImprimer = Windows.Visibility.Visible
                End If

                ' Example: in MONDIAL, a product with Mineral_carte True that is not obsolete,
                ' while Icownic is False, gets AfficherFiche instead of Modifier.
                If Not IsNothing(produit) Then
                    AfficheBtnModifier = Windows.Visibility.Visible
                    If (location = EnumsApplication.Location.MONDIAL) AndAlso ((produit.Obsolete) Or (produit.Mineral_carte And Not Declarations.GestionInterfaces.ApplicationJalveLio.Icownic)) Then
                        AfficheBtnAfficherFiche = Windows.Visibility.Visible
                        AfficheBtnModifier = Windows.Visibility.Collapsed
                    End If
                Else

                    AfficheBtnAfficherFiche = Windows.Visibility.Collapsed

                End If


            Case Else

                ' ModifierPrix and ModifierParamRation count as viewing, which stops
                ' MettreAJourBoutonsProduit from offering Supprimer.
                Dim visualisation As Boolean = False
                If etatFiche = EtatFiche.ModifierPrix Or etatFiche = EtatFiche.ModifierParamRation Then
                    visualisation = True
                End If
                MettreAJourBoutonsProduit(produit, visualisation)
                ' NouveauPrix needs all four conditions together: MONDIAL, a product,
                ' Mineral_carte and Icownic.
                If location = EnumsApplication.Location.MONDIAL AndAlso Not IsNothing(produit) AndAlso (produit.Mineral_carte And Declarations.GestionInterfaces.ApplicationJalveLio.Icownic) Then

                    AfficheBtnNouveauPrix = Windows.Visibility.Visible

                End If

                ' Print is shown in every state other than the list, main screen or not.
                AfficheBtnImprimer = Windows.Visibility.Visible

        End Select

    End Sub

#End Region
    ''' <summary>
    ''' Does nothing when produit is Nothing. When visualisation is True only the delete rule is
    ''' skipped; the export and Libra/Excel rules still run.
    ''' </summary>
    Private Sub MettreAJourBoutonsProduit(produit As ProduitSnapshot, visualisation As Boolean)

        If Not IsNothing(produit) Then

            If Not visualisation Then
                If (_location = Location.MONDIAL) Then

                    If (ProduitModel.IsProduitSupprimable(produit)) Then
                        AfficheBtnSupprimer = Windows.Visibility.Visible
                    End If


                ElseIf _location = Location.NATIONAL Or _location = Location.REGIONAL Then

                    If (produit.Mineral_carte) Then
                        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic AndAlso ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive() Then ' Seul celui de ce module peut l'enlever (manuellement à true)
                            AfficheBtnSupprimer = Windows.Visibility.Visible
                        End If
                    Else
                        ' Outside MONDIAL, a product that is not Mineral_carte can always be
                        ' deleted.
                        AfficheBtnSupprimer = Windows.Visibility.Visible

                    End If

                End If
            End If

            If (_location = Location.MONDIAL) Then

                If (ProduitModel.IsProduitExportable(produit)) And IsEcranPrincipal Then
                    AfficheBtnExport = Windows.Visibility.Visible
                End If

                ' Obsolete here is this view model's flag, not produit.Obsolete; And binds first,
                ' so AffichageLibra is only called when the first two hold.
                If produit.Mineral_carte And Not Obsolete AndAlso ProduitModel.AffichageLibra() Then
                    AfficheBtnLibra = Windows.Visibility.Visible
                    AfficheBtnExcel = Windows.Visibility.Visible
                End If

            End If



        End If
    End Sub

End Class
End Namespace
