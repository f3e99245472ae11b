' Maps one EVREMEX_CDC row for LINQ to SQL and holds the in-memory state used to price it and
' total its nutrients. ChargerFromBase fetches a stored row, copies its writable public properties
' onto this instance by reflection, then runs ChargerMP, ChargerProduits, ChargerListeNutriments
' and ChargerTarif to rebuild ListeMP, ListeAllProduits, ListeNutriments and TarifEnCours.
' CalculerPrix and CalculerNutrimentsTotal read ListeMP, ListeProduitChoisi, Posologie and
' TarifEnCours, so they give meaningful results only once those members are filled. Enregistrer
' writes the row under a freshly issued code and writes the child lists only when that insert
' succeeds.
Imports LansaTro.BaseRepository

''' <summary>
''' Most mapped setters compare through IsEquals before storing, so assigning the current value
''' raises no change notification. Members without a Column attribute exist only in memory and are
''' neither read nor written by the mapping.
''' </summary>
<Table(Name:="EVREMEX_CDC")>
Public Class EvremexCDC
    Inherits EvremexCDCCommun
#Region "Propriétés"

    ''' <summary>
    ''' The primary key is made of eight columns: this one, Code_user, Code_region_user,
    ''' Code_produit and the presentation, tonnage, zone and conditionnement regional codes. The
    ''' mapping identifies a row by all eight together. Enregistrer replaces this value with a new
    ''' code before each insert.
    ''' </summary>
    Private _Code_evremex_CDC As Integer
    <Column(Storage:="_Code_evremex_CDC", IsPrimaryKey:=True, Name:="Code_evremex_CDC")>
    Public Overrides Property Code_evremex_CDC() As Integer
        Get
            Return Me._Code_evremex_CDC
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_evremex_CDC, value) Then
                Me._Code_evremex_CDC = value
                OnPropertyChanged("Code_evremex_CDC")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable link to a ration calculation. Enregistrer copies it from the ration it is given, or
    ''' sets it to Nothing when called without one.
    ''' </summary>
    Private _Code_calcul As Integer?
    <Column(Storage:="_Code_calcul", CanBeNull:=True, IsPrimaryKey:=False)>
    Public Property Code_calcul() As Integer?
        Get
            Return Me._Code_calcul
        End Get
        Set(ByVal value As Integer?)
            If Not IsEquals(Me._Code_calcul, value) Then
                Me._Code_calcul = value
                OnPropertyChanged("Code_calcul")
            End If
        End Set
    End Property

#Region "Interface"

    Private _Code_user As Integer
    ''' <summary>
    ''' Shadows hides the base member. Code typed as EvremexCDCCommun reads the base property,
    ''' not this mapped column.
    ''' </summary>
    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Shadows Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_user, value) Then
                Me._Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the second key the EvremexCDCRegionalX association joins on. Like Code_user, it is
    ''' declared Shadows, so a reference typed as the base class sees the base member instead.
    ''' </summary>
    Private _Code_region_user As Integer
    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)>
    Public Shadows Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_region_user, value) Then
                Me._Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

#End Region

#Region "CodesResultat"

    ''' <summary>
    ''' While this is Nothing, the association below cannot resolve. ChargerProduits then rebuilds
    ''' ListeAllProduits from the saved rows, and GetValueOrDefault stores 0 in each entry's
    ''' Code_evremex_CDC_regional.
    ''' </summary>
    Private _Code_evremex_CDC_regional As Integer?
    <Column(Storage:="_Code_evremex_CDC_regional", Name:="Code_evremex_CDC_regional", IsPrimaryKey:=False, CanBeNull:=True)>
    Public Property Code_evremex_CDC_regional() As Integer?
        Get
            Return Me._Code_evremex_CDC_regional
        End Get
        Set(ByVal value As Integer?)
            If Not IsEquals(Me._Code_evremex_CDC_regional, value) Then
                Me._Code_evremex_CDC_regional = value
                OnPropertyChanged("Code_evremex_CDC_regional")
            End If

        End Set
    End Property

    Private _EvremexCDCRegionalX As EntityRef(Of EvremexCDCRegional)
    ''' <summary>
    ''' Composite join: (Code_evremex_CDC_regional, Code_region_user) maps to
    ''' (Code_evremex_CDC, Code_region). Both values must be set for the link to resolve.
    ''' </summary>
    <Association(Storage:="_EvremexCDCRegionalX", ThisKey:="Code_evremex_CDC_regional,Code_region_user", OtherKey:="Code_evremex_CDC,Code_region")>
    Public Property EvremexCDCRegionalX() As EvremexCDCRegional
        Get
            ' Reading Entity lets the EntityRef load the linked row through the mapping.
            ' ChargerProduits tests the result for Nothing to choose which way it builds
            ' ListeAllProduits.
            Return Me._EvremexCDCRegionalX.Entity
        End Get
        Set(ByVal value As EvremexCDCRegional)
            Me._EvremexCDCRegionalX.Entity = value
        End Set
    End Property

    ''' <summary>
    ''' ChargerTarif uses this code and the next three (tonnage, zone, conditionnement) to pick the
    ''' matching entry from each option list loaded into TarifEnCours.
    ''' </summary>
    Private _Code_evremex_presentation_regional As Integer
    <Column(Storage:="_Code_evremex_presentation_regional", IsPrimaryKey:=True)>
    Public Property Code_evremex_presentation_regional() As Integer
        Get
            Return Me._Code_evremex_presentation_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_evremex_presentation_regional, value) Then
                Me._Code_evremex_presentation_regional = value
                OnPropertyChanged("Code_evremex_presentation_regional")
            End If
        End Set
    End Property

    Private _Code_evremex_tonnage_regional As Integer
    <Column(Storage:="_Code_evremex_tonnage_regional", IsPrimaryKey:=True)>
    Public Property Code_evremex_tonnage_regional() As Integer
        Get
            Return Me._Code_evremex_tonnage_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_evremex_tonnage_regional, value) Then
                Me._Code_evremex_tonnage_regional = value
                OnPropertyChanged("Code_evremex_tonnage_regional")
            End If
        End Set
    End Property

    Private _Code_evremex_zone_regional As Integer
    <Column(Storage:="_Code_evremex_zone_regional", IsPrimaryKey:=True)>
    Public Property Code_evremex_zone_regional() As Integer
        Get
            Return Me._Code_evremex_zone_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_evremex_zone_regional, value) Then
                Me._Code_evremex_zone_regional = value
                OnPropertyChanged("Code_evremex_zone_regional")
            End If
        End Set
    End Property

    Private _Code_evremex_conditionnement_regional As Integer
    <Column(Storage:="_Code_evremex_conditionnement_regional", IsPrimaryKey:=True)>
    Public Property Code_evremex_conditionnement_regional() As Integer
        Get
            Return Me._Code_evremex_conditionnement_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_evremex_conditionnement_regional, value) Then
                Me._Code_evremex_conditionnement_regional = value
                OnPropertyChanged("Code_evremex_conditionnement_regional")
            End If
        End Set
    End Property

    Private _Date_creation As Nullable(Of DateTime)
    <Column(Storage:="_Date_creation", CanBeNull:=True)>
    Public Property Date_creation() As Nullable(Of DateTime)
        Get
            Return Me._Date_creation
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            If Not IsEquals(Me._Date_creation, value) Then
                Me._Date_creation = value
                OnPropertyChanged("Date_creation")
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Not mapped. ChargerTarif sets it, and CalculerPrix returns 0 while it is Nothing. Unlike the
    ''' mapped setters, this one raises a notification on every assignment, even when the same
    ''' instance is assigned again.
    ''' </summary>
    Private _tarifEnCours As CDCTarifModel
    Public Property TarifEnCours() As CDCTarifModel
        Get
            Return Me._tarifEnCours
        End Get
        Set(ByVal value As CDCTarifModel)
            Me._tarifEnCours = value
            OnPropertyChanged("TarifEnCours")
        End Set
    End Property

    ''' <summary>
    ''' This is the divisor of both CalculerPrix and CalculerNutrimentsTotal. At 0, the price comes
    ''' out as 0 and every nutrient value as Nothing. A real change raises OnElementChanged in
    ''' addition to the property notification.
    ''' </summary>
    Private _posologie As Single
    <Column(Storage:="_posologie", CanBeNull:=False)>
    Public Property Posologie() As Single
        Get
            Return Me._posologie
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(Me._posologie, value) Then
                Me._posologie = value
                OnPropertyChanged("Posologie")
                OnElementChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not mapped, and it raises no notification. CalculerNutrimentsTotal scales each ListeMP
    ''' product's contribution by this value rather than by Posologie, yet still divides the final
    ''' sum by Posologie.
    ''' </summary>
    Private _posologieAjuste As Single
    Public Property PosologieAjuste() As Single
        Get
            Return Me._posologieAjuste
        End Get
        Set(ByVal value As Single)
            Me._posologieAjuste = value
        End Set
    End Property

    Private _Code_produit As Integer
    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)>
    Public Property Code_produit() As Integer
        Get
            Return Me._Code_produit
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_produit, value) Then
                Me._Code_produit = value
                OnPropertyChanged("Code_produit")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Nom_* columns are stored text kept beside the matching codes. Nothing in this class
    ''' derives them from the codes or from the tariff lists.
    ''' </summary>
    Private _Nom_evremex_CDC_regional As String
    <Column(Storage:="_Nom_evremex_CDC_regional", CanBeNull:=True)>
    Public Property Nom_evremex_CDC_regional() As String
        Get
            Return Me._Nom_evremex_CDC_regional
        End Get
        Set(ByVal value As String)
            If Not IsEquals(Me._Nom_evremex_CDC_regional, value) Then
                Me._Nom_evremex_CDC_regional = value
                OnPropertyChanged("Nom_evremex_CDC_regional")
            End If
        End Set
    End Property

    Private _Nom_evremex_conditionnement_regional As String
    <Column(Storage:="_Nom_evremex_conditionnement_regional", CanBeNull:=True)>
    Public Property Nom_evremex_conditionnement_regional() As String
        Get
            Return Me._Nom_evremex_conditionnement_regional
        End Get
        Set(ByVal value As String)
            If Not IsEquals(Me._Nom_evremex_conditionnement_regional, value) Then
                Me._Nom_evremex_conditionnement_regional = value
                OnPropertyChanged("Nom_evremex_conditionnement_regional")
            End If
        End Set
    End Property

    Private _Nom_evremex_presentation_regional As String
    <Column(Storage:="_Nom_evremex_presentation_regional", CanBeNull:=True)>
    Public Property Nom_evremex_presentation_regional() As String
        Get
            Return Me._Nom_evremex_presentation_regional
        End Get
        Set(ByVal value As String)
            If Not IsEquals(Me._Nom_evremex_presentation_regional, value) Then
                Me._Nom_evremex_presentation_regional = value
                OnPropertyChanged("Nom_evremex_presentation_regional")
            End If
        End Set
    End Property

    Private _Nom_evremex_tonnage_regional As String
    <Column(Storage:="_Nom_evremex_tonnage_regional", CanBeNull:=True)>
    Public Property Nom_evremex_tonnage_regional() As String
        Get
            Return Me._Nom_evremex_tonnage_regional
        End Get
        Set(ByVal value As String)
            If Not IsEquals(Me._Nom_evremex_tonnage_regional, value) Then
                Me._Nom_evremex_tonnage_regional = value
                OnPropertyChanged("Nom_evremex_tonnage_regional")
            End If
        End Set
    End Property

    Private _Nom_evremex_zone_regional As String
    <Column(Storage:="_Nom_evremex_zone_regional", CanBeNull:=True)>
    Public Property Nom_evremex_zone_regional() As String
        Get
            Return Me._Nom_evremex_zone_regional
        End Get
        Set(ByVal value As String)
            If Not IsEquals(Me._Nom_evremex_zone_regional, value) Then
                Me._Nom_evremex_zone_regional = value
                OnPropertyChanged("Nom_evremex_zone_regional")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Posologie_mineral and Posologie_hors_options are persisted exactly as assigned. No
    ''' calculation in this class reads or sets them.
    ''' </summary>
    Private _Posologie_mineral As Single?
    <Column(Storage:="_Posologie_mineral", CanBeNull:=True)>
    Public Property Posologie_mineral() As Single?
        Get
            Return Me._Posologie_mineral
        End Get
        Set(ByVal value As Single?)
            If Not IsEquals(Me._Posologie_mineral, value) Then
                Me._Posologie_mineral = value
                OnPropertyChanged("Posologie_mineral")
            End If
        End Set
    End Property

    Private _Posologie_hors_options As Single?
    <Column(Storage:="_Posologie_hors_options", CanBeNull:=True)>
    Public Property Posologie_hors_options() As Single?
        Get
            Return Me._Posologie_hors_options
        End Get
        Set(ByVal value As Single?)
            If Not IsEquals(Me._Posologie_hors_options, value) Then
                Me._Posologie_hors_options = value
                OnPropertyChanged("Posologie_hors_options")
            End If
        End Set
    End Property

    ''' <summary>Nutrient totals of the mineral per kilogram, one row per mineral nutrient; not stored.</summary>
    Public Property ListeNutrimentsComplete As List(Of NutrimentProduit)

    Public Property PosologieInitial As Single?
    Public Property ListeAllProduitsLocal As List(Of EvremexCDCProduit)
    Public Property ListeProduitChoisiLocal As List(Of EvremexCDCProduit)
    Public Property ListeMPResultat As List(Of Produit)

    ''' <summary>
    ''' ChargerMP fills this list with the available products of the base region.
    ''' CalculerTotalProduits and CalculerNutrimentsTotal both iterate it, so it must be set first;
    ''' a Nothing list raises an error inside their Try blocks.
    ''' </summary>
    Private _listeMP As List(Of ProduitRegional)
    Public Property ListeMP() As List(Of ProduitRegional)
        Get
            Return Me._listeMP
        End Get
        Set(ByVal value As List(Of ProduitRegional))
            Me._listeMP = value
        End Set
    End Property

    ''' <summary>
    ''' Price per unit of Posologie: the tariff total plus the product cost from
    ''' CalculerTotalProduits, divided by Posologie. For example, a tariff total of 20 and products
    ''' costing 130 with a Posologie of 50 give (20 + 130) / 50 = 3. It returns 0 when TarifEnCours
    ''' is Nothing, when Posologie is 0, and when anything throws; in the last case the error is
    ''' first written and sent through GestionApplication.
    ''' </summary>
    Friend Function CalculerPrix() As Single
        Try
            Dim prix As Single = 0
            If Not IsNothing(Me.TarifEnCours) Then
                Dim packaging As Single = Me.TarifEnCours.CalculerTotal()
                Dim prodPrix As Single = Me.CalculerTotalProduits()
                If Me.Posologie <> 0 Then prix = (packaging + prodPrix) / Me.Posologie
            End If

            Return prix
        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)

            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Each ListeMP product adds Prix_kg × Coeff, and each ticked entry of ListeProduitChoisi adds
    ''' ProduitX.Prix_kg × Quantite; unticked entries add nothing. For example, one ListeMP product
    ''' at Prix_kg 2 with Coeff 40 and one ticked product at Prix_kg 5 with Quantite 10 total 80 +
    ''' 50 = 130. Errors are logged and rethrown, so CalculerPrix handles them.
    ''' </summary>
    Private Function CalculerTotalProduits() As Single
        Try
            Dim total As Single = 0

            For Each mp As ProduitRegional In Me.ListeMP
                total += (mp.Prix_kg * mp.Coeff)
            Next

            For Each pr As EvremexCDCRegionalProduitRegional In Me.ListeProduitChoisi
                If pr.Etat.EstSelectionne Then total += (pr.ProduitX.Prix_kg * pr.Quantite)
            Next

            Return total
        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Mapped, but this is the only mapped column whose setter neither compares values nor raises a
    ''' change notification.
    ''' </summary>
    Private _Statut As Global.System.Nullable(Of Byte)
    <Column(Storage:="_Statut")>
    Public Overrides Property Statut() As Byte?
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Global.System.Nullable(Of Byte))
            Me._Statut = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns the same table name as the Table attribute on the class, so the two must be changed
    ''' together.
    ''' </summary>
    Friend Overrides ReadOnly Property GetNomTableBase() As String
        Get
            Return "EVREMEX_CDC"
        End Get
    End Property

    ''' <summary>
    ''' CDC_ration, Nom and Affiche override base members with plain fields. They carry no Column
    ''' attribute and raise no notification, so this mapping does not persist them.
    ''' </summary>
    Private _CDC_ration As Boolean
    Public Overrides Property CDC_ration() As Boolean
        Get
            Return Me._CDC_ration
        End Get
        Set(ByVal value As Boolean)
            Me._CDC_ration = value
        End Set
    End Property

    Private _nom As String
    Public Overrides Property Nom() As String
        Get
            Return Me._nom
        End Get
        Set(ByVal value As String)
            Me._nom = value
        End Set
    End Property

    Private _affiche As Boolean
    Public Overrides Property Affiche() As Boolean
        Get
            Return Me._affiche
        End Get
        Set(ByVal value As Boolean)
            Me._affiche = value
        End Set
    End Property

    ''' <summary>
    ''' The horsration argument is not used. The result is the base class's list check converted
    ''' with CBool.
    ''' </summary>
    Friend Overrides Function ValideCommun(horsration As Boolean) As Boolean
        Return CBool(MyBase.ValiderListes())
    End Function

    ''' <summary>
    ''' Compares Code_evremex_CDC first. It then walks ListeAllProduits in order, comparing
    ''' Code_produit_regional, Libelle and Quantite, and requiring equal lengths. Finally it
    ''' compares ListeNutriments pairwise on Mini and Maxi through IsEquals, looping over the
    ''' source's count. A list that is Nothing on either side is skipped rather than counted as a
    ''' difference, so two instances with the same code and no lists compare equal.
    ''' </summary>
    Friend Function EstEgal(ByVal elementSource As EvremexCDC) As Boolean
        If elementSource.Code_evremex_CDC <> Me.Code_evremex_CDC Then Return False

        If Not IsNothing(elementSource.ListeAllProduits) AndAlso Not IsNothing(Me.ListeAllProduits) Then
            If elementSource.ListeAllProduits.Count <> Me.ListeAllProduits.Count Then Return False

            For index As Integer = 0 To elementSource.ListeAllProduits.Count - 1
                If elementSource.ListeAllProduits.Item(index).Code_produit_regional <> Me.ListeAllProduits.Item(index).Code_produit_regional Then Return False
                If elementSource.ListeAllProduits.Item(index).Libelle <> Me.ListeAllProduits.Item(index).Libelle Then Return False
                If elementSource.ListeAllProduits.Item(index).Quantite <> Me.ListeAllProduits.Item(index).Quantite Then Return False
            Next
        End If

        If Not IsNothing(elementSource.ListeNutriments) AndAlso Not IsNothing(Me.ListeNutriments) Then
            For index As Integer = 0 To elementSource.ListeNutriments.Count - 1
                If Not IsEquals(elementSource.ListeNutriments.Item(index).Mini, Me.ListeNutriments.Item(index).Mini) Then Return False
                If Not IsEquals(elementSource.ListeNutriments.Item(index).Maxi, Me.ListeNutriments.Item(index).Maxi) Then Return False
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Copies every writable public property of origin's runtime type onto this instance by
    ''' reflection, whether mapped or not. List properties are assigned by reference, so both
    ''' instances then share the same lists. A property whose copy throws is skipped and the loop
    ''' continues. A Nothing origin leaves this instance unchanged.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As EvremexCDC)
        If Not IsNothing(origin) Then
            'Recherche des propriétés accessibles dans la source.
            Dim proprietes As Reflection.PropertyInfo() = origin.GetType.GetProperties()
            For Each propriete As Reflection.PropertyInfo In proprietes
                Try
                    If propriete.CanWrite Then propriete.SetValue(Me, propriete.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds ListeNutrimentsComplete with one row per nutrient of category 8, each marked Ms.
    ''' For each nutrient it adds Valeur × Quantite / 1000 from every ticked entry of
    ''' ListeProduitChoisi and Valeur × Coeff × PosologieAjuste / 1000 from every ListeMP product,
    ''' then scales the sum by 1000 / Posologie.
    ''' </summary>
    Friend Sub CalculerNutrimentsTotal()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            ' The list is replaced before the loop starts. If an error occurs, the rows added so
            ' far remain and the error is only logged.
            Me.ListeNutrimentsComplete = New List(Of NutrimentProduit)

            For Each nutriment As Nutriment In NutrimentRepository.GetListeElementsByCategorieLocal(8)
                ' A nutrient found in no product keeps valeur as Nothing. Lifted nullable
                ' arithmetic keeps it Nothing through the final scaling, so its row carries no
                ' value rather than 0.
                Dim valeur As Nullable(Of Single) = Nothing
                For Each cpp As EvremexCDCRegionalProduitRegional In Me.ListeProduitChoisi
                    If cpp.Etat.EstSelectionne Then
                        For Each np As NutrimentProduitRegional In cpp.ListeNutriments
                            If np.Code_nutriment = nutriment.Code_nutriment Then
                                valeur = Val(valeur) + (Val(np.Valeur) * cpp.Quantite / 1000)
                            End If
                        Next
                    End If
                Next

                For Each proReg As ProduitRegional In Me.ListeMP
                    For Each np As NutrimentProduitRegional In proReg.ListeNutriments
                        If np.Code_nutriment = nutriment.Code_nutriment Then
                            valeur = Val(valeur) + (Val(np.Valeur) * proReg.Coeff * Me.PosologieAjuste / 1000)
                        End If
                    Next
                Next

                ' For example, a ticked product with Valeur 50 and Quantite 20 adds 1, and a
                ' ListeMP product with Valeur 100, Coeff 10 and PosologieAjuste 30 adds 30. With a
                ' Posologie of 50, the stored value is 31 × 1000 / 50 = 620.
                If Me.Posologie <> 0 Then valeur = (valeur * 1000) / Me.Posologie Else valeur = Nothing
                Dim newNp As New NutrimentProduit With {
                    .Code_nutriment = nutriment.Code_nutriment,
                .Ms = True,
                .Valeur = valeur
                }
                Me.ListeNutrimentsComplete.Add(newNp)
            Next

        Catch ex As Exception
            GestionApplication.EcritLog(ex.Message)
            GestionApplication.EnvoieLog(True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets Code_calcul from the ration, or clears it when none is given. Then replaces
    ''' Code_evremex_CDC with a code from GestionDonnees.NewCode, so each call saves under a new
    ''' code. The three child lists are written only when CDCCalculRepository.Enregistrer reports
    ''' success, and each save receives this instance carrying the new code.
    ''' </summary>
    Friend Sub Enregistrer(Optional rationASauvegarder As Ration = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Not IsNothing(rationASauvegarder) Then
            Me.Code_calcul = rationASauvegarder.Code_calcul
        Else
            Me.Code_calcul = Nothing
        End If

        Me.Code_evremex_CDC = GestionDonnees.NewCode("EVREMEX_CDC")

        If BaseRepository.CDCCalculRepository.Enregistrer(Me) Then
            BaseRepository.CDCCalculRepository.SauvegarderListeMP(Me, Me.ListeProduitChoisi)
            BaseRepository.CDCCalculRepository.SauvegarderListeProduits(Me, Me.ListeMP)
            BaseRepository.CDCCalculRepository.SauvegarderListeNutriments(Me, Me.ListeNutriments)
        End If
    End Sub

    ''' <summary>
    ''' Loads the row linked to the ration, copies it onto this instance, then reloads the lists. It
    ''' returns False when no row is found or when fetching throws.
    ''' </summary>
    Friend Function ChargerFromBase(ration As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim evremex As EvremexCDC = BaseRepository.CDCCalculRepository.ChargerCDC(ration)

            If IsNothing(evremex) Then Return False

            Me.CopyFrom(evremex)

            Return Me.ChargerListesCDC()

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as the ration overload, starting from the row found for the product.
    ''' </summary>
    Friend Function ChargerFromBase(produit As Produit) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim evremex As EvremexCDC = BaseRepository.CDCCalculRepository.ChargerCDCParProduit(produit)

            If IsNothing(evremex) Then Return False

            Me.CopyFrom(evremex)

            Return Me.ChargerListesCDC()

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs after CopyFrom has set the codes that ChargerProduits needs to resolve
    ''' EvremexCDCRegionalX and that ChargerTarif matches against. Each loader catches its own
    ''' errors, so this returns True even when one of them stopped early and left its member partly
    ''' filled or unset.
    ''' </summary>
    Private Function ChargerListesCDC() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Me.ChargerMP()
            Me.ChargerProduits()
            Me.ChargerListeNutriments()
            Me.ChargerTarif()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds ListeMP from the base region's products, dropping those marked Indisponible and
    ''' loading each kept product's nutrients. The saved quantities then overwrite Coeff for
    ''' products with a matching Code_produit_regional. Products with no saved row keep the Coeff
    ''' the repository returned, and a saved row for a dropped product has no effect.
    ''' </summary>
    Friend Sub ChargerMP()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim listemp As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeElementsParam(False, Declarations.CODE_REGION_BASE, False, True)

            ListeMP = New List(Of ProduitRegional)
            For Each mp As ProduitRegional In listemp

                If mp.Indisponible = False Then
                    mp.ListeNutriments = ProduitRegionalRepository.ChargerListeNutriments(mp.Code_produit_regional, mp.Code_region)
                    Me.ListeMP.Add(mp)
                End If
            Next

            Dim listeProdBase As List(Of EvremexCDCProduitRegional) = BaseRepository.CDCCalculRepository.ChargerListeMP(Me)

            For Each cpr As EvremexCDCProduitRegional In listeProdBase

                For Each mp As ProduitRegional In Me.ListeMP
                    If mp.Code_produit_regional = cpr.Code_produit_regional Then
                        mp.Coeff = cpr.Quantite
                    End If
                Next
            Next

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' When EvremexCDCRegionalX resolves, ListeAllProduits comes from the linked regional CDC, with
    ''' every entry reset to unticked and inactive. Otherwise it is rebuilt from the saved rows. In
    ''' both cases, entries whose Code_produit_regional appears among the saved rows are then
    ''' ticked, so in the fallback branch every entry ends up ticked.
    ''' </summary>
    Friend Sub ChargerProduits()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim listeProduitChoisi As List(Of EvremexCDCProduitRegional) = BaseRepository.CDCCalculRepository.ChargerListeProduits(Me)

            If Not IsNothing(Me.EvremexCDCRegionalX) Then
                Me.ListeAllProduits = BaseRepository.CDCRegionalRepository.GetProduitsCDC(Me.EvremexCDCRegionalX)
                For Each produit As EvremexCDCRegionalProduitRegional In Me.ListeAllProduits
                    produit.Etat.EstSelectionne = False
                    produit.Etat.EstActive = False
                Next

            Else
                Me.ListeAllProduits = New List(Of EvremexCDCRegionalProduitRegional)

                ' Each rebuilt entry takes Code_region from the saved row's Code_region_user and
                ' shares that row's ProduitX.
                For Each produit As EvremexCDCProduitRegional In listeProduitChoisi
                    Dim cppr As New EvremexCDCRegionalProduitRegional() With {
                        .Code_evremex_CDC_regional = Me.Code_evremex_CDC_regional.GetValueOrDefault(),
                    .Code_produit_regional = produit.Code_produit_regional,
                    .Code_region = produit.Code_region_user,
                    .Libelle = produit.Libelle,
                    .ProduitX = produit.ProduitX,
                    .Quantite = produit.Quantite
                }
                    Me.ListeAllProduits.Add(cppr)
                Next
            End If

            For Each produit As EvremexCDCProduitRegional In listeProduitChoisi
                For Each evremexProduit As EvremexCDCRegionalProduitRegional In Me.ListeAllProduits
                    If produit.Code_produit_regional = evremexProduit.Code_produit_regional Then
                        evremexProduit.Etat.EstSelectionne = True
                    End If
                Next
            Next

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one entry for each nutrient in the full list, then copies Mini and Maxi from the
    ''' saved rows with the same Code_nutriment. Nutrients with no saved row keep the bounds a new
    ''' EvremexCDCNutrimentCommun starts with. The result is assigned to ListeNutriments through
    ''' FunctionsApplication.CloneListe.
    ''' </summary>
    Friend Sub ChargerListeNutriments()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Dim allnutriments As List(Of Nutriment) = BaseRepository.CDCCommunRepository.GetListeAllNutriments()
            Dim results As New List(Of EvremexCDCNutrimentCommun)

            For Each nutriment As Nutriment In allnutriments
                Dim newNutriment As New EvremexCDCNutrimentCommun With {
                    .Code_nutriment = nutriment.Code_nutriment,
                .NutrimentX = nutriment
                }
                results.Add(newNutriment)
            Next

            Dim listeNutriments As List(Of EvremexCDCNutriment) = BaseRepository.CDCCalculRepository.ChargerListeNutriments(Me)

            For Each evremexNutriment As EvremexCDCNutrimentCommun In results
                For Each nutriment As EvremexCDCNutriment In listeNutriments
                    If evremexNutriment.Code_nutriment = nutriment.Code_nutriment Then
                        evremexNutriment.Mini = nutriment.Mini
                        evremexNutriment.Maxi = nutriment.Maxi
                    End If
                Next
            Next

            Me.ListeNutriments = FunctionsApplication.CloneListe(results)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a fresh tariff, loads its four option lists, and points ConditionnementX, TonnageX,
    ''' PresentationX and ZoneX at the entries whose codes equal the stored ones. If several entries
    ''' share a code, the last one wins; if none matches, that selection stays as the new model set
    ''' it. Any exception is ignored, leaving TarifEnCours in whatever state it had reached.
    ''' </summary>
    Friend Sub ChargerTarif()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            Me.TarifEnCours = New CDCTarifModel()
            Me.TarifEnCours.ChargerTarifs()
            For Each conditionnement As EvremexConditionnementRegional In Me.TarifEnCours.ListeConditionnement
                If conditionnement.Code_evremex_conditionnement_regional = Me.Code_evremex_conditionnement_regional Then Me.TarifEnCours.ConditionnementX = conditionnement
            Next
            For Each tonnage As EvremexTonnageRegional In Me.TarifEnCours.ListeTonnage
                If tonnage.Code_evremex_tonnage_regional = Me.Code_evremex_tonnage_regional Then Me.TarifEnCours.TonnageX = tonnage
            Next
            For Each presentation As EvremexPresentationRegional In Me.TarifEnCours.ListePresentation
                If presentation.Code_evremex_presentation_regional = Me.Code_evremex_presentation_regional Then Me.TarifEnCours.PresentationX = presentation
            Next
            For Each zone As EvremexZoneRegional In Me.TarifEnCours.ListeZone
                If zone.Code_evremex_zone_regional = Me.Code_evremex_zone_regional Then Me.TarifEnCours.ZoneX = zone
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Quantity of the chosen raw materials that are ticked, the part of the dose they fix, summed
    ''' as CalculerTotalProduits sums their cost.
    ''' </summary>
    Friend Function GetQteSelectionne() As Single
        Dim total As Single = 0
        For Each pr As EvremexCDCRegionalProduitRegional In Me.ListeProduitChoisi
            ' Unticked entries add nothing. For example, ticked quantities of 10 and 15 plus an
            ' unticked 30 give 25.
            If pr.Etat.EstSelectionne Then total += pr.Quantite
        Next
        Return total
    End Function
End Class
