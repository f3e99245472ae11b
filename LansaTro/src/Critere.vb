' Maps rows of the CRITERE table to LINQ to SQL entities. Most setters raise OnPropertyChanged
' only when the value actually changes. The displayed name depends on the criterion code plus a
' ration type code and a production code, which callers push in through SetCodeTypeRation and
' SetCodeProduction before reading NomTraduction. Valider normalises the name, then checks it for
' emptiness, for duplicates in CRITERE and for a chosen unit of measure. GetCritereCommun packs
' the entity into a CritereCommunEleveur for display and picks a combo box or a text box from the
' criterion code.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="CRITERE")> _
Public Class Critere
    Inherits CritereCommun
    Private _Code_critere As Integer
    Private _Ordre_affichage As Integer
    Private _Nom As String

    ''' <summary>
    ''' Both codes start at 0, which matches no special case in NomTraduction, so until they are set
    ''' the name comes from the generic lookup.
    ''' </summary>
    Private _codeTypeRation As Integer = 0
    Private _codeProduction As Integer = 0
    Private _NomTraduction As String = ""

    Private _Code_unite_mesure As Nullable(Of Integer)
    Private _NB_decimales As Nullable(Of Integer)
    Private _Statut As Nullable(Of Byte)
    ''' <summary>
    ''' Holds the related UniteMesure for the association below, which is keyed on
    ''' Code_unite_mesure.
    ''' </summary>
    Private _UniteX As EntityRef(Of UniteMesure)

    Private _etat As New Etat

    <Column(Storage:="_Code_critere", _
        IsPrimaryKey:=True)> _
    Public Property Code_critere() As Integer
        Get
            Return Me._Code_critere
        End Get
        Set(ByVal value As Integer)
            ' The equality check keeps repeated assignments of the same value from raising change
            ' notifications; the other notifying setters follow the same pattern.
            If (Not (FunctionsApplication.IsEquals(Me._Code_critere, value))) Then
                Me._Code_critere = value
                Me.OnPropertyChanged("Code_critere")
            End If
        End Set
    End Property

    <Column(Storage:="_Ordre_affichage", CanBeNull:=False)> _
    Public Property Ordre_affichage() As Integer
        Get
            Return Me._Ordre_affichage
        End Get
        Set(ByVal value As Integer)
            If (Not (FunctionsApplication.IsEquals(Me._Ordre_affichage, value))) Then
                Me._Ordre_affichage = value
                Me.OnPropertyChanged("Ordre_affichage")
            End If
        End Set
    End Property

    <Column(Storage:="_Nom", CanBeNull:=False)> _
    Public Overrides Property Nom() As String
        Get
            Return Me._Nom
        End Get
        Set(ByVal value As String)
            If (Not (FunctionsApplication.IsEquals(Me._Nom, value))) Then
                Me._Nom = value
                Me.OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Public Sub SetCodeTypeRation(codeTypeRation As Integer)
        _codeTypeRation = codeTypeRation
    End Sub

    Public Sub SetCodeProduction(codeProduction As Integer)
        _codeProduction = codeProduction
    End Sub
    Public Overrides ReadOnly Property NomTraduction As String
        Get
            ' The name is recomputed on every read. Code 2 with ration type 2 or 3 gives the
            ' translated "PL MOY TROUPEAU", and code 7 with production 31 gives "GMQ Vache". Any
            ' other combination is looked up by code and by the upper-cased type name, here
            ' "CRITERE".
            If Code_critere = 2 And (_codeTypeRation = 2 Or _codeTypeRation = 3) Then
                _NomTraduction = TraitementChaines.Traduire("PL MOY TROUPEAU")
            ElseIf Code_critere = 7 And _codeProduction = 31 Then
                _NomTraduction = TraitementChaines.Traduire("GMQ Vache")
            Else
                _NomTraduction = GestionDonnees.RenvoieNom(Code_critere, UCase(Me.GetType.Name))
            End If

            Return _NomTraduction
        End Get
    End Property

    <Column(Storage:="_Code_unite_mesure")> _
    Public Property Code_unite_mesure() As System.Nullable(Of Integer)
        Get
            Return Me._Code_unite_mesure
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Not (FunctionsApplication.IsEquals(Me._Code_unite_mesure, value))) Then
                Me._Code_unite_mesure = value
                Me.OnPropertyChanged("Code_unite_mesure")
            End If
        End Set
    End Property

    <Column(Storage:="_NB_decimales")> _
    Public Property NB_decimales() As System.Nullable(Of Integer)
        Get
            Return Me._NB_decimales
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If (Not (FunctionsApplication.IsEquals(Me._NB_decimales, value))) Then
                Me._NB_decimales = value
                Me.OnPropertyChanged("NB_decimales")
            End If
        End Set
    End Property

    <Column(Storage:="_Statut")> _
    Public Property Statut() As System.Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As System.Nullable(Of Byte))
            ' Unlike the other mapped properties, this setter assigns directly and raises no
            ' change notification.
            Me._Statut = value
        End Set
    End Property

    <Association(Storage:="_UniteX", ThisKey:="Code_unite_mesure")> _
    Public Property UniteX() As UniteMesure
        Get
            Return Me._UniteX.Entity
        End Get
        Set(ByVal value As UniteMesure)
            ' The unit's code is written to the backing field, not through Code_unite_mesure, so
            ' no notification fires for that property. Assigning Nothing clears the entity but
            ' leaves the previous code in place.
            Me._UniteX.Entity = value
            If Not IsNothing(value) Then
                Me._Code_unite_mesure = value.Code_unite_mesure
            End If
        End Set
    End Property

    Public Property Etat() As Etat
        Get
            Return Me._etat
        End Get
        Set(ByVal value As Etat)
            Me._etat = value
        End Set
    End Property

    ''' <summary>
    ''' Assigns each writable public property of origin's runtime type onto this instance by
    ''' reflection, including UniteX and Etat. A property that throws is skipped and the loop
    ''' continues. A Nothing origin leaves this instance unchanged.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Critere)
        If Not IsNothing(origin) Then
            Dim properties() As System.Reflection.PropertyInfo
            properties = origin.GetType().GetProperties()
            Dim prop As System.Reflection.PropertyInfo

            For Each prop In properties
                Try
                    If prop.CanWrite Then
                        prop.SetValue(Me, prop.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception

                End Try
            Next

        End If

    End Sub

    ''' <summary>
    ''' Compares code, name, decimals, unit entity and unit code; Statut and Etat take no part in
    ''' the result.
    ''' </summary>
    Public Function EstEgal(ByRef obj As Critere)
        If obj.Code_critere <> Me.Code_critere Then Return False
        If obj.Nom <> Me.Nom Then Return False
        If Not FunctionsApplication.IsEquals(Me.NB_decimales, obj.NB_decimales) Then Return False
        If Not FunctionsApplication.IsEquals(Me.UniteX, obj.UniteX) Then Return False
        ' If either code is Nothing, the lifted <> yields Nothing, which If treats as false, so
        ' this check does not return False in that case.
        If obj.Code_unite_mesure <> Me.Code_unite_mesure Then Return False

        Return True
    End Function

    Public Sub SetCodeCritere()
        ' Takes the next code that GestionDonnees issues for the CRITERE table and goes through
        ' the notifying setter.
        Me.Code_critere = GestionDonnees.NewCode("CRITERE")
    End Sub
    Public Function Valider(Optional modification As Boolean = False) As Boolean
        ' The name is normalised and written back before any check, so even a rejected object
        ' keeps it: " été " becomes "ETE".
        Me.Nom = Trim(UCase(TraitementChaines.SansAccents(Me.Nom)))
        If Len(Me.Nom) = 0 Then
            StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de critère correct")
            Return False
        Else
            Dim code As String
            ' When modifying, a row with the same name is accepted only if its code is this
            ' criterion's own. When creating, any match counts as a duplicate. An empty code from
            ' RenvoieCode is treated as no match.
            If modification Then
                code = GestionDonnees.RenvoieCode(Me.Nom, "CRITERE")
                If code <> "" And code <> Me.Code_critere.ToString Then
                    StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON)
                    Return False
                End If
            Else
                If GestionDonnees.RenvoieCode(Me.Nom, "CRITERE") <> "" Then
                    StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON)
                    Return False
                End If
            End If
            ' A unit code of 0 and a missing unit are both rejected. With Nothing the first
            ' comparison yields Nothing, but the Or still evaluates to True.
            If Me.Code_unite_mesure = 0 Or IsNothing(Me.Code_unite_mesure) Then
                StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "l'unité de mesure")
                Return False
            End If
            Return True
        End If
    End Function

    Public Overrides Function ToString() As String
        Return "CRITERE:" & _Nom
    End Function


    Public Overrides Function GetCode() As Integer
        Return _Code_critere
    End Function

    Friend Function GetCritereCommun() As CritereCommunEleveur
        Dim nomUnite As String = ""
        ' When the unit code is Nothing the comparison is not true, so the unit name stays empty.
        ' When the code is non-zero, UniteX is read and must be loaded.
        If (Code_unite_mesure <> 0) Then
            nomUnite = UniteX.NomTraduction
        End If
        ' The display flags come from the helpers below: enabled always true, checkbox always
        ' false, and combo box and text box always opposite each other.
        Dim item As New CritereCommunEleveur With {
            .Code_critere = Code_critere,
            .NomTraduction = NomTraduction,
            .NomUniteMesure = nomUnite,
            .Type_critere = TypeCritere.Critere,
            .EstCheckBox = IsCheckbox(),
            .EstTextBox = IsTextbox(),
            .EstComboBox = IsCombobox(),
            .IsEnabled = IsEnabled(),
            .ListeValeurs = RenvoieListeValeurs()
            }

        Return item
    End Function

    Private Function IsEnabled() As Boolean
        Return True
    End Function

    Private Function IsCombobox() As Boolean
        ' Only CritereTypeRation is listed, so only that criterion displays as a combo box;
        ' IsTextbox returns the exact inverse.
        If RenvoieListeCriteresCombobox.Contains(CType(Code_critere, CodesCriteres)) Then
            Return True
        Else
            Return False
        End If

    End Function
    Private Function IsTextbox() As Boolean
        If RenvoieListeCriteresCombobox.Contains(CType(Code_critere, CodesCriteres)) Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Function IsCheckbox() As Boolean

        Return False
    End Function
    Private Function RenvoieListeCriteresCombobox() As List(Of CodesCriteres)
        Dim listeCodes As New List(Of CodesCriteres)
        listeCodes.Add(CodesCriteres.CritereTypeRation)
        Return listeCodes
    End Function

    ''' <summary>
    ''' Returns the same two translated entries for every criterion, whether or not it displays as a
    ''' combo box.
    ''' </summary>
    Private Function RenvoieListeValeurs() As List(Of String)
        Dim listeCodes As New List(Of String)
        listeCodes.Add(TraitementChaines.Traduire("Unique"))
        listeCodes.Add(TraitementChaines.Traduire("Bi phase"))
        Return listeCodes
    End Function

End Class
