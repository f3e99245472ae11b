' Maps one row of EVREMEX_RECETTE for LINQ to SQL: a recipe keyed by recipe code, user and user
' region, carrying base, packaging, presentation, up to three mixes, factory, farmer and workshop
' codes. Association properties hold related entities in EntityRef fields, and setting a
' non-Nothing entity copies its code into the matching key column, so entity and code move
' together. The three mix entities feed RenvoieNomMix and RenvoieCodeFormule, which in turn drive
' RenvoiePrix and the formula code that Valider writes before a save. ChargerFromProduitRegional
' goes the other way, filling the base and mix codes from a regional product and its formula
' string.
Imports System.Reflection
Imports System.ComponentModel
Imports System.Data.Linq.Mapping
Imports LansaTro.ExtentionsMethods
Imports LansaTro.BaseRepository

Namespace Evremex.DAO

    ''' <summary>
    ''' The three columns marked IsPrimaryKey form a composite key, so a row is identified by recipe
    ''' code together with user and user region, not by the recipe code alone.
    ''' </summary>
    <Table(Name:="EVREMEX_RECETTE")>
    Public Class EvremexRecette
        Implements INotifyPropertyChanged
        Implements ICloneable

        ''' <summary>
        ''' Clone clears this event's handlers on the copy, so only handlers added to the copy
        ''' itself hear its changes.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler _
    Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The name passed must match the property name exactly, since binding uses it to decide
        ''' which value to read again.
        ''' </summary>
        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Raised on every assignment to Nom, even when the same text is set again, because Nom's
        ''' setter does no comparison.
        ''' </summary>
        Public Event NomEvremexChanged()

        Private Sub OnNomEvremexChanged()
            RaiseEvent NomEvremexChanged()
        End Sub


        ''' <summary>
        ''' Recipe part of the composite key; SetCodeRecette fills it from GestionDonnees.NewCode.
        ''' </summary>
        Dim _Code_evremex_recette As Integer
        <Column(Storage:="_Code_evremex_recette", IsPrimaryKey:=True)> Public Property Code_evremex_recette() As Integer
            Set(ByVal value As Integer)
                ' Assigning and notifying only when IsEquals reports a difference keeps
                ' PropertyChanged from firing when the same value is set again; every other mapped
                ' setter here follows the same pattern except Nom and Statut.
                If Not _Code_evremex_recette.IsEquals(value) Then
                    _Code_evremex_recette = value
                    OnPropertyChanged("Code_evremex_recette")
                End If
            End Set
            Get
                Return _Code_evremex_recette
            End Get
        End Property


        ''' <summary>
        ''' Also part of the EleveurX association key, together with Code_eleveur and
        ''' Code_region_user.
        ''' </summary>
        Dim _Code_user As Integer
        <Column(Storage:="_Code_user", IsPrimaryKey:=True)> Public Property Code_user() As Integer
            Set(ByVal value As Integer)
                If Not _Code_user.IsEquals(value) Then
                    _Code_user = value
                    OnPropertyChanged("Code_user")
                End If
            End Set
            Get
                Return _Code_user
            End Get
        End Property

        ''' <summary>
        ''' Region part of the composite key, and the third column of the EleveurX association key.
        ''' </summary>
        Dim _Code_region_user As Integer
        <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> Public Property Code_region_user() As Integer
            Set(ByVal value As Integer)
                If Not _Code_region_user.IsEquals(value) Then
                    _Code_region_user = value
                    OnPropertyChanged("Code_region_user")
                End If
            End Set
            Get
                Return _Code_region_user
            End Get
        End Property

        ''' <summary>
        ''' Nullable so that a NULL column loads as Nothing instead of failing.
        ''' </summary>
        Dim _Code_produit As Integer?
        <Column(Storage:="_Code_produit", IsPrimaryKey:=False, CanBeNull:=True)> Public Property Code_produit() As Integer?
            Set(ByVal value As Integer?)
                If Not _Code_produit.IsEquals(value) Then
                    _Code_produit = value
                    OnPropertyChanged("Code_produit")
                End If
            End Set
            Get
                Return _Code_produit
            End Get
        End Property

        ''' <summary>
        ''' Has no Column attribute, so LINQ to SQL neither loads nor saves it; the setter always
        ''' raises PropertyChanged and then NomEvremexChanged, in that order.
        ''' </summary>
        Dim _Nom As String
        Public Property Nom() As String
            Set(ByVal value As String)
                _Nom = value
                OnPropertyChanged("Nom")
                OnNomEvremexChanged()
            End Set
            Get
                Return _Nom
            End Get
        End Property

        ''' <summary>
        ''' One of the fields EstEgal compares; Nothing when the column is NULL.
        ''' </summary>
        Dim _Date_creation As DateTime?
        <Column(Storage:="_Date_creation", CanBeNull:=True)> Public Property Date_creation As DateTime?
            Set(ByVal value As DateTime?)
                If Not _Date_creation.IsEquals(value) Then
                    _Date_creation = value
                    OnPropertyChanged("Date_creation")
                End If
            End Set
            Get
                Return _Date_creation
            End Get
        End Property

        ''' <summary>
        ''' Second key column of the base, mix, presentation, packaging and factory associations, so
        ''' those entities resolve only when this code and their own code both match.
        ''' </summary>
        Dim _Code_application_jalvelio As Integer
        <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=False)>
        Public Property Code_application_jalvelio As Integer
            Set(ByVal value As Integer)
                If Not _Code_application_jalvelio.IsEquals(value) Then
                    _Code_application_jalvelio = value
                    OnPropertyChanged("Code_application_jalvelio")
                End If
            End Set
            Get
                Return _Code_application_jalvelio
            End Get
        End Property

        ''' <summary>
        ''' RenvoieNomMix turns this code into the leading letter of the mix name: 1 gives "A", 2
        ''' gives "B" and any other value gives "O".
        ''' </summary>
        Dim _Code_evremex_base As Integer
        <Column(Storage:="_Code_evremex_base")>
        Public Property Code_evremex_base As Integer
            Set(ByVal value As Integer)
                If Not _Code_evremex_base.IsEquals(value) Then
                    _Code_evremex_base = value
                    OnPropertyChanged("Code_evremex_base")
                End If
            End Set
            Get
                Return _Code_evremex_base
            End Get
        End Property

        Dim _Code_evremex_conditionnement As Integer
        <Column(Storage:="_Code_evremex_conditionnement")>
        Public Property Code_evremex_conditionnement As Integer
            Set(ByVal value As Integer)
                If Not _Code_evremex_conditionnement.IsEquals(value) Then
                    _Code_evremex_conditionnement = value
                    OnPropertyChanged("Code_evremex_conditionnement")
                End If
            End Set
            Get
                Return _Code_evremex_conditionnement
            End Get
        End Property

        Dim _Code_evremex_presentation As Integer
        <Column(Storage:="_Code_evremex_presentation")> Public Property Code_evremex_presentation As Integer
            Set(ByVal value As Integer)
                If Not _Code_evremex_presentation.IsEquals(value) Then
                    _Code_evremex_presentation = value
                    OnPropertyChanged("Code_evremex_presentation")
                End If
            End Set
            Get
                Return _Code_evremex_presentation
            End Get
        End Property

        ''' <summary>
        ''' Nothing means this mix slot is unused; ChargerFromProduitRegional stores Nothing when
        ''' the matching formula item is 0.
        ''' </summary>
        Dim _Code_evremex_mix_1 As Integer?
        <Column(Storage:="_Code_evremex_mix_1", CanBeNull:=True)> Public Property Code_evremex_mix_1 As Integer?
            Set(ByVal value As Integer?)
                If Not _Code_evremex_mix_1.IsEquals(value) Then
                    _Code_evremex_mix_1 = value
                    OnPropertyChanged("Code_evremex_mix_1")
                End If
            End Set
            Get
                Return _Code_evremex_mix_1
            End Get
        End Property

        Dim _Code_evremex_mix_2 As Integer?
        <Column(Storage:="_Code_evremex_mix_2", CanBeNull:=True)> Public Property Code_evremex_mix_2 As Integer?
            Set(ByVal value As Integer?)
                If Not _Code_evremex_mix_2.IsEquals(value) Then
                    _Code_evremex_mix_2 = value
                    OnPropertyChanged("Code_evremex_mix_2")
                End If
            End Set
            Get
                Return _Code_evremex_mix_2
            End Get
        End Property

        Dim _Code_evremex_mix_3 As Integer?
        <Column(Storage:="_Code_evremex_mix_3", CanBeNull:=True)> Public Property Code_evremex_mix_3 As Integer?
            Set(ByVal value As Integer?)
                If Not _Code_evremex_mix_3.IsEquals(value) Then
                    _Code_evremex_mix_3 = value
                    OnPropertyChanged("Code_evremex_mix_3")
                End If
            End Set
            Get
                Return _Code_evremex_mix_3
            End Get
        End Property

        ''' <summary>
        ''' Valider overwrites it with RenvoieCodeFormule once all checks pass.
        ''' </summary>
        Dim _Code_evremex_formule As Integer
        <Column(Storage:="_Code_evremex_formule", IsPrimaryKey:=False, CanBeNull:=False)>
        Public Property Code_evremex_formule As Integer
            Set(ByVal value As Integer)
                If Not _Code_evremex_formule.IsEquals(value) Then
                    _Code_evremex_formule = value
                    OnPropertyChanged("Code_evremex_formule")
                End If
            End Set
            Get
                Return _Code_evremex_formule
            End Get
        End Property

        ''' <summary>
        ''' The setter stores the value without a comparison and without raising PropertyChanged, so
        ''' bound views are not told when it changes.
        ''' </summary>
        Dim _Statut As Byte?
        <Column(Storage:="_Statut")> Public Property Statut() As Byte?
            Set(ByVal value As Byte?)
                _Statut = value
            End Set
            Get
                Return _Statut
            End Get
        End Property




        ''' <summary>
        ''' Builds the name as the base letter followed by the name RenvoieNomFormule gives for the
        ''' three mix entities, then strips every hyphen. For example, with Code_evremex_base = 2
        ''' and a formula name of "12-4", the steps give "B", then "B12-4", then "B124". Any other
        ''' base code yields a leading "O".
        ''' </summary>
        Public Function RenvoieNomMix() As String
            ' Writes the current method to the log on every call.
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
            Dim nom As String = ""

            'determination du nom de base
            If Not IsNothing(Code_evremex_base) Then
                If Code_evremex_base = 1 Then
                    nom = "A"
                ElseIf Code_evremex_base = 2 Then
                    nom = "B"
                Else
                    nom = "O"
                End If
            End If

            ' Reads the loaded mix entities rather than the mix codes, so the name follows
            ' EvremexMix1X to EvremexMix3X.
            nom &= EvremexFormuleViewModel.RenvoieNomFormule(EvremexMix1X, EvremexMix2X, EvremexMix3X)

            ' Replace removes every hyphen, so the separators in the formula name do not appear in
            ' the returned name.
            nom = Replace(nom, "-", "")

            Return nom

        End Function

        ''' <summary>
        ''' This is a shallow copy. The clone starts with no event handlers, so handlers
        ''' subscribed to the original do not receive the clone's change events.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' MemberwiseClone copies every field value, including the hidden delegate fields
            ' Visual Basic generates for each event.
            Dim copie As EvremexRecette = CType(Me.MemberwiseClone(), EvremexRecette)
            ' Visual Basic stores an event's handlers in a hidden field named after the event plus
            ' "Event"; clearing these two on the copy is what detaches the original's subscribers.
            copie.PropertyChangedEvent = Nothing
            copie.NomEvremexChangedEvent = Nothing
            Return copie
        End Function

        ''' <summary>
        ''' Copies through reflection every writable public property of origin's runtime type onto
        ''' Me via its setter, so notifying setters raise their events for the values that change.
        ''' Association properties are copied too, and their setters rewrite the matching codes, so
        ''' the result depends on the order GetProperties returns. Reference values such as
        ''' ListeNutriments are assigned, so both objects then share the same list. Any exception
        ''' from a single property is caught and ignored so the rest still copy. When origin is
        ''' Nothing, nothing happens.
        ''' </summary>
        Public Sub CopyFrom(ByRef origin As EvremexRecette)
            If Not IsNothing(origin) Then
                Dim props() As System.Reflection.PropertyInfo = origin.GetType().GetProperties()
                For Each prop As System.Reflection.PropertyInfo In props
                    Try
                        If (prop.CanWrite) Then
                            prop.SetValue(Me, prop.GetValue(origin, Nothing), Nothing)
                        End If
                    Catch ex As Exception

                    End Try

                Next
            End If
        End Sub

        ''' <summary>
        ''' Compares the keys, base, packaging, presentation, mix codes and creation date only. Nom,
        ''' Code_produit, Code_application_jalvelio, Code_evremex_formule and Statut are ignored.
        ''' obj must not be Nothing.
        ''' </summary>
        Public Function EstEgal(ByRef obj As EvremexRecette) As Boolean
            ' Each check returns False at the first mismatch; the comparison runs key columns
            ' first, then the codes, then the date.
            If Not obj.Code_user.IsEquals(Code_user) Then Return False
            If Not obj.Code_evremex_recette.IsEquals(Code_evremex_recette) Then Return False
            If Not obj.Code_region_user.IsEquals(Code_region_user) Then Return False
            If Not obj.Code_evremex_base.IsEquals(Code_evremex_base) Then Return False
            If Not obj.Code_evremex_conditionnement.IsEquals(Code_evremex_conditionnement) Then Return False
            If Not obj.Code_evremex_presentation.IsEquals(Code_evremex_presentation) Then Return False
            If Not obj.Code_evremex_mix_1.IsEquals(Code_evremex_mix_1) Then Return False
            If Not obj.Code_evremex_mix_2.IsEquals(Code_evremex_mix_2) Then Return False
            If Not obj.Code_evremex_mix_3.IsEquals(Code_evremex_mix_3) Then Return False
            If Not obj.Date_creation.IsEquals(Date_creation) Then Return False

            Return True
        End Function

        ''' <summary>
        ''' The code comes from GestionDonnees.NewCode, keyed by the table name EVREMEX_RECETTE.
        ''' </summary>
        Public Sub SetCodeRecette()
            Code_evremex_recette = GestionDonnees.NewCode("EVREMEX_RECETTE")
        End Sub

        ''' <summary>
        ''' Reads produitRegional.Code_evremex_base.Value, which throws InvalidOperationException
        ''' when that nullable code is Nothing. It then scans the whole formula list for the first
        ''' entry whose code matches the product's formula code. When no entry matches, the three
        ''' mix codes keep their previous values and only the base is set.
        ''' </summary>
        Public Sub ChargerFromProduitRegional(produitRegional As ProduitRegional)
            Code_evremex_base = produitRegional.Code_evremex_base.Value

            ' The full formula list is loaded on each call before it is searched.
            Dim listFormules As List(Of EvremexFormule) = LansaTro.BaseRepository.EvremexFormulesRepositiry.ChargerListeFormules
            Dim formule As EvremexFormule = Nothing
            For Each _formule As EvremexFormule In listFormules
                If _formule.Code_evremex_formule = produitRegional.Code_evremex_formule Then
                    formule = _formule
                    Exit For
                End If
            Next

            If Not IsNothing(formule) Then
                ' The items are strings; the comparisons with 0 and the assignments to Integer?
                ' convert them to numbers, so a non-numeric item throws InvalidCastException. A
                ' formula with fewer than three items raises IndexOutOfRangeException when a
                ' missing index is read.
                Dim items() As String = Split(formule.Formule, "-")
                ' An item of 0 clears that mix. For example, "3-0-5" sets mix 1 to 3 and mix 3
                ' to 5, and mix 2 is cleared.
                If items(0) <> 0 Then
                    Code_evremex_mix_1 = items(0)
                Else
                    Code_evremex_mix_1 = Nothing
                End If
                If items(1) <> 0 Then
                    Code_evremex_mix_2 = items(1)
                Else
                    Code_evremex_mix_2 = Nothing
                End If
                If items(2) <> 0 Then
                    Code_evremex_mix_3 = items(2)
                Else
                    Code_evremex_mix_3 = Nothing
                End If
            End If
            Code_evremex_base = produitRegional.Code_evremex_base.Value

        End Sub

        ''' <summary>
        ''' Combined with Code_user and Code_region_user it forms the EleveurX key; RenvoieNbAnimaux
        ''' passes it with Code_atelier to find the head count.
        ''' </summary>
        Dim _Code_eleveur As Integer
        <Column(Storage:="_Code_eleveur")>
        Public Property Code_eleveur As Integer
            Set(ByVal value As Integer)
                If Not _Code_eleveur.IsEquals(value) Then
                    _Code_eleveur = value
                    OnPropertyChanged("Code_eleveur")
                End If
            End Set
            Get
                Return _Code_eleveur
            End Get
        End Property

        Dim _Code_atelier As Integer
        <Column(Storage:="_Code_atelier")>
        Public Property Code_atelier As Integer
            Set(ByVal value As Integer)
                If Not _Code_atelier.IsEquals(value) Then
                    _Code_atelier = value
                    OnPropertyChanged("Code_atelier")
                End If
            End Set
            Get
                Return _Code_atelier
            End Get
        End Property

        ''' <summary>
        ''' Nullable; Nothing means no factory is linked, so EvremexUsineX does not resolve.
        ''' </summary>
        Dim _Code_evremex_usine As Integer?
        <Column(Storage:="_Code_evremex_usine", CanBeNull:=True)>
        Public Property Code_evremex_usine As Integer?
            Set(ByVal value As Integer?)
                If Not _Code_evremex_usine.IsEquals(value) Then
                    _Code_evremex_usine = value
                    OnPropertyChanged("Code_evremex_usine")
                End If
            End Set
            Get
                Return _Code_evremex_usine
            End Get
        End Property

        ''' <summary>
        ''' Nullable text column; compared with IsEquals like the numeric fields.
        ''' </summary>
        Dim _Commentaire As String
        <Column(Storage:="_Commentaire", CanBeNull:=True)>
        Public Property Commentaire As String
            Set(ByVal value As String)
                If Not _Commentaire.IsEquals(value) Then
                    _Commentaire = value
                    OnPropertyChanged("Commentaire")
                End If
            End Set
            Get
                Return _Commentaire
            End Get
        End Property

        ''' <summary>
        ''' Valider refuses to pass while this is Nothing.
        ''' </summary>
        Dim _Volume As Single?
        <Column(Storage:="_Volume", CanBeNull:=True)>
        Public Property Volume As Single?
            Set(ByVal value As Single?)
                If Not _Volume.IsEquals(value) Then
                    _Volume = value
                    OnPropertyChanged("Volume")
                End If
            End Set
            Get
                Return _Volume
            End Get
        End Property

        ''' <summary>
        ''' Setting a non-Nothing farmer copies its Code_eleveur into this row; setting Nothing
        ''' clears only the entity and leaves Code_eleveur as it was.
        ''' </summary>
        Private _EleveurX As EntityRef(Of Eleveur)
        <Association(Storage:="_EleveurX", ThisKey:="Code_eleveur,Code_user,Code_region_user")>
        Public Property EleveurX() As Eleveur
            Get
                Return Me._EleveurX.Entity
            End Get
            Set(ByVal value As Eleveur)
                Me._EleveurX.Entity = value
                If Not IsNothing(value) Then Code_eleveur = value.Code_eleveur
            End Set
        End Property

        ''' <summary>
        ''' Keyed on Code_atelier alone, unlike the other associations here.
        ''' </summary>
        Private _AtelierX As EntityRef(Of Atelier)
        <Association(Storage:="_AtelierX", ThisKey:="Code_atelier")>
        Public Property AtelierX() As Atelier
            Get
                Return Me._AtelierX.Entity
            End Get
            Set(ByVal value As Atelier)
                Me._AtelierX.Entity = value
                If Not IsNothing(value) Then Code_atelier = value.Code_atelier
            End Set
        End Property

        ''' <summary>
        ''' Setting a base entity rewrites Code_evremex_base; the association also requires
        ''' Code_application_jalvelio to match.
        ''' </summary>
        Private _EvremexBaseX As EntityRef(Of EvremexBase)
        <Association(Storage:="_EvremexBaseX", ThisKey:="Code_evremex_base,Code_application_jalvelio")>
        Public Property EvremexBaseX() As EvremexBase
            Get
                Return Me._EvremexBaseX.Entity
            End Get
            Set(ByVal value As EvremexBase)
                Me._EvremexBaseX.Entity = value
                If Not IsNothing(value) Then Code_evremex_base = value.Code_evremex_base
            End Set
        End Property

        ''' <summary>
        ''' Each of the three mix slots copies the entity's Code_evremex_mix into its own column
        ''' (mix 1, 2 or 3); assigning Nothing leaves the stored code unchanged.
        ''' </summary>
        Private _EvremexMix1X As EntityRef(Of EvremexMix)
        <Association(Storage:="_EvremexMix1X", ThisKey:="Code_evremex_mix_1,Code_application_jalvelio")>
        Public Property EvremexMix1X() As EvremexMix
            Get
                Return Me._EvremexMix1X.Entity
            End Get
            Set(ByVal value As EvremexMix)
                Me._EvremexMix1X.Entity = value
                If Not IsNothing(value) Then Code_evremex_mix_1 = value.Code_evremex_mix
            End Set
        End Property

        Private _EvremexMix2X As EntityRef(Of EvremexMix)
        <Association(Storage:="_EvremexMix2X", ThisKey:="Code_evremex_mix_2,Code_application_jalvelio")>
        Public Property EvremexMix2X() As EvremexMix
            Get
                Return Me._EvremexMix2X.Entity
            End Get
            Set(ByVal value As EvremexMix)
                Me._EvremexMix2X.Entity = value
                If Not IsNothing(value) Then Code_evremex_mix_2 = value.Code_evremex_mix
            End Set
        End Property

        Private _EvremexMix3X As EntityRef(Of EvremexMix)
        <Association(Storage:="_EvremexMix3X", ThisKey:="Code_evremex_mix_3,Code_application_jalvelio")>
        Public Property EvremexMix3X() As EvremexMix
            Get
                Return Me._EvremexMix3X.Entity
            End Get
            Set(ByVal value As EvremexMix)
                Me._EvremexMix3X.Entity = value
                If Not IsNothing(value) Then Code_evremex_mix_3 = value.Code_evremex_mix
            End Set
        End Property

        Private _EvremexPresentationX As EntityRef(Of EvremexPresentation)
        <Association(Storage:="_EvremexPresentationX", ThisKey:="Code_evremex_presentation,Code_application_jalvelio")>
        Public Property EvremexPresentationX() As EvremexPresentation
            Get
                Return Me._EvremexPresentationX.Entity
            End Get
            Set(ByVal value As EvremexPresentation)
                Me._EvremexPresentationX.Entity = value
                If Not IsNothing(value) Then Code_evremex_presentation = value.Code_evremex_presentation
            End Set
        End Property

        Private _EvremexConditionnementX As EntityRef(Of EvremexConditionnement)
        <Association(Storage:="_EvremexConditionnementX", ThisKey:="Code_evremex_conditionnement,Code_application_jalvelio")>
        Public Property EvremexConditionnementX() As EvremexConditionnement
            Get
                Return Me._EvremexConditionnementX.Entity
            End Get
            Set(ByVal value As EvremexConditionnement)
                Me._EvremexConditionnementX.Entity = value
                If Not IsNothing(value) Then Code_evremex_conditionnement = value.Code_evremex_conditionnement
            End Set
        End Property

        Private _EvremexUsineX As EntityRef(Of EvremexUsine)
        <Association(Storage:="_EvremexUsineX", ThisKey:="Code_evremex_usine,Code_application_jalvelio")>
        Public Property EvremexUsineX() As EvremexUsine
            Get
                Return Me._EvremexUsineX.Entity
            End Get
            Set(ByVal value As EvremexUsine)
                Me._EvremexUsineX.Entity = value
                If Not IsNothing(value) Then Code_evremex_usine = value.Code_evremex_usine
            End Set
        End Property

        ''' <summary>Values, not stored: the nutrients of the recipe, its price per tonne and the head count of the workshop.</summary>
        Public Property ListeNutriments As List(Of EvremexRecetteNutriment)
        Public Property Prix As Single?
        Public Property NbAnimaux As Single?

        ''' <summary>Code of the formula the three mixes make up (0 when there is none).</summary>
        Public Function RenvoieCodeFormule() As Integer
            ' Like RenvoieNomMix, it works from the three loaded mix entities.
            Return EvremexFormuleViewModel.RenvoieCodeFormule(EvremexMix1X, EvremexMix2X, EvremexMix3X)
        End Function

        ''' <summary>Price per tonne of the regional product of the recipe's formula and base; 0 when there is none.</summary>
        Public Function RenvoiePrix() As Single
            ' Looks up the regional product by formula code and base, then scales GetPrixMB by
            ' 1000; for example, a value of 0.45 gives 450.
            Dim produit As ProduitRegional = ProduitRegionalRepository.GetProduitEvremex(RenvoieCodeFormule(), Code_evremex_base)
            If IsNothing(produit) Then Return 0
            Return produit.GetPrixMB() * 1000.0F
        End Function

        ''' <summary>Sets NbAnimaux to the head count the farmer gave for the workshop.</summary>
        Public Sub RenvoieNbAnimaux()
            ' Stores the result in NbAnimaux rather than returning it, so callers read NbAnimaux
            ' afterwards.
            NbAnimaux = RenvoieNbTetesAtelierEleveur(Code_eleveur, Code_atelier)
        End Sub

        ''' <summary>The checks of a mineral before it is saved, stopping at the first failure.</summary>
        Public Function Valider() As Boolean
            ' Checks run in the order base, volume, packaging, presentation, and each message goes
            ' through GestionTraduction.Traduire before display. Base, packaging and presentation
            ' are tested through their loaded entities, so a code with no resolved entity still
            ' fails.
            If IsNothing(EvremexBaseX) Then
                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Vous devez sélectionner la base !"))
                Return False
            ElseIf IsNothing(Volume) Then
                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Le volume doit être renseigné !"))
                Return False
            ElseIf IsNothing(EvremexConditionnementX) Then
                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Vous devez sélectionner le conditionnement !"))
                Return False
            ElseIf IsNothing(EvremexPresentationX) Then
                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Vous devez sélectionner la présentation !"))
                Return False
            End If
            ' Reached only after every check passes, so a failed validation leaves the previous
            ' formula code untouched.
            Code_evremex_formule = RenvoieCodeFormule()
            Return True
        End Function
    End Class

End Namespace
