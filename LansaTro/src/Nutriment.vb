''' <summary>
''' Maps the NUTRIMENT table.
''' </summary>
<Table(Name:="NUTRIMENT")>
Public Class Nutriment
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_nutriment As Integer

    ''' <summary>
    ''' The primary key. EstEgal compares it too, so two nutrients with the same data but different
    ''' codes are not equal.
    ''' </summary>
    <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)>
    Public Property Code_nutriment() As Integer
        Get
            Return _Code_nutriment
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_nutriment, value) Then
                _Code_nutriment = value
                OnPropertyChanged("Code_nutriment")
            End If
        End Set
    End Property

    Private _Nom As String

    <Column(Storage:="_Nom")>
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

    Private _Abbreviation As String

    <Column(Storage:="_Abbreviation")>
    Public Property Abbreviation() As String
        Get
            Return _Abbreviation
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Abbreviation, value) Then
                _Abbreviation = value
                OnPropertyChanged("Abbreviation")
            End If
        End Set
    End Property

    Private _Code_unite_mesure As Integer

    <Column(Storage:="_Code_unite_mesure")>
    Public Property Code_unite_mesure() As Integer
        Get
            Return _Code_unite_mesure
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_unite_mesure, value) Then
                _Code_unite_mesure = value
                OnPropertyChanged("Code_unite_mesure")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing when the nutrient has no organic form. SetDosageOrganique and NutrimentOrgX both
    ''' rest on this code.
    ''' </summary>
    Private _Code_nutriment_org_associe As Nullable(Of Integer)

    <Column(Storage:="_Code_nutriment_org_associe", CanBeNull:=True)>
    Public Property Code_nutriment_org_associe() As Nullable(Of Integer)
        Get
            Return _Code_nutriment_org_associe
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_nutriment_org_associe, value) Then
                _Code_nutriment_org_associe = value
                OnPropertyChanged("Code_nutriment_org_associe")
            End If
        End Set
    End Property

    ''' <summary>
    ''' May be set or empty independently of the associated code; nothing here checks that the two
    ''' go together.
    ''' </summary>
    Private _Coeff_nutriment_org_associe As Nullable(Of Single)

    <Column(Storage:="_Coeff_nutriment_org_associe", CanBeNull:=True)>
    Public Property Coeff_nutriment_org_associe() As Nullable(Of Single)
        Get
            Return _Coeff_nutriment_org_associe
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Coeff_nutriment_org_associe, value) Then
                _Coeff_nutriment_org_associe = value
                OnPropertyChanged("Coeff_nutriment_org_associe")
            End If
        End Set
    End Property

    Private _Ordre_affichage As Integer

    <Column(Storage:="_Ordre_affichage")>
    Public Property Ordre_affichage() As Integer
        Get
            Return _Ordre_affichage
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Ordre_affichage, value) Then
                _Ordre_affichage = value
                OnPropertyChanged("Ordre_affichage")
            End If
        End Set
    End Property

    Private _Oligo_element As Boolean

    <Column(Storage:="_Oligo_element")>
    Public Property Oligo_element() As Boolean
        Get
            Return _Oligo_element
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Oligo_element, value) Then
                _Oligo_element = value
                OnPropertyChanged("Oligo_element")
            End If
        End Set
    End Property

    Private _Affiche As Boolean

    <Column(Storage:="_Affiche")>
    Public Property Affiche() As Boolean
        Get
            Return _Affiche
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Affiche, value) Then
                _Affiche = value
                OnPropertyChanged("Affiche")
            End If
        End Set
    End Property

    Private _Etiquette As Boolean

    <Column(Storage:="_Etiquette")>
    Public Property Etiquette() As Boolean
        Get
            Return _Etiquette
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Etiquette, value) Then
                _Etiquette = value
                OnPropertyChanged("Etiquette")
            End If
        End Set
    End Property

    Private _Impose As Boolean

    <Column(Storage:="_Impose")>
    Public Property Impose() As Boolean
        Get
            Return _Impose
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Impose, value) Then
                _Impose = value
                OnPropertyChanged("Impose")
            End If
        End Set
    End Property

    Private _Melange_kg As Boolean

    <Column(Storage:="_Melange_kg")>
    Public Property Melange_kg() As Boolean
        Get
            Return _Melange_kg
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Melange_kg, value) Then
                _Melange_kg = value
                OnPropertyChanged("Melange_kg")
            End If
        End Set
    End Property

    Private _Obsolete As Nullable(Of Boolean)

    <Column(Storage:="_Obsolete", CanBeNull:=True)>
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

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the other setters, Statut raises no PropertyChanged.
            _Statut = value
        End Set
    End Property

    Private _Unite_mesureX As EntityRef(Of UniteMesure)

    ''' <summary>
    ''' OtherKey is left out, so LINQ to SQL matches Code_unite_mesure against UniteMesure's primary
    ''' key. The setter writes the backing field directly: the code follows the assigned unit
    ''' without a PropertyChanged event, and assigning Nothing leaves the code as it was.
    ''' </summary>
    <Association(Storage:="_Unite_mesureX", ThisKey:="Code_unite_mesure")>
    Public Property Unite_mesureX() As UniteMesure
        Get
            Return _Unite_mesureX.Entity
        End Get
        Set(ByVal value As UniteMesure)
            _Unite_mesureX.Entity = value
            If Not IsNothing(value) Then _Code_unite_mesure = value.Code_unite_mesure
        End Set
    End Property

    Private _NutrimentOrgX As EntityRef(Of Nutriment)

    ''' <summary>
    ''' Links one nutrient row to another in the same table through Code_nutriment_org_associe. As
    ''' with the unit, assigning Nothing keeps the stored code, so clearing the link means setting
    ''' Code_nutriment_org_associe to Nothing.
    ''' </summary>
    <Association(Storage:="_NutrimentOrgX", ThisKey:="Code_nutriment_org_associe", OtherKey:="Code_nutriment")>
    Public Property NutrimentOrgX() As Nutriment
        Get
            Return _NutrimentOrgX.Entity
        End Get
        Set(ByVal value As Nutriment)
            _NutrimentOrgX.Entity = value
            If Not IsNothing(value) Then _Code_nutriment_org_associe = value.Code_nutriment
        End Set
    End Property

    ''' <summary>
    ''' From here to ParametreNutriment, the properties carry no Column attribute. LINQ to SQL
    ''' neither loads nor saves them and EstEgal ignores them, though CopyFrom and CloneObjectOnly
    ''' carry them over.
    ''' </summary>
    Public Property Valeur As Nullable(Of Single)

    Public Property Ms As Nullable(Of Boolean)

    Public Property Gere_par As String

    Public Property ValeurSource As Nullable(Of Single)

    Public Property ValeurDestination As Nullable(Of Single)

    Public Property MsSource As Nullable(Of Boolean)

    Public Property MsDestination As Nullable(Of Boolean)

    Public Property Couleur As Integer

    Public Property CouleurValeur As Integer

    Public Property CouleurDestination As Integer

    Public Property ListeCategories As List(Of Categorie)

    Public Property ListeDosageOrganique As List(Of Nutriment)

    Public Property ListeUnites As List(Of UniteMesure)

    Public Property ParametreNutriment As ParametresNutriment

    ''' <summary>
    ''' A mapped column even though it stands among the unmapped properties, so it takes part in
    ''' EstEgal and is saved with the row.
    ''' </summary>
    Private _Code_application_jalvelio As Integer

    <Column(Storage:="_Code_application_jalvelio")>
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filled by InitNomaffichage. As plain settable properties, they can be edited without
    ''' touching NomTraduction or the stored columns.
    ''' </summary>
    Public Property NomAffichage As String

    Public Property AbbreviationAffichage As String

    ''' <summary>
    ''' Copies every public writable property of origin, mapped or not, so list properties and
    ''' associated rows end up shared rather than duplicated. A property whose copy throws is
    ''' skipped silently and the others still copy. Read-only members such as NomTraduction and
    ''' CodeNutriment are passed over, and the private translation cache keeps this nutrient's
    ''' value.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Nutriment)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when every mapped column of obj holds the same value as this row.
    ''' </summary>
    Public Function EstEgal(ByRef obj As Nutriment) As Boolean
        If IsNothing(obj) Then Return False
        For Each prp As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Only ColumnAttribute properties count, Statut and Code_application_jalvelio
            ' included. Equals on the boxed values treats two Nothing values as equal.
            If prp.IsDefined(GetType(ColumnAttribute), True) AndAlso Not Equals(prp.GetValue(obj, Nothing), prp.GetValue(Me, Nothing)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Nom is trimmed in place first; then an empty name, or one RenvoieCode finds under another
    ''' code, fails. Example: editing nutrient 12 under its own name gives codeExistant "12", which
    ''' is accepted only when modification is True.
    ''' </summary>
    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        Nom = Trim(Nom)
        If Len(Nom) = 0 Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_CHAMP_VIDE, "")
            Return False
        End If
        Dim codeExistant As String = RenvoieCode(Nom, "NUTRIMENT")
        If codeExistant <> "" And Not (modification And codeExistant = Code_nutriment.ToString) Then
            AfficherMessageErreur(Declarations.TypeMessage.ERREUR_DOUBLON, "")
            Return False
        End If
        Return True
    End Function

    ''' <summary>A regional edit saves only ParametreNutriment, so that is what it needs.</summary>
    Public Function ValiderRegional() As Boolean
        Return Not IsNothing(ParametreNutriment)
    End Function

    ''' <summary>True when the nutrient is also dosed through an organic form (Code_nutriment_org_associe).</summary>
    Public Property DosageOrganique As Boolean

    Public Sub SetDosageOrganique()
        ' Not kept in step automatically: changing Code_nutriment_org_associe later leaves
        ' DosageOrganique unchanged until this is called again.
        DosageOrganique = Code_nutriment_org_associe.HasValue
    End Sub

    Public Sub SetCodeNutriment()
        ' The key is whatever NewCode returns for the NUTRIMENT table. The setter announces it
        ' like any other change.
        Code_nutriment = NewCode("NUTRIMENT")
    End Sub

    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' Looked up once with "NUTRIMENT", the upper-cased class name, and then cached. An
            ' empty result is retried on the next read, and a later change of Code_nutriment keeps
            ' the cached name.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_nutriment, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property
    ''' <summary>
    ''' Read-only, so CopyFrom passes over it while Code_nutriment itself is copied.
    ''' </summary>
    Public ReadOnly Property CodeNutriment As Integer
        Get
            Return Code_nutriment
        End Get
    End Property

    ''' <summary>
    ''' Fills the editable display texts with the translated name and abbreviation.
    ''' </summary>
    Public Sub InitNomaffichage()
        NomAffichage = NomTraduction
        ' NomAffichage goes through the cached translation, while the abbreviation is looked up
        ' anew on every call.
        AbbreviationAffichage = RenvoieNom(Code_nutriment, "NUTRIMENT", , , , , , , "ABBREVIATION")
    End Sub

    ''' <summary>
    ''' A shallow copy: lists and associated rows are shared with this nutrient.
    ''' </summary>
    Public Function CloneObjectOnly() As Nutriment
        ' MemberwiseClone also copies the PropertyChanged delegate, so handlers attached to this
        ' nutrient are called by the clone's setters as well. The translation cache and the
        ' association references come along as they are.
        Return DirectCast(Me.MemberwiseClone(), Nutriment)
    End Function

End Class
