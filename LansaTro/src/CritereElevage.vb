' LINQ to SQL entity for one row of CRITERE_ELEVAGE (a breeding criterion) that raises change
' notifications from its column setters and holds a translated display name. Valider first
' normalises Nom, then rejects an empty name, a name already used by another row, and a missing
' unit of measure, stopping at the first failure. GetCritereCommun turns the entity into a
' CritereCommunEleveur for display. It takes the translated name and unit, and picks the control
' type and value list from fixed lists of criterion codes that must be kept in step. Shared
' properties look up criterion codes by name and return -1 when none matches.
Imports ICSharpCode.SharpZipLib.Core
Imports System.Reflection
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="CRITERE_ELEVAGE")> Public Class CritereElevage
    Inherits CritereCommun

#Region "Champs"
    ''' <summary>
    ''' Primary key; SetCodeCritere fills it with a fresh value from GestionDonnees.NewCode.
    ''' </summary>
    Private _Code_critere_elevage As Integer
    Private _Nom As String

    ''' <summary>
    ''' Not a column. When positive it makes NomTraduction recompute on every read instead of using
    ''' the cache.
    ''' </summary>
    Private _codeProduction As Integer = 0
    ''' <summary>
    ''' Cache for NomTraduction; an empty string means it has not been loaded yet.
    ''' </summary>
    Private _NomTraduction As String = ""


    Private _NB_decimales As Nullable(Of Integer)
    Private _Ordre_affichage As Integer
    Private _Code_unite_mesure As Nullable(Of Integer)
    ''' <summary>
    ''' Holds the loaded UniteMesure; the UniteX setter copies its key into _Code_unite_mesure.
    ''' </summary>
    Private _UniteX As EntityRef(Of UniteMesure)
    Private _Statut As Nullable(Of Byte)

    Private _etat As New Etat
#End Region

#Region "Propriétés"
    <Column(Storage:="_Code_critere_elevage", IsPrimaryKey:=True)> _
    Public Property Code_critere_elevage() As Integer
        Get
            Return _Code_critere_elevage
        End Get
        Set(value As Integer)
            ' Assigns and raises OnPropertyChanged only when FunctionsApplication.IsEquals finds
            ' the value changed. The other column setters do the same, except Statut, which like
            ' CodeProduction assigns without notifying.
            If Not FunctionsApplication.IsEquals(_Code_critere_elevage, value) Then
                _Code_critere_elevage = value
                OnPropertyChanged("Code_critere_elevage")
                End If
        End set
    End Property
    <Column(Storage:="_Nom", CanBeNull:=False)> Public Overrides Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(value As String)
            If Not FunctionsApplication.IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End set
    End Property
    Public Property CodeProduction() As Integer
        Get
            Return _codeProduction
        End Get
        Set(ByVal value As Integer)
            _codeProduction = value
        End Set
    End Property

    ''' <summary>
    ''' With CodeProduction above 0 the name is rebuilt on each read: code 9 gives a fixed
    ''' translated label, and any other value queries GestionDonnees by Code_critere_elevage. With 0
    ''' or less, the first read queries and later reads reuse _NomTraduction.
    ''' </summary>
    Public Overrides ReadOnly Property NomTraduction() As String
        Get
            If CodeProduction > 0 Then
                Select Case CodeProduction
                    Case 9  ' NEC production MB
                        _NomTraduction = TraitementChaines.Traduire("NEC au démarrage de la prépa MB")
                    Case Else
                        _NomTraduction = GestionDonnees.RenvoieNom(Code_critere_elevage, "CRITERE_ELEVAGE", "")
                End Select
            Else
                ' A lookup that returns "" leaves the cache empty, so the next read queries again.
                If _NomTraduction = "" Then
                    _NomTraduction = GestionDonnees.RenvoieNom(Code_critere_elevage, "CRITERE_ELEVAGE", "")
                End If

            End If

            Return _NomTraduction
        End Get
    End Property
    <Column(Storage:="_NB_decimales")> Public Property NB_decimales() As Nullable(Of Integer)
        Get
            Return _NB_decimales
        End Get
        Set(value As Nullable(Of Integer))
            If Not FunctionsApplication.IsEquals(_NB_decimales, value) Then
                _NB_decimales = value
                OnPropertyChanged("NB_decimales")
            End If
        End set
    End Property
    <Column(Storage:="_Ordre_affichage", CanBeNull:=False)> Public Property Ordre_affichage() As Integer
        Get
            Return _Ordre_affichage
        End Get
        Set(value As Integer)
            If Not FunctionsApplication.IsEquals(_Ordre_affichage, value) Then
                _Ordre_affichage = value
                OnPropertyChanged("Ordre_affichage")
            End If
        End set
    End Property
    <Column(Storage:="_Code_unite_mesure")> Public Property Code_unite_mesure() As Nullable(Of Integer)
        Get
            Return _Code_unite_mesure
        End Get
        Set(value As Nullable(Of Integer))
            If Not FunctionsApplication.IsEquals(_Code_unite_mesure, value) Then
                _Code_unite_mesure = value
                OnPropertyChanged("Code_unite_mesure")
            End If
        End set
    End Property
    ''' <summary>
    ''' Association keyed on Code_unite_mesure.
    ''' </summary>
    <Association(Storage:="_UniteX", ThisKey:="Code_unite_mesure")> _
    Public Property UniteX() As UniteMesure
        Get
            Return _UniteX.Entity
        End Get
        Set(value As UniteMesure)
            ' A non-null unit writes its key straight into the field, bypassing the
            ' Code_unite_mesure setter, so no change notification is raised. Setting Nothing
            ' clears the entity but keeps the old key.
            _UniteX.Entity = value
            If Not IsNothing(value) Then
                _Code_unite_mesure = value.Code_unite_mesure
            End If
        End Set
    End Property
    <Column(Storage:="_Statut")> _
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property
    Public Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(value As Etat)
            _etat = value
        End Set
    End Property


#End Region

#Region "Méthodes"

#Region "Méthodes publiques"


    ''' <summary>
    ''' Copies every public writable property of origin onto this instance through reflection, so
    ''' setters and their notifications run. A property whose get or set throws is skipped and keeps
    ''' its current value. Read-only NomTraduction is not copied, so the cached translation stays as
    ''' it was.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As CritereElevage)
        If Not IsNothing(origin) Then

            Dim properties As PropertyInfo() = origin.GetType().GetProperties()

            For Each p In properties
                Try
                    If p.CanWrite Then
                        p.SetValue(Me, p.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception
                    Continue For
                End Try

            Next
        End If
    End Sub
    ''' <summary>
    ''' Compares key, Nom, NB_decimales, UniteX and Code_unite_mesure, stopping at the first
    ''' difference. Ordre_affichage, Statut, CodeProduction and Etat are ignored. obj must not be
    ''' Nothing.
    ''' </summary>
    Public Function EstEgal(ByRef obj As CritereElevage)
        If obj.Code_critere_elevage <> Code_critere_elevage Then
            EstEgal = False
        ElseIf obj.Nom <> Nom Then
            EstEgal = False
        ElseIf Not FunctionsApplication.IsEquals(NB_decimales, obj.NB_decimales) Then
            EstEgal = False
        ElseIf Not FunctionsApplication.IsEquals(UniteX, obj.UniteX) Then
            EstEgal = False
        ElseIf obj.Code_unite_mesure <> Code_unite_mesure Then
            EstEgal = False
        Else
            EstEgal = True
        End If
    End Function
    Public Sub SetCodeCritere()

        Code_critere_elevage = GestionDonnees.NewCode("CRITERE_ELEVAGE")

    End Sub
    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean

        ' Writes the normalised name back to Nom, so the object is changed even when validation
        ' then fails.
        Nom = Trim(UCase(TraitementChaines.SansAccents(Nom)))
        If Len(Nom) = 0 Then
            StandardMessages.AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "de critère élevage correct")

            Valider = False
            Exit Function
        End If


        ' When editing, the name may match the row's own code. For example, editing code 12 passes
        ' if the name maps to 12 and fails if it maps to 15. When creating, any existing match is
        ' a duplicate.
        If modification Then
            Dim code As String = GestionDonnees.RenvoieCode(Nom, "CRITERE_ELEVAGE")
            If code <> "" And code <> Code_critere_elevage.ToString Then
                StandardMessages.AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "") 

                Valider = False
                Exit Function
            End If
        Else
            If GestionDonnees.RenvoieCode(Nom, "CRITERE_ELEVAGE") <> "" Then
                StandardMessages.AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "") 
                Valider = False
                Exit Function
            End If

        End If

        ' Rejects both 0 and Nothing: when the code is Nothing, "= 0" yields Nothing, and Nothing
        ' Or True evaluates to True.
        If Code_unite_mesure = 0 Or IsNothing(Code_unite_mesure) Then

            StandardMessages.AfficherMessageErreur(Declarations.TypeMessage.ERREUR_SELECTION, "l'unité de mesure")

            Valider = False
            Exit Function
        End If

        Valider = True

    End Function


    ''' <summary>
    ''' Exposes the primary key to the CritereCommun base.
    ''' </summary>
    Public Overrides Function GetCode() As Integer

        Return Code_critere_elevage
    End Function
#End Region

#Region "Méthodes friend"
    Friend Function GetCritereCommun() As CritereCommunEleveur

        Dim unite As String = ""

        ' A Nothing code makes this test Nothing, treated as False, so the unit name stays empty.
        ' A non-zero code needs UniteX to resolve to an entity.
        If Code_unite_mesure <> 0 Then
            unite = UniteX.NomTraduction
        End If


        ' EstTextBox is always the negation of EstComboBox, and EstCheckBox is always False, so
        ' exactly one control flag is set.
        Dim result As New CritereCommunEleveur With {.Code_critere = Code_critere_elevage, _
                                                     .NomTraduction = NomTraduction, _
                                                     .NomUniteMesure = unite, _
                                                     .Type_critere = Declarations.TypeCritere.CritereElevage, _
                                                     .EstCheckBox = IsCheckbox(), _
                                                     .EstTextBox = IsTextbox(), _
                                                     .EstComboBox = IsCombobox(), _
                                                     .IsEnabled = IsEnabled(), _
                                                     .ListeValeurs = RenvoieListeValeurs()}

        Return result
    End Function

    ''' <summary>
    ''' Disabled only for codes in RenvoieListeCriteresPasDispo, which currently holds just THI.
    ''' </summary>
    Private Function IsEnabled() As Boolean
        Dim listeCriteresPasDispo As List(Of [Declarations].CodesCriteresElevage) = RenvoieListeCriteresPasDispo()
        ' A code outside the enum still converts; it simply fails Contains, so the criterion stays
        ' enabled.
        If listeCriteresPasDispo.Contains(CType(Me.Code_critere_elevage, [Declarations].CodesCriteresElevage)) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsCombobox() As Boolean

        Dim listeCriteresCombobox As List(Of Declarations.CodesCriteresElevage) = RenvoieListeCriteresCombobox()

        If listeCriteresCombobox.Contains(CType(Me.Code_critere_elevage, [Declarations].CodesCriteresElevage)) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Uses the same combobox list as IsCombobox, so the two results always differ.
    ''' </summary>
    Private Function IsTextbox() As Boolean

        Dim listeCriteresCombobox As List(Of Declarations.CodesCriteresElevage) = RenvoieListeCriteresCombobox()

        If listeCriteresCombobox.Contains(CType(Me.Code_critere_elevage, [Declarations].CodesCriteresElevage)) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Shadows hides any base member of the same name; this version always returns False.
    ''' </summary>
    Private Shadows Function IsCheckbox() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Each of these five codes has a matching value list in RenvoieListeValeurs; a code added here
    ''' without one gets an empty combobox.
    ''' </summary>
    Private Function RenvoieListeCriteresCombobox() As List(Of Declarations.CodesCriteresElevage)
        Return New List(Of [Declarations].CodesCriteresElevage) From {[Declarations].CodesCriteresElevage.EffetGpH, _
                            [Declarations].CodesCriteresElevage.Parcours, _
                            [Declarations].CodesCriteresElevage.NEC, _
                            [Declarations].CodesCriteresElevage.NECMB, _
                            [Declarations].CodesCriteresElevage.EffetAdaptation}
    End Function

    ''' <summary>
    ''' Returns the translated choices for combobox criteria. NEC and NECMB get three levels,
    ''' Parcours and EffetAdaptation three situations, and EffetGpH two answers. Every other code,
    ''' including text-box criteria, gets an empty list.
    ''' </summary>
    Private Function RenvoieListeValeurs() As List(Of String)
        Select Case Me.Code_critere_elevage
            Case [Declarations].CodesCriteresElevage.NEC, [Declarations].CodesCriteresElevage.NECMB
                Return New List(Of String) From {TraitementChaines.Traduire("Basse"), TraitementChaines.Traduire("Normale"), TraitementChaines.Traduire("Elevée")}
            Case [Declarations].CodesCriteresElevage.Parcours
                Return New List(Of String) From {TraitementChaines.Traduire("Pas de parcours"), TraitementChaines.Traduire("Parcours facile"), TraitementChaines.Traduire("Parcours vallonné")}
            Case [Declarations].CodesCriteresElevage.EffetGpH
                Return New List(Of String) From {TraitementChaines.Traduire("Non"), TraitementChaines.Traduire("Oui")}
            Case [Declarations].CodesCriteresElevage.EffetAdaptation
                Return New List(Of String) From {TraitementChaines.Traduire("Situation standard"), TraitementChaines.Traduire("Situation intermédiaire"), TraitementChaines.Traduire("Situation à risque")}
            Case Else
        End Select

        Return New List(Of String)
    End Function

    Private Function RenvoieListeCriteresPasDispo() As List(Of Declarations.CodesCriteresElevage)
        Return New List(Of [Declarations].CodesCriteresElevage) From {[Declarations].CodesCriteresElevage.THI}
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Codes of the breeding criteria the reference values screen shows its own way, read from
    ''' CRITERE_ELEVAGE by their names (see EstMemeNom); -1, which no criterion has, when the base
    ''' holds no such criterion.
    ''' </summary>
    Public Shared ReadOnly Property GetCriteresElevageIdByTypeCribleTourteauQualitativeLisier As Integer
        Get
            ' Each of these properties queries the database on every read; nothing is cached.
            Return CodeParNom("CribleTourteauQualitativeLisier")
        End Get
    End Property

    Public Shared ReadOnly Property GetCriteresElevageIdByTypeMaterielComplementation As Integer
        Get
            Return CodeParNom("MaterielComplementation")
        End Get
    End Property

    Public Shared ReadOnly Property GetCriteresElevageIdByTypeMateriauAbreuvoirs As Integer
        Get
            Return CodeParNom("MateriauAbreuvoirs")
        End Get
    End Property

    Public Shared ReadOnly Property GetCriteresElevageIdByTypeModeAccessEau As Integer
        Get
            Return CodeParNom("ModeAccessEau")
        End Get
    End Property

    Public Shared ReadOnly Property GetCriteresElevageIdByTypeEtatGeneralTroupe As Integer
        Get
            Return CodeParNom("EtatGeneralTroupe")
        End Get
    End Property

    Public Shared ReadOnly Property GetCriteresElevageIdByTypeConfiguration As Integer
        Get
            Return CodeParNom("Configuration")
        End Get
    End Property

    Public Shared ReadOnly Property GetCriteresElevageIdByTypePatteUtilise As Integer
        Get
            Return CodeParNom("PatteUtilise")
        End Get
    End Property

    Private Shared Function CodeParNom(ByVal nom As String) As Integer
        ' AsEnumerable loads every CRITERE_ELEVAGE row and applies EstMemeNom in memory. If
        ' several rows match, the first in enumeration order wins.
        Dim critere = db.CritereElevage.AsEnumerable().FirstOrDefault(Function(c) EstMemeNom(c.Nom, nom))
        Return If(IsNothing(critere), -1, critere.Code_critere_elevage)
    End Function

End Class
