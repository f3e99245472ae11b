Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization

Namespace Rations.Database

    Partial Public Class NiveauCIRobotCalcul
        ''' <summary>First and last day of the level; Fin is what Valeur stores.</summary>
        <XmlIgnore()> Public Property Debut As Integer
        ''' <summary>
        ''' Every property marked XmlIgnore in these classes is left out when the object is
        ''' serialized to XML, so these values exist only in memory.
        ''' </summary>
        <XmlIgnore()> Public Property Fin As Integer
        <XmlIgnore()> Public Property Donnees As DonneesCalcul
    End Class

    Partial Public Class NutrimentCalcul
        Private _NutrimentX As EntityRef(Of Nutriment)
        <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment"), XmlIgnore()> _
        Public Property NutrimentX() As Nutriment
            Get
                Return _NutrimentX.Entity
            End Get
            Set(ByVal value As Nutriment)
                ' When the nutrient is not Nothing, its code is copied into _Code_nutriment.
                ' Assigning Nothing keeps the previous code.
                _NutrimentX.Entity = value
                If Not IsNothing(value) Then
                    _Code_nutriment = value.Code_nutriment
                End If
            End Set
        End Property

        ''' <summary>Value shown on the screens and prints; Nothing when the value is not to be shown.</summary>
        <XmlIgnore()> Public Property ValeurAffichage As Single?
        ''' <summary>Value on fresh matter; not stored.</summary>
        <XmlIgnore()> Public Property ValeurMB As Single?
        ''' <summary>False when the value can't be trusted and is not to be shown.</summary>
        <XmlIgnore()> Public Property Correct As Boolean
        ''' <summary>
        ''' Each row gets its own Etat instance when it is constructed.
        ''' </summary>
        <XmlIgnore()> Public Property Etat As New Etat

        ''' <summary>
        ''' This is a reflection copy of the writable public properties. The non-stored ones such as
        ''' ValeurAffichage, Correct and Etat are copied as well, so both rows then share the same
        ''' Etat object. A property that throws is silently skipped.
        ''' </summary>
        Public Sub CopyFrom(ByVal origin As NutrimentCalcul)
            If Not IsNothing(origin) Then
                For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                    Try
                        If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                    Catch ex As Exception
                    End Try
                Next
            End If
        End Sub
    End Class

    Partial Public Class ProduitCalcul
        ''' <summary>
        ''' This stored column can't be null. In XML it is written as the element QuantiteMs with no
        ''' namespace.
        ''' </summary>
        Private _Quantite_MS As Single
        <Column(Storage:="_Quantite_MS", CanBeNull:=False), XmlElement("QuantiteMs", Namespace:="")> _
        Public Property Quantite_MS() As Single
            Get
                Return _Quantite_MS
            End Get
            Set(ByVal value As Single)
                _Quantite_MS = value
            End Set
        End Property

        ''' <summary>
        ''' A nullable column kept in the database but not written to XML.
        ''' </summary>
        Private _Code_type_ingredient As Integer?
        <Column(Storage:="_Code_type_ingredient"), XmlIgnore()> _
        Public Property Code_type_ingredient() As Integer?
            Get
                Return _Code_type_ingredient
            End Get
            Set(ByVal value As Integer?)
                _Code_type_ingredient = value
            End Set
        End Property

        ''' <summary>
        ''' The association is keyed on product, user and region. The setter stores only the entity
        ''' and leaves all three key columns unchanged.
        ''' </summary>
        Private _ProduitX As EntityRef(Of Produit)
        <Association(Storage:="_ProduitX", ThisKey:="Code_produit,Code_user,Code_region_user"), XmlIgnore()> _
        Public Property ProduitX() As Produit
            Get
                Return _ProduitX.Entity
            End Get
            Set(ByVal value As Produit)
                _ProduitX.Entity = value
            End Set
        End Property

        Private _ProduitCalculInfoX As EntityRef(Of ProduitCalculInfo)
        ''' <summary>
        ''' Links to the info row of the same product in the same calculation. Nom reads the product
        ''' name from that row.
        ''' </summary>
        <Association(Storage:="_ProduitCalculInfoX", ThisKey:="Code_calcul,Code_produit,Code_user,Code_region_user"), XmlIgnore()> _
        Public Property ProduitCalculInfoX() As ProduitCalculInfo
            Get
                Return _ProduitCalculInfoX.Entity
            End Get
            Set(ByVal value As ProduitCalculInfo)
                _ProduitCalculInfoX.Entity = value
            End Set
        End Property

        Private _CalculX As EntityRef(Of Calcul)
        <Association(Storage:="_CalculX", ThisKey:="Code_calcul,Code_user,Code_region_user"), XmlIgnore()> _
        Public Property CalculX() As Calcul
            Get
                Return _CalculX.Entity
            End Get
            Set(ByVal value As Calcul)
                _CalculX.Entity = value
            End Set
        End Property

        Private _GroupeProduitX As EntityRef(Of GroupeProduit)
        <Association(Storage:="_GroupeProduitX", ThisKey:="Code_groupe_produit"), XmlIgnore()> _
        Public Property GroupeProduitX() As GroupeProduit
            Get
                Return _GroupeProduitX.Entity
            End Get
            Set(ByVal value As GroupeProduit)
                _GroupeProduitX.Entity = value
                ' Among this class's association setters, only this one copies its code back, and
                ' only for a non-Nothing group.
                If Not IsNothing(value) Then _Code_groupe_produit = value.Code_groupe_produit
            End Set
        End Property

        ''' <summary>Nutrient values of the product in the ration being worked on; not stored.</summary>
        <XmlIgnore()> Public Property ListeNutrimentsProduit As List(Of NutrimentsRationEnCours)
        ''' <summary>
        ''' These are working flags, neither stored in the database nor written to XML.
        ''' </summary>
        <XmlIgnore()> Public Property CalculerLisage As Boolean
        <XmlIgnore()> Public Property IsEtape4 As Boolean

        ''' <summary>Raised when the selection state (Etat) of the line changes.</summary>
        Public Event EtatChanged()
        ''' <summary>
        ''' Declared WithEvents, so the handler below is attached to whatever Etat is assigned,
        ''' including through the Etat setter, and detached from the previous one.
        ''' </summary>
        Private WithEvents _etat As New Etat
        <XmlIgnore()> Public Property Etat() As Etat
            Get
                Return _etat
            End Get
            Set(ByVal value As Etat)
                _etat = value
            End Set
        End Property

        ''' <summary>
        ''' Forwards every PropertyChanged of the current Etat as EtatChanged, whatever property
        ''' changed. Listeners receive no arguments.
        ''' </summary>
        Private Sub _etat_PropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs) Handles _etat.PropertyChanged
            RaiseEvent EtatChanged()
        End Sub

        ''' <summary>Name of the product as stored with the ration.</summary>
        Public ReadOnly Property Nom() As String
            Get
                ' Returns Nothing while the info row is not loaded or not set, instead of
                ' throwing.
                If IsNothing(ProduitCalculInfoX) Then Return Nothing
                Return ProduitCalculInfoX.Nom_produit
            End Get
        End Property

        ''' <summary>
        ''' Sets Quantite_MB from Quantite_MS with the product's dry matter (nutrient 1, in %) read in
        ''' ListeNutrimentsProduit; without it the quantities are left as they are.
        ''' </summary>
        Public Sub RafraichitQuantiteMSMB()
            ' Without the nutrient list the quantities can't be converted, so both stay unchanged.
            If IsNothing(ListeNutrimentsProduit) Then Exit Sub
            ' Takes the first dry-matter value found. If no nutrient matches, FirstOrDefault gives
            ' Nothing.
            Dim ms = (From n In ListeNutrimentsProduit Where n.Code_nutriment = Declarations.CodesNutriments.MS Select n.Valeur).FirstOrDefault
            ' Converts the dry-matter quantity to fresh matter, treating MS as a percentage. For
            ' example, Quantite_MS 5 and MS 25 give Quantite_MB 5 * 100 / 25 = 20. A missing or
            ' zero MS skips the division and keeps the old Quantite_MB.
            If ms.HasValue AndAlso ms.Value <> 0 Then Quantite_MB = Quantite_MS * 100 / ms.Value
        End Sub

        ''' <summary>
        ''' This is the same reflection copy. Because Etat has a setter, the copy takes the origin's
        ''' Etat object itself, and lists such as ListeNutrimentsProduit are shared rather than
        ''' duplicated. Clone is the way to get a separate Etat.
        ''' </summary>
        Public Sub CopyFrom(ByVal origin As ProduitCalcul)
            If Not IsNothing(origin) Then
                For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                    Try
                        If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                    Catch ex As Exception
                    End Try
                Next
            End If
        End Sub

        Public Function Clone() As Object
            ' MemberwiseClone copies every field shallowly, including the EntityRef holders, the
            ' lists and the EtatChanged subscriber list.
            Dim copie As ProduitCalcul = CType(MemberwiseClone(), ProduitCalcul)
            ' Assigning the WithEvents field gives the copy its own Etat from Etat.Clone and hooks
            ' the copy's handler to it. Selection changes on the copy therefore do not reach the
            ' original's Etat object.
            copie._etat = CType(_etat.Clone(), Etat)
            Return copie
        End Function

        ''' <summary>Cleared when the user edits the quantity of a complementation row.</summary>
        <XmlIgnore()> Public Property ValeurCalculee As Boolean
    End Class

    Partial Public Class ProduitCalculInfo
        Private _ProduitX As EntityRef(Of Produit)
        <Association(Storage:="_ProduitX", ThisKey:="Code_produit,Code_user,Code_region_user"), XmlIgnore()> _
        Public Property ProduitX() As Produit
            Get
                Return _ProduitX.Entity
            End Get
            Set(ByVal value As Produit)
                ' The setter stores only the entity; Code_produit, Code_user and Code_region_user
                ' keep their values. That is why the step constructor below sets Code_produit
                ' itself.
                _ProduitX.Entity = value
            End Set
        End Property

        Private _CalculX As EntityRef(Of Calcul)
        <Association(Storage:="_CalculX", ThisKey:="Code_calcul,Code_user,Code_region_user"), XmlIgnore()> _
        Public Property CalculX() As Calcul
            Get
                Return _CalculX.Entity
            End Get
            Set(ByVal value As Calcul)
                _CalculX.Entity = value
            End Set
        End Property

        Private _IngestibiliteX As EntityRef(Of Ingestibilite)
        <Association(Storage:="_IngestibiliteX", ThisKey:="Code_ingestibilite"), XmlIgnore()> _
        Public Property IngestibiliteX() As Ingestibilite
            Get
                Return _IngestibiliteX.Entity
            End Get
            Set(ByVal value As Ingestibilite)
                _IngestibiliteX.Entity = value
                ' When the value is not Nothing, its Code_ingestibilite is copied into the key
                ' field. Assigning Nothing keeps the previous code.
                If Not IsNothing(value) Then
                    _Code_ingestibilite = value.Code_ingestibilite
                End If
            End Set
        End Property

        ''' <summary>Steps of the ration the product is used in; not stored.</summary>
        <XmlIgnore()> Public Property ListeEtapes As New List(Of Integer)

        ''' <summary>
        ''' This is a reflection copy as in the other classes. ListeEtapes is assigned by reference,
        ''' so both rows then share one step list.
        ''' </summary>
        Public Sub CopyFrom(ByVal origin As ProduitCalculInfo)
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
        ''' LINQ to SQL and XmlSerializer create rows with no arguments. Declaring the other
        ''' constructor would remove this implicit one, so it is written out here.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>Info row of a product newly put in the ration, used first at the given step.</summary>
        Public Sub New(ByVal codeCalcul As Integer, ByVal produit As Produit, ByVal codeUser As Integer, ByVal codeRegionUser As Integer, ByVal codeEtape As Integer)
            Code_calcul = codeCalcul
            ' ProduitX stores only the entity, so the product code is copied on the next line.
            ' With a Nothing product, Code_produit keeps its default.
            ProduitX = produit
            If Not IsNothing(produit) Then Code_produit = produit.Code_produit
            Code_user = codeUser
            Code_region_user = codeRegionUser
            ' The list starts with the step where the product was first used; for example,
            ' codeEtape 2 gives ListeEtapes {2}.
            ListeEtapes.Add(codeEtape)
        End Sub
    End Class

End Namespace
