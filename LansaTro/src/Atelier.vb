' Maps a workshop record to the ATELIER table for LINQ to SQL, with its key, species and logo
' codes, name, flags and status, plus links to its productions, species and logo. Race and
' indicator lists are kept in memory only and are not mapped to columns. Most setters raise a
' change notice only when IsEquals reports a different value. Valider cleans the name, rejects
' blanks and duplicates and requires a species before a record is accepted, and SetCodeAtelier
' draws a fresh key. CopyFrom and Clone make copies, EstEgal compares two instances field by
' field, and CompareTo orders them by code.
Imports LansaTro.GestionDonnees
Imports LansaTro.Declarations
Imports LansaTro.FunctionsApplication
Imports LansaTro.TraitementChaines
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Reflection

<Table(Name:="ATELIER")> _
Public Class Atelier : Inherits SelectableItem
    Implements IComparable(Of Atelier)

#Region "Champs de la table ATELIER"
    Private _Code_atelier As Integer

    <Column(IsPrimaryKey:=True, Storage:="_Code_atelier")> _
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_atelier, value) Then
                _Code_atelier = value
                ' The notice fires only on a real change, so assigning the same code twice raises
                ' nothing.
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property


    Private _Code_espece As Integer

    <Column(CanBeNull:=False, Storage:="_Code_espece")> _
    Public Property Code_espece() As Integer
        Get
            Return _Code_espece
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_espece, value) Then
                _Code_espece = value
                OnPropertyChanged("Code_espece")
            End If
        End Set
    End Property

    Private _Code_logo As Integer

    <Column(CanBeNull:=True, Storage:="_Code_logo")> _
    Public Property Code_logo() As Integer
        Get
            Return _Code_logo
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_logo, value) Then
                _Code_logo = value
                OnPropertyChanged("Code_logo")
            End If
        End Set
    End Property

    Private _Nom As String

    <Column(Storage:="_Nom")> _
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                ' Blanking the cached translation makes NomTraduction look the name up again after
                ' a rename.
                _NomTraduction = ""
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' A blank cache counts as not yet computed; the table key passed on is the upper-cased
            ' runtime type name, "ATELIER" for this class.
            If _NomTraduction = "" Then
                _NomTraduction = RenvoieNom(Code_atelier, UCase(Me.GetType().Name))
            End If
            Return _NomTraduction
        End Get
    End Property

    Private _Bilan_economique_manuel As Boolean

    <Column(CanBeNull:=True, Storage:="_Bilan_economique_manuel")> _
    Public Property Bilan_economique_manuel() As Boolean
        Get
            Return _Bilan_economique_manuel
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Bilan_economique_manuel, value) Then
                _Bilan_economique_manuel = value
                OnPropertyChanged("Bilan_economique_manuel")
            End If
        End Set
    End Property

    Private _Evremex As Nullable(Of Boolean)

    <Column(CanBeNull:=True, Storage:="_Evremex")> _
    Public Property Evremex() As Nullable(Of Boolean)
        Get
            Return _Evremex
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Evremex, value) Then
                _Evremex = value
                OnPropertyChanged("Evremex")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut")> _
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the other setters, this one stores the value with no equality check and no
            ' change notice.
            _Statut = value
        End Set
    End Property


#End Region

