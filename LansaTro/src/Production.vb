' Maps one row of the PRODUCTION table to an object through LINQ to SQL attributes, with its
' TypeProduction and Atelier rows linked by code, plus lists of Critere, CritereEconomique,
' CritereElevage, Bouton, Illustration, Indicateur and ActionCalcul that are set from outside and
' not mapped. Mapped setters compare with IsEquals and call OnPropertyChanged only on a real
' change. Valider normalizes Nom and checks it against the table before a save, and
' SetCodeProduction gives a new record its key. CopyFrom, EstEgal and Clone copy, compare or
' duplicate an instance.
Imports System.Linq
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Windows

<Table(Name:="PRODUCTION")> _
Public Class Production
    Inherits SelectableItem

#Region "Properties"

    Public Event SelectionChanged()

    Private _Code_production As Integer
    Private _Code_type_production As Integer
    Private _Nom As String
    ''' <summary>
    ''' Starts empty so that the first read of NomTraduction triggers the lookup; after that the
    ''' cached text is returned.
    ''' </summary>
    Private _NomTraduction As String = ""
    Private _Dispersion As Boolean

    Private _Code_atelier As Integer
    Private _Production_contrainte As Boolean


    Private _Pas_progression As Nullable(Of Single)
    Private _Borne_min_progression As Nullable(Of Single)
    Private _Borne_max_progression As Nullable(Of Single)

    Private _Pas_rationnement As Nullable(Of Single)
    Private _Calcul_ration As Nullable(Of Boolean)

    Private _Obsolete As Nullable(Of Boolean)
    Private _Statut As Nullable(Of Byte)

    ''' <summary>
    ''' The EntityRef holds the related row itself, while _Code_type_production holds its key; the
    ''' association setters keep the two in step.
    ''' </summary>
    Private _Type_productionX As EntityRef(Of TypeProduction)
    Private _AtelierX As EntityRef(Of Atelier)
    ''' <summary>
    ''' Not a column, so LINQ to SQL neither loads nor saves it; it only holds what callers put in.
    ''' </summary>
    Private _NomAtelier As String


    Private _ListeCriteres As List(Of Critere)
    Private _ListeCriteresEconomiques As List(Of CritereEconomique)
    Private _ListeCriteresElevage As List(Of CritereElevage)
    Private _ListeBoutons As List(Of Bouton)
    Private _ListeIllustrations As List(Of Illustration)
    Private _ListeIndicateurs As List(Of Indicateur)
    Private _ListeActionsCalcul As List(Of ActionCalcul)

#End Region

#Region "Accesseurs"
    <Column(Storage:="_Code_production", IsPrimaryKey:=True)> _
    Public Property Code_production() As Integer
        Get
            Return _Code_production
        End Get
        Set(ByVal value As Integer)
            ' The guard means assigning the current value again raises no notification, and every
            ' mapped setter below follows the same pattern.
            If Not IsEquals(_Code_production, value) Then
                _Code_production = value
                OnPropertyChanged("Code_production")
            End If
        End Set
    End Property
    <Column(Storage:="_Code_type_production", CanBeNull:=False)> _
    Public Property Code_type_production() As Integer
        Get
            Return _Code_type_production
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_production, value) Then
                _Code_type_production = value
                OnPropertyChanged("Code_type_production")
            End If
        End Set
    End Property
    <Column(Storage:="_Nom", CanBeNull:=False)> _
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Public ReadOnly Property NomTraduction As String
        Get
            ' The lookup uses Code_production and the upper-cased runtime type name, which is
            ' PRODUCTION for this class. If it returns an empty string, the lookup runs again on
            ' the next read. Once a value is cached, it stays even if Nom or Code_production
            ' changes later.
            If _NomTraduction = "" Then _NomTraduction = GestionDonnees.RenvoieNom(Code_production, UCase(Me.GetType.Name), "", "", "", False, True, False, "")
            Return _NomTraduction
        End Get
    End Property

    <Column(Storage:="_Dispersion", CanBeNull:=False)> _
    Public Property Dispersion() As Boolean
        Get
            Return _Dispersion
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Dispersion, value) Then
                _Dispersion = value
                OnPropertyChanged("Dispersion")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_atelier", CanBeNull:=False)> _
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property

    <Column(Storage:="_Production_contrainte", CanBeNull:=False)> _
    Public Property Production_contrainte() As Boolean
        Get
            Return _Production_contrainte
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Production_contrainte, value) Then
                _Production_contrainte = value
                OnPropertyChanged("Production_contrainte")
            End If
        End Set
    End Property

    <Column(Storage:="_Pas_progression")> _
  Public Property Pas_progression() As Nullable(Of Single)
        Get
            Return _Pas_progression
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Pas_progression, value) Then
                _Pas_progression = value
                OnPropertyChanged("Pas_progression")
            End If
        End Set
    End Property
    <Column(Storage:="_Borne_min_progression")> _
  Public Property Borne_min_progression() As Nullable(Of Single)
        Get
            Return _Borne_min_progression
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Borne_min_progression, value) Then
                _Borne_min_progression = value
                OnPropertyChanged("Borne_min_progression")
            End If
        End Set
    End Property
    <Column(Storage:="_Borne_max_progression")> _
  Public Property Borne_max_progression() As Nullable(Of Single)
        Get
            Return _Borne_max_progression
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Borne_max_progression, value) Then
                _Borne_max_progression = value
                OnPropertyChanged("Borne_max_progression")
            End If
        End Set
    End Property
    <Column(Storage:="_Pas_rationnement")> _
  Public Property Pas_rationnement() As Nullable(Of Single)
        Get
            Return _Pas_rationnement
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Pas_rationnement, value) Then
                _Pas_rationnement = value
                OnPropertyChanged("Pas_rationnement")
            End If
        End Set
    End Property
    <Column(Storage:="_Calcul_ration")> _
  Public Property Calcul_ration() As Nullable(Of Boolean)
        Get
            Return _Calcul_ration
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Calcul_ration, value) Then
                _Calcul_ration = value
                OnPropertyChanged("Calcul_ration")
            End If
        End Set
    End Property

    <Column(Storage:="_Obsolete")> _
    Public Property Obsolete() As Nullable(Of Boolean)
        Get
            Return _Obsolete
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Obsolete, value) Then
                _Obsolete = value
                OnPropertyChanged("Obsolete")
            End If
        End Set
    End Property
    <Column(Storage:="_Statut")>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the other mapped setters, this one has no IsEquals guard and raises no
            ' OnPropertyChanged.
            _Statut = value
        End Set
    End Property

    <Association(Storage:="_Type_productionX", ThisKey:="Code_type_production")> _
    Public Property Type_productionX() As TypeProduction
        Get
            Return _Type_productionX.Entity
        End Get
        Set(ByVal value As TypeProduction)
            ' Assigning an entity copies its key straight into the backing field, skipping the
            ' Code_type_production setter, so no change notification is raised for the code.
            ' Assigning Nothing clears the reference but leaves the old code in place.
            _Type_productionX.Entity = value
            If Not IsNothing(value) Then
                _Code_type_production = _Type_productionX.Entity.Code_type_production
            End If
        End Set
    End Property

    <Association(Storage:="_AtelierX", ThisKey:="Code_atelier")> _
    Public Property AtelierX() As Atelier
        Get
            Return _AtelierX.Entity
        End Get
        Set(ByVal value As Atelier)
            ' Same pattern as Type_productionX: the key is copied into _Code_atelier without
            ' notification, and assigning Nothing keeps the previous Code_atelier.
            _AtelierX.Entity = value
            If Not IsNothing(value) Then
                _Code_atelier = _AtelierX.Entity.Code_atelier
            End If
        End Set
    End Property
    Public Property NomAtelier As String
        Get
            Return _NomAtelier
        End Get
        Set(value As String)
            ' No notification is raised, so a bound view does not refresh when this changes.
            If Not IsEquals(_NomAtelier, value) Then _NomAtelier = value
        End Set
    End Property

    Public ReadOnly Property Height As Single
        Get
            ' A visible item takes 20 units and a hidden or collapsed one takes 0, following the
            ' visibility held by Etat from the base class.
            If Etat.Visible = Visibility.Visible Then Return 20 Else Return 0
        End Get
    End Property
    Public Property ListeCriteres() As List(Of Critere)
        Get
            Return _ListeCriteres
        End Get
        Set(ByVal value As List(Of Critere))
            _ListeCriteres = value
        End Set
    End Property
    Public Property ListeCriteresEconomiques() As List(Of CritereEconomique)
        Get
            Return _ListeCriteresEconomiques
        End Get
        Set(ByVal value As List(Of CritereEconomique))
            _ListeCriteresEconomiques = value
        End Set
    End Property
    Public Property ListeCriteresElevage() As List(Of CritereElevage)
        Get
            Return _ListeCriteresElevage
        End Get
        Set(ByVal value As List(Of CritereElevage))
            _ListeCriteresElevage = value
        End Set
    End Property
    Public Property ListeBoutons() As List(Of Bouton)
        Get
            Return _ListeBoutons
        End Get
        Set(ByVal value As List(Of Bouton))
            _ListeBoutons = value
        End Set
    End Property
    Public Property ListeIllustrations() As List(Of Illustration)
        Get
            Return _ListeIllustrations
        End Get
        Set(ByVal value As List(Of Illustration))
            _ListeIllustrations = value
        End Set
    End Property
    Public Property ListeIndicateurs() As List(Of Indicateur)
        Get
            Return _ListeIndicateurs
        End Get
        Set(ByVal value As List(Of Indicateur))
            _ListeIndicateurs = value
        End Set
    End Property
    Public Property ListeActionsCalcul As List(Of ActionCalcul)
        Get
            Return _ListeActionsCalcul
        End Get
        Set(value As List(Of ActionCalcul))
            _ListeActionsCalcul = value
            ' This is the only list setter that raises OnPropertyChanged, which Clone also
            ' triggers on the copy.
            OnPropertyChanged("ListeActionsCalcul")
        End Set
    End Property

    Public Overrides ReadOnly Property Code As Integer
        Get
            ' Exposes the primary key through the base class's Code, so generic code over
            ' SelectableItem sees Code_production.
            Return Code_production
        End Get
    End Property
#End Region

#Region "Fonctions"

    ''' <summary>
    ''' Returns True only when Nom is non-empty and unused by another production, and both
    ''' Code_atelier and Code_type_production are set. The first failing check shows its message and
    ''' returns False, so the order of the checks decides which error the user sees. Pass
    ''' modification as True when editing an existing row so that its own name is not counted as a
    ''' duplicate.
    ''' </summary>
    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        Dim unCode As String
        ' Rewrites Nom in place through SansAccents, then UCase, then Trim, before any check, so
        ' the stored name and the duplicate lookup both use the normalized form, which also raises
        ' a change notification.
        Nom = Trim(UCase(TraitementChaines.SansAccents(Nom)))

        If Len(Nom) = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de production correct")
            Return False
        ElseIf modification Then
            ' RenvoieCode returns the code of the row already carrying this name, or an empty
            ' string when none does.
            unCode = GestionDonnees.RenvoieCode(Nom, "PRODUCTION", "", "", False, True)
            ' With production 12 named BLE, a returned "12" is the row itself and passes, while
            ' "7" means another row has the name and fails.
            If unCode <> "" And unCode <> Code_production.ToString Then
                AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                Return False
            End If
        Else
            ' For a new production, any match at all counts as a duplicate.
            If GestionDonnees.RenvoieCode(Nom, "PRODUCTION", "", "", False, True) <> "" Then
                AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                Return False
            End If
        End If
        ' A code of 0 is treated as no selection for both Atelier and type of production.
        If Code_atelier = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "l'atelier")
            Return False
        ElseIf Code_type_production = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "le type de production")
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' Copies every writable public property of origin onto this instance by reflection, and does
    ''' nothing when origin is Nothing. Read-only members such as NomTraduction, Height and Code are
    ''' not copied. The list properties receive the same list objects as origin, so both instances
    ''' then share them.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Production)
        If Not IsNothing(origin) Then
            Dim OriginType = origin.GetType
            ' GetProperties gives no fixed order, so whether Code_atelier or AtelierX is set first
            ' is not controlled; since a Nothing entity leaves the code alone, a copied code
            ' survives either way.
            Dim properties = OriginType.GetProperties()

            For Each prop In properties
                Try
                    ' Any property whose copy throws is skipped and the loop goes on, so a partial
                    ' copy ends silently.
                    If prop.CanWrite Then prop.SetValue(Me, prop.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                    'ignor
                End Try
            Next

        End If
    End Sub

    ''' <summary>
    ''' Checks the key, Nom, the two related entities, the scalar columns and four of the lists.
    ''' Illustrations, indicators, calculation actions, Obsolete, Statut and NomAtelier are not
    ''' compared. obj must not be Nothing because its members are read right away.
    ''' </summary>
    Public Function EstEgal(ByRef obj As Production)
        Dim EgalITE As Boolean
        If obj.Code_production <> Code_production Then
            Return False
        ElseIf obj.Nom <> Nom Then
            Return False
        End If

        ' Two Nothing entities count as equal, one Nothing against a set entity does not, and
        ' otherwise the entities' own Equals decides.
        If Not IsNothing(obj.AtelierX) Then
            If Not obj.AtelierX.Equals(AtelierX) Then Return False
        ElseIf Not IsNothing(AtelierX) Then
            Return False
        End If

        If Not IsNothing(obj.Type_productionX) Then
            If Not obj.Type_productionX.Equals(Type_productionX) Then Return False
        ElseIf Not IsNothing(Type_productionX) Then
            Return False
        End If

        If obj.Code_type_production <> Code_type_production Then
            Return False
        ElseIf obj.Dispersion <> Dispersion Then
            Return False
        ElseIf Not IsEquals(obj.Calcul_ration, Calcul_ration) Then
            Return False
        ElseIf obj.Production_contrainte <> Production_contrainte Then
            Return False
        ElseIf Not IsEquals(obj.Pas_progression, Pas_progression) Then
            Return False
        ElseIf Not IsEquals(obj.Pas_rationnement, Pas_rationnement) Then
            Return False
        ElseIf Not IsEquals(obj.Borne_min_progression, Borne_min_progression) Then
            Return False
        ElseIf Not IsEquals(obj.Borne_max_progression, Borne_max_progression) Then
            Return False
        End If

        ' Lists follow the same rule as the entities: both Nothing is equal, only one Nothing is
        ' not. Then counts must match and each code in obj's list must appear somewhere in this
        ' list, whatever its position.
        If Not IsNothing(obj.ListeCriteres) Then
            If IsNothing(ListeCriteres) Then Return False
            If ListeCriteres.Count <> obj.ListeCriteres.Count Then
                Return False
            Else
                For icpt As Integer = 0 To ListeCriteres.Count - 1
                    EgalITE = False
                    For jcpt As Integer = 0 To obj.ListeCriteres.Count - 1
                        ' Only membership is tested, so duplicates are not matched one to one:
                        ' codes 1,1 in obj against 1,2 here give equal.
                        If obj.ListeCriteres(icpt).Code_critere = ListeCriteres(jcpt).Code_critere Then EgalITE = True : Exit For
                    Next
                    If Not EgalITE Then Return False
                Next
            End If
        ElseIf Not IsNothing(ListeCriteres) Then
            Return False
        End If

        If Not IsNothing(obj.ListeCriteresEconomiques) Then
            If IsNothing(ListeCriteresEconomiques) Then Return False
            If ListeCriteresEconomiques.Count <> obj.ListeCriteresEconomiques.Count Then
                Return False
            Else
                For icpt As Integer = 0 To ListeCriteresEconomiques.Count - 1
                    EgalITE = False
                    For jcpt As Integer = 0 To obj.ListeCriteresEconomiques.Count - 1
                        If obj.ListeCriteresEconomiques(icpt).Code_critere_economique = ListeCriteresEconomiques(jcpt).Code_critere_economique Then EgalITE = True : Exit For
                    Next
                    If Not EgalITE Then Return False
                Next
            End If
        ElseIf Not IsNothing(ListeCriteresEconomiques) Then
            Return False
        End If
        If Not IsNothing(obj.ListeCriteresElevage) Then
            If IsNothing(ListeCriteresElevage) Then Return False
            If ListeCriteresElevage.Count <> obj.ListeCriteresElevage.Count Then
                Return False
            Else
                For icpt As Integer = 0 To ListeCriteresElevage.Count - 1
                    EgalITE = False
                    For jcpt As Integer = 0 To obj.ListeCriteresElevage.Count - 1
                        If obj.ListeCriteresElevage(icpt).Code_critere_elevage = ListeCriteresElevage(jcpt).Code_critere_elevage Then EgalITE = True : Exit For
                    Next
                    If Not EgalITE Then Return False
                Next
            End If
        ElseIf Not IsNothing(ListeCriteresElevage) Then
            Return False
        End If

        If Not IsNothing(obj.ListeBoutons) Then
            If IsNothing(ListeBoutons) Then Return False
            If ListeBoutons.Count <> obj.ListeBoutons.Count Then
                Return False
            Else
                For icpt As Integer = 0 To ListeBoutons.Count - 1
                    EgalITE = False
                    For jcpt As Integer = 0 To obj.ListeBoutons.Count - 1
                        If obj.ListeBoutons(icpt).Code_bouton = ListeBoutons(jcpt).Code_bouton Then EgalITE = True : Exit For
                    Next
                    If Not EgalITE Then Return False
                Next
            End If
        ElseIf Not IsNothing(ListeBoutons) Then
            Return False
        End If
        Return True
    End Function
    Public Sub SetCodeProduction()
        ' NewCode supplies the next key for the PRODUCTION table, and the change goes through the
        ' setter so a notification is raised.
        Me.Code_production = GestionDonnees.NewCode("PRODUCTION")
    End Sub

#End Region

    Public Overrides Function toString() As String
        ' A Nothing _Nom just yields the prefix, because VB treats a Nothing string as empty in
        ' concatenation.
        Return "PRODUCTION:" + _Nom
    End Function

    ''' <summary>
    ''' Returns a Production copy that gets its own ActionCalcul list and its own Etat, while every
    ''' other list and the related entities stay shared with the original.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim p As Production
        ' MemberwiseClone makes a shallow copy, so until the next two lines the copy shares every
        ' reference with this instance.
        p = MyBase.MemberwiseClone()
        ' Going through the property setter means the copy raises OnPropertyChanged for
        ' ListeActionsCalcul.
        p.ListeActionsCalcul = CloneListe(ListeActionsCalcul)
        p.Etat = CType(Etat.Clone, Etat)
        Return p
    End Function
End Class
