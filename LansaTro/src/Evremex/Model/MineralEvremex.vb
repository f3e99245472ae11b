' Holds one mineral product being composed: its Combinaison, Volume, breeder, price and recipe
' codes. Changes to Volume, Affiche_produit, Nom, Eleveur and Prix are reported to listeners
' through MineralChanged, and so are changes forwarded from the Combinaison it owns. A save runs
' through Valider. Valider first calls ValiderPourImpression to fill dates and check the required
' choices. It then asks the recipe repository whether to allocate new codes, keep the matching
' record, or replace an existing one after asking the user. Prices come either from RenvoiePrix
' or, when a stored price is restored, from SetPrix.
Imports System.Collections.Generic
Imports LansaTro.Evremex.DAO
Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.Repository

Namespace Evremex.Model
Public Class MineralEvremex
    Implements ICloneable


    ''' <summary>
    ''' Repository given to the constructor. It is shared with the Combinaison built there and is
    ''' used for the recipe lookups in IsEvremexModifiable and Valider.
    ''' </summary>
    Private _repository As IEvremexRepository

    ''' <summary>
    ''' Carries the name of the changed property, e.g. "Volume" from set_Volume. It also relays the
    ''' Combinaison's own change events with their names unchanged.
    ''' </summary>
    Public Event MineralChanged(ByVal name As String)
    ''' <summary>
    ''' Raised only when the breeder changes and CompareHelper.IsComparable judges the old and new
    ''' values not comparable. Other breeder changes raise only MineralChanged.
    ''' </summary>
    Public Event EleveurChanged()
    Public Event VolumeChanged()

    Public Property CreeDepuisEleveur As Boolean
    Public Property CodeRation As Nullable(Of Integer)
    Public Property CodeRecette As Integer
    Public Property CodeParametre As Integer
    ''' <summary>
    ''' Declared WithEvents so that _combinaison_CombinaisonChanged follows whichever Combinaison is
    ''' assigned here. Reassigning the field moves the handler from the old object to the new one.
    ''' </summary>
    Private WithEvents _combinaison As Combinaison
    Public Property Combinaison As Combinaison
        Get
            Return _combinaison
        End Get
        Set(ByVal value As Combinaison)
            ' Unlike the other tracked setters, this one raises no MineralChanged itself. Changes
            ' made inside the Combinaison arrive through its CombinaisonChanged event instead.
            If Not FunctionsApplication.IsEquals(_combinaison, value) Then

                _combinaison = value
            End If
        End Set
    End Property

    Public Property DateCreation As Nullable(Of Date)
    Public Property Volume As Volume
        Get
            Return _volume
        End Get
        Set(ByVal value As Volume)
            If Not FunctionsApplication.IsEquals(_volume, value) Then
                _volume = value
                ' Inside this setter GetCurrentMethod returns "set_Volume", which
                ' RenvoieNomMethode turns into "Volume" for the event argument.
                Me.OnMineralChanged(RenvoieNomMethode(System.Reflection.MethodBase.GetCurrentMethod.Name))
                RaiseEvent VolumeChanged()
            End If
        End Set
    End Property

    Public Property Affiche_produit As Boolean
        Get
            Return _Affiche_produit
        End Get
        Set(ByVal value As Boolean)
            If Not FunctionsApplication.IsEquals(_Affiche_produit, value) Then
                _Affiche_produit = value
                Me.OnMineralChanged(RenvoieNomMethode(System.Reflection.MethodBase.GetCurrentMethod.Name))
            End If
        End Set
    End Property

    Public Property Commentaire As String
    Public Property Nom As String
        Get
            Return _nom
        End Get
        Set(ByVal value As String)
            ' There is no equality check, so assigning the same name again still raises
            ' MineralChanged("Nom").
            _nom = value
            Me.OnMineralChanged(RenvoieNomMethode(System.Reflection.MethodBase.GetCurrentMethod.Name))
        End Set
    End Property

    Public Property Eleveur As Eleveur
        Get
            Return _eleveur
        End Get
        Set(ByVal value As Eleveur)
            If Not FunctionsApplication.IsEquals(_eleveur, value) Then
                Dim ActeEleveurPredefini As Boolean = False
                ' Evaluated before _eleveur is overwritten, because the comparison needs the old
                ' value.
                If Not CompareHelper.IsComparable(_eleveur, value) Then
                    ActeEleveurPredefini = True
                End If
                _eleveur = value
                If ActeEleveurPredefini Then RaiseEvent EleveurChanged()

                Me.OnMineralChanged(RenvoieNomMethode(System.Reflection.MethodBase.GetCurrentMethod.Name))
            End If
        End Set
    End Property

    Public Property NbAnimaux As Integer
    Public Property DateCalculPrix As Nullable(Of Date)
    Public Property PrixSauvegarde As Boolean = False
    Public Property RemplacerRecette As Boolean
    Public Property Prix As Single
        Get
            Return _Prix
        End Get
        Set(ByVal value As Single)
            ' Every assignment raises MineralChanged("Prix"). SetPrix avoids the event by writing
            ' _Prix directly.
            _Prix = value
            Me.OnMineralChanged(RenvoieNomMethode(System.Reflection.MethodBase.GetCurrentMethod.Name))
        End Set
    End Property

    Public ReadOnly Property PrixProduit As Single
        Get
            If Not IsNothing(_Prix) Then
                ' Undoes the ×1000 applied in RenvoiePrix and then divides by 0.95. For example, a
                ' Prix of 950 gives 950 / 1000 / 0.95 = 1.0.
                Return (_Prix / 1000.0F / 0.95)
            Else
                Return 0
            End If
        End Get
    End Property

    Public Property IsNew As Boolean = True
    Public Property IsEleveurPredefini As Boolean = True

    Private _volume As Volume
    Private _Affiche_produit As Boolean
    Private _nom As String
    Private _eleveur As Eleveur

    Private _Prix As Single


    ''' <summary>
    ''' Builds an empty Combinaison on the same repository, so right after construction Combinaison
    ''' is set and the validation methods can dereference it.
    ''' </summary>
    Public Sub New(ByVal repository As IEvremexRepository)
        Me._repository = repository
        Me._combinaison = New Combinaison(repository)
    End Sub


    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone makes a shallow copy, so Volume, Eleveur and the other references are
        ' shared with the original. Only Combinaison is replaced, by a CloneObjet copy, and the
        ' setter assigns that copy only when IsEquals sees a difference.
        Dim n As MineralEvremex = MemberwiseClone()
        n.Combinaison = FunctionsApplication.CloneObjet(Me.Combinaison)

        Return n
    End Function

    ''' <summary>
    ''' Restores a stored price without raising MineralChanged. It also marks the price as saved, so
    ''' ValiderPourImpression keeps the existing DateCalculPrix instead of stamping the current
    ''' time.
    ''' </summary>
    Public Sub SetPrix(prix As Nullable(Of Single))
        Me._Prix = prix.Value
        Me._PrixSauvegarde = True
    End Sub

    Friend Sub SetDateCalculPrix(date_calcul_prix_evremex As Nullable(Of Date))
        Me._DateCalculPrix = date_calcul_prix_evremex
    End Sub

    Private Sub OnMineralChanged(nomMethode As String)
        RaiseEvent MineralChanged(nomMethode)
    End Sub

    ''' <summary>
    ''' Strips "set_" from an accessor name, e.g. "set_Affiche_produit" becomes "Affiche_produit".
    ''' Replace removes every occurrence, not just a leading one.
    ''' </summary>
    Private Function RenvoieNomMethode(ByVal nomMethode As String) As String
        nomMethode = Replace(nomMethode, "set_", "")
        Return nomMethode
    End Function

    ''' <summary>
    ''' Valider un minéral pour impression
    ''' </summary>
    Public Function ValiderPourImpression() As Boolean

        ' Missing dates are filled before any check runs, so they stay set even when validation
        ' then fails.
        If IsNothing(Me.DateCreation) Then
            Me.DateCreation = Date.Now
        End If
        If IsNothing(DateCalculPrix) Then DateCalculPrix = Date.Now

        ' Caps the comment at 150 characters.
        Me.Commentaire = Left(Me.Commentaire, 150)

        ' The checks run in this order and stop at the first missing choice, showing one
        ' translated message. Formule is tested before Formule.Presentation, so Presentation is
        ' only read when a Formule exists.
        If IsNothing(Me.Combinaison.Base) Then
            FunctionsApplication.MsgBox(GestionTraduction.Traduire("Vous devez sélectionner la base !"))
            Return False
        ElseIf IsNothing(Me.Volume) Then
            FunctionsApplication.MsgBox(GestionTraduction.Traduire("Le volume doit être renseigné !"))
            Return False

        ElseIf IsNothing(Me.Combinaison.Conditionnement) Then
            FunctionsApplication.MsgBox(GestionTraduction.Traduire("Vous devez sélectionner le conditionnement !"))
            Return False
        ElseIf IsNothing(Me.Combinaison.Formule) Then
            FunctionsApplication.MsgBox(GestionTraduction.Traduire("Cette combinaison n'est pas autorisée actuellement dans la version de test. Vous devez en choisir une autre."))
            Return False
        ElseIf IsNothing(Me.Combinaison.Formule.Presentation) Then
            FunctionsApplication.MsgBox(GestionTraduction.Traduire("Vous devez sélectionner la présentation !"))
            Return False
        Else

            ' A recomputed price gets a fresh calculation date. A price restored through SetPrix
            ' keeps the date it already had.
            If Not PrixSauvegarde Then
                DateCalculPrix = Date.Now
            End If
            ' ici il faut que la liste des nutriments soit chargé pour l'impression
            _combinaison.ChargerListeNutriments()
            Return True
        End If

    End Function

    Friend Function IsEvremexModifiable() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' A CodeParametre of 0 means no recipe record has been allocated yet, so the product
        ' counts as editable without asking the repository. Otherwise the repository decides from
        ' the parameter code and the ration code.
        If Val(CodeParametre) = 0 Then
            Return True
        Else
            Return _repository.RecetteRepository.IsEvremexModifiable(CodeParametre, CodeRation)
        End If
    End Function

    ''' <summary>
    ''' Valide le mineral pour la sauvegarde le produit
    ''' </summary>
    Public Function Valider() As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Stops at the first failed print check. The dates and comment truncation applied there
        ' remain in place.
        If Not Me.ValiderPourImpression Then Return False

        ' Affiche_produit goes through its setter and raises MineralChanged when it was False.
        ' RemplacerRecette is reset so that only the replace branch below can set it.
        Me.Affiche_produit = True
        Me.RemplacerRecette = False

        ' Combinaison.Atelier and Eleveur must both be set, since both are dereferenced. The
        ' lookup fetches existing recipe parameter records for this Atelier code, this breeder
        ' code and this mineral.
        Dim liste As List(Of EvremexRecetteParametres) = _repository.RecetteRepository.GetRecetteExistant(Me.Combinaison.Atelier.Code_atelier, Me.Eleveur.Code_eleveur, DirectCast(Me, Evremex.Model.MineralEvremex))

        If IsNothing(liste) OrElse liste.Count = 0 Then
            'il n'y a pas de recette, il s'agit donc d'un produit evremex et non d'une combinaison
            'création d'un nouvel identifiant
            If CodeParametre = 0 Then CodeParametre = GestionDonnees.NewCode("EVREMEX_RECETTE_PARAMETRES")
            If CodeRecette = 0 Then
                'numero de la recette créée
                If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                    CodeRecette = GestionDonnees.NewCode("EVREMEX_RECETTE_REGIONAL")
                Else
                    CodeRecette = GestionDonnees.NewCode("EVREMEX_RECETTE")
                End If

            End If
            ' On this path DateCreation is reset to now, even if ValiderPourImpression had kept an
            ' earlier date.
            Me.DateCreation = Date.Now
            Return True
        Else

            Dim bFound As Integer = 0

            ' A record with the same CodeParametre is this mineral itself, so the save proceeds
            ' without asking the user.
            For Each item In liste
                If item.Code_evremex_recette_parametres = CodeParametre Then
                    Return True
                Else
                    bFound = item.Code_evremex_recette_parametres
                End If
            Next

            ' Reached only when no record matches the current CodeParametre. The user then chooses
            ' between replacing the existing product and aborting.
            If FunctionsApplication.MsgBox(GestionTraduction.Traduire("Ce produit existe déja, voulez-vous le remplacer ?"), MsgBoxStyle.YesNo, Declarations.NOM_APPLI_AFFICHAGE) = MsgBoxResult.Yes Then

                CodeParametre = bFound
                ' The adopted codes come from the first record in the list. The recipe code is
                ' taken from Code_evremex_recette when it is present, otherwise from the regional
                ' code.
                Dim uneRecette As EvremexRecetteParametres = liste.FirstOrDefault
                CodeParametre = uneRecette.Code_evremex_recette_parametres
                If Not IsNothing(uneRecette.Code_evremex_recette) Then
                    CodeRecette = uneRecette.Code_evremex_recette.Value
                Else
                    CodeRecette = uneRecette.Code_evremex_recette_regional.Value
                End If
                ' Tells the save step to overwrite the existing recipe rather than create a new
                ' one.
                Me.RemplacerRecette = True

            Else
                ' Only the wording of the message differs between the two modes; both abort the
                ' save.
                If Not Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                    FunctionsApplication.MsgBox(GestionTraduction.TraduireCaltalin("Un produit EvreMex avec la même formule existe déjà, impossible de continuer !"))
                Else
                    FunctionsApplication.MsgBox(GestionTraduction.TraduireIcownic("Un minéral avec la même formule existe déjà, impossible de continuer !"))

                End If
                Return False
            End If

            Return True

        End If

    End Function

    Public Sub MettreAJourNom()
        Dim code_atelier As String = ""
        ' Without an Atelier, the name is cleared and no abbreviation is computed.
        If IsNothing(Me.Combinaison.Atelier) Then
            Me.Nom = ""
            Exit Sub
        End If

        ' An Atelier code that matches no case below leaves the abbreviation empty.
        Select Case Me.Combinaison.Atelier.Code
            Case 1
                code_atelier = GestionTraduction.Traduire("VL")
            Case 3
                code_atelier = GestionTraduction.Traduire("BE")
            Case 6
                code_atelier = GestionTraduction.Traduire("VA")
            Case 5
                code_atelier = GestionTraduction.Traduire("CL")
            Case 4
                code_atelier = GestionTraduction.Traduire("BL")
            Case 7
                code_atelier = GestionTraduction.Traduire("BA")
        End Select

        ' Builds "Formule - exploitation - abbreviation". For example, Formule "A", exploitation
        ' "B" and Atelier code 3 give "A - B - " followed by the translation of "BE". Eleveur must
        ' be set whenever Formule is.
        If IsNothing(Me.Combinaison.Formule) Then
            Me.Nom = ""
        ElseIf Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then

            Me.Nom = Me.Combinaison.Formule.Nom + " - " + Me.Eleveur.Nom_exploitation + " - " + code_atelier

        Else
            Me.Nom = Me.Combinaison.Formule.Nom + " - " + Me.Eleveur.Nom_exploitation + " - " + code_atelier

        End If
        Me.OnMineralChanged("Nom")
    End Sub

    Public Function RenvoiePrix() As Single
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' When the formula or base code is missing, returns 0 without looking up a product and
        ' without resetting PrixSauvegarde.
        If IsNothing(Me.Combinaison.Formule) Or IsNothing(Me.Combinaison.CodeBase) Then Return 0.0

        Dim produit As ProduitRegional = ProduitRegionalRepository.GetProduitEvremex(Me.Combinaison.Formule.CodeFormule, Me.Combinaison.CodeBase.Value)
        Dim prix As Single = 0

        If Not IsNothing(produit) Then
            ' For example, a GetPrixMB of 0.5 becomes 500 after the ×1000, and adding a
            ' Volume.Prix of 20 gives 520. A product that is not found leaves the price at 0.
            prix = produit.GetPrixMB()
            'parce qu'en tonne
            prix = prix * 1000.0F
            If Not IsNothing(Me.Volume) Then
                prix = prix + Me.Volume.Prix
            End If

        End If
        ' The result is a freshly computed price, so it is no longer flagged as saved.
        _PrixSauvegarde = False
        Return prix
    End Function

    Friend Sub MettreAJourPrix()
        ' Assigns through the Prix setter, so listeners receive MineralChanged("Prix").
        Prix = RenvoiePrix()

    End Sub

    ''' <summary>
    ''' Relays each Combinaison change as a MineralChanged with the same name, so listeners need to
    ''' subscribe to only one event.
    ''' </summary>
    Private Sub _combinaison_CombinaisonChanged(name As String) Handles _combinaison.CombinaisonChanged
        RaiseEvent MineralChanged(name)
    End Sub

    ''' <summary>
    ''' Compares field by field and stops at the first difference. Commentaire, DateCreation,
    ''' Eleveur, NbAnimaux and Nom are compared with IsEquals, Volume with
    ''' CompareHelper.IsComparable, and then the Combinaison's own EstIdentique decides. Price,
    ''' codes and flags are not compared, and a Nothing argument counts as different.
    ''' </summary>
    Friend Function EstIdentique(ByVal mineralEvremexInitialState As Evremex.Model.MineralEvremex) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If IsNothing(mineralEvremexInitialState) Then
            Return False
        End If

        If Not FunctionsApplication.IsEquals(Commentaire, mineralEvremexInitialState.Commentaire) Then
            Return False
        End If

        If Not FunctionsApplication.IsEquals(DateCreation, mineralEvremexInitialState.DateCreation) Then
            Return False
        End If

        If Not FunctionsApplication.IsEquals(Eleveur, mineralEvremexInitialState.Eleveur) Then
            Return False
        End If

        If Not FunctionsApplication.IsEquals(NbAnimaux, mineralEvremexInitialState.NbAnimaux) Then
            Return False
        End If

        If Not FunctionsApplication.IsEquals(Nom, mineralEvremexInitialState.Nom) Then
            Return False
        End If

        If Not CompareHelper.IsComparable(Volume, mineralEvremexInitialState.Volume) Then
            Return False
        End If

        Return Combinaison.EstIdentique(mineralEvremexInitialState.Combinaison)
    End Function
End Class
End Namespace