#Region "Association avec les autres tables"
    <Association(Storage:="_Productions", OtherKey:="Code_atelier")> _
    Public Property Productions() As EntitySet(Of Production)
        Get
            Return Me._Productions
        End Get
        Set(ByVal value As EntitySet(Of Production))
            ' Assign replaces the contents of the existing EntitySet rather than swapping the
            ' reference, so LINQ to SQL keeps tracking the same collection.
            Me._Productions.Assign(value)
        End Set
    End Property


    Private _Productions As New EntitySet(Of Production)

    <Association(ThisKey:="Code_espece", Storage:="_EspeceX")> _
    Public Property EspeceX() As Espece
        Get
            Return Me._EspeceX.Entity
        End Get
        Set(ByVal value As Espece)
            Me._EspeceX.Entity = value
            ' The foreign key is written to the backing field directly, so no change notice fires
            ' for Code_espece; assigning Nothing leaves the old code in place.
            If Not IsNothing(value) Then Me._Code_espece = Me._EspeceX.Entity.Code_espece
        End Set
    End Property

    Private _EspeceX As EntityRef(Of Espece)

    <Association(ThisKey:="Code_logo", Storage:="_LogoX")> _
    Public Property LogoX() As Logo
        Get
            Return Me._LogoX.Entity
        End Get
        Set(ByVal value As Logo)
            Me._LogoX.Entity = value
            ' As with the species, the logo code is copied into the backing field without a
            ' notice, and Nothing keeps the previous code.
            If Not IsNothing(value) Then Me._Code_logo = Me._LogoX.Entity.Code_logo
        End Set
    End Property

    Private _LogoX As EntityRef(Of Logo)

#End Region

    ''' <summary>
    ''' Races and indicators carry no Column or Association attribute, so they are not loaded or
    ''' saved with the row.
    ''' </summary>
    Private _ListeRaces As List(Of Race)
    Public Property ListeRaces() As List(Of Race)
        Get
            Return _ListeRaces
        End Get
        Set(ByVal value As List(Of Race))
            _ListeRaces = value
        End Set
    End Property

    Private _ListeIndicateurs As List(Of Indicateur)
    Public Property ListeIndicateurs() As List(Of Indicateur)
        Get
            Return _ListeIndicateurs
        End Get
        Set(ByVal value As List(Of Indicateur))
            _ListeIndicateurs = value
        End Set
    End Property

    Public Overrides ReadOnly Property Code As Integer
        Get
            ' Exposes the workshop key through the code that SelectableItem declares.
            Return Code_atelier
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        ' The name is rewritten in place, without accents, upper-cased and trimmed, even if
        ' validation then fails; "  éleveur " becomes "ELEVEUR".
        Nom = Trim(UCase(SansAccents(Nom)))
        If Len(Nom) = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "d'atelier correct")
            Return False
        Else
            If modification Then
                Dim codeExistant As String = RenvoieCode(Nom, "ATELIER")
                ' When editing, a match is a duplicate only if it belongs to another workshop:
                ' editing workshop 5, a lookup returning "5" passes, but "7" is rejected.
                If codeExistant <> "" And codeExistant <> Code_atelier.ToString Then
                    AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            Else
                ' For a new workshop, any existing code for the name is a duplicate.
                If RenvoieCode(Nom, "ATELIER") <> "" Then
                    AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            End If
            ' A missing logo defaults to 1, and this is kept even when the species check below
            ' fails.
            If Code_logo = 0 Then Me.Code_logo = 1
            If Code_espece = 0 Then
                MsgBox(Traduire("Vous devez sélectionner l'espèce !"))
                Return False
            End If
            Return True
        End If
    End Function

    Public Sub CopyFrom(ByRef origin As Atelier)
        If Not IsNothing(origin) Then
            For Each prp As PropertyInfo In origin.GetType.GetProperties
                Try
                    ' Each writable public property of the origin is copied by reflection, and a
                    ' failure on one property is swallowed so the rest still copy. Lists are
                    ' copied by reference, and an EntitySet goes through the setter's Assign.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Compares key, name, species and logo entities, logo code, manual-balance flag, race and
    ''' indicator lists, and status. Code_espece and Evremex are not compared.
    ''' </summary>
    Public Function EstEgal(ByRef obj As Atelier)
        ' Key and name are checked first, so most mismatches return before the entity and list
        ' comparisons.
        If Not obj.Code_atelier = Code_atelier Then
            Return False
        ElseIf Not obj.Nom = Nom Then
            Return False
        End If
        'Comparaison 2 à 2 des espèces
        If Not IsNothing(obj.EspeceX) Then
            ' Species are compared with Espece's Equals; both must be Nothing or both set and
            ' equal.
            If Not obj.EspeceX.Equals(Me.EspeceX) Then Return False
        Else
            If Not IsNothing(Me.EspeceX) Then
                Return False
            End If
        End If
        'Comparaison 2 à 2 des logos
        If Not IsNothing(obj.LogoX) Then
            If Not obj.LogoX.Equals(Me.LogoX) Then Return False
        Else
            If Not IsNothing(Me.LogoX) Then
                Return False
            End If
        End If
        ' Logo code is compared as well as the logo entity, since the setter can leave the two out
        ' of step.
        If Not obj.Code_logo = Code_logo Then
            Return False
        ElseIf Not obj.Bilan_economique_manuel = Bilan_economique_manuel Then
            Return False
        End If

        'Comparaison de la liste des races
        Dim itemFound As Boolean
        If Not IsNothing(obj.ListeRaces) Then
            If IsNothing(ListeRaces) Then Return False
            ' Lists of different length differ at once. At equal length, each code in obj's list
            ' must appear somewhere in this list, so order is ignored: obj [3,5] against this
            ' [5,3] passes.
            If Not ListeRaces.Count = obj.ListeRaces.Count Then
                Return False
            Else
                For i As Integer = 0 To ListeRaces.Count - 1
                    itemFound = False
                    For j As Integer = 0 To obj.ListeRaces.Count - 1
                        If obj.ListeRaces(i).Code_race = ListeRaces(j).Code_race Then
                            itemFound = True
                            Exit For
                        End If
                    Next
                    If Not itemFound Then Return False
                Next
            End If
        Else
            If Not IsNothing(ListeRaces) Then Return False
        End If
        'Comparaison de la liste des indicateurs
        If Not IsNothing(obj.ListeIndicateurs) Then
            If IsNothing(ListeIndicateurs) Then Return False
            If Not ListeIndicateurs.Count = obj.ListeIndicateurs.Count Then
                Return False
            Else
                For i As Integer = 0 To ListeIndicateurs.Count - 1
                    itemFound = False
                    For j As Integer = 0 To obj.ListeIndicateurs.Count - 1
                        If obj.ListeIndicateurs(i).Code_indicateur = ListeIndicateurs(j).Code_indicateur Then
                            itemFound = True
                            Exit For
                        End If
                    Next
                    If Not itemFound Then Return False
                Next
            End If
        Else
            If Not IsNothing(ListeIndicateurs) Then Return False
        End If
        ' Nullable.Equals treats two Nothing statuses as equal and Nothing against any value as
        ' different.
        If Not Nullable.Equals(Statut, obj.Statut) Then Return False
        Return True
    End Function

    Public Sub SetCodeAtelier()
        ' The setter is used rather than the field, so a new key raises a change notice.
        Code_atelier = NewCode("ATELIER")
    End Sub

    Public Overrides Function ToString() As String
        ' The backing field is read directly; in VB a Nothing name joins as an empty string,
        ' giving "ATELIER:".
        Return "ATELIER:" + _Nom
    End Function

    Public Overrides Function Clone() As Object
        ' MemberwiseClone is shallow, so the race and indicator lists and the productions set are
        ' shared with the original; only Etat gets its own copy through its Clone.
        Dim tmp As Atelier = Me.MemberwiseClone()
        tmp.Etat = Me.Etat.Clone
        Return tmp
    End Function


    ''' <summary>Workshops are compared by code alone, as the mineral bases are.</summary>
    Public Function CompareTo(other As Atelier) As Integer Implements IComparable(Of Atelier).CompareTo
        ' Ascending by code; two workshops with the same code rank equal even if EstEgal would
        ' report them as different.
        Return Code_atelier.CompareTo(other.Code_atelier)
    End Function

    ' Workshop codes EffetGpH names, with no value anywhere in the program: chosen after Broutards = 16.
    Public Const NEC As Integer = 17
    Public Const Ecorobuc As Integer = 18
    Public Const Porc As Integer = 19

End Class
