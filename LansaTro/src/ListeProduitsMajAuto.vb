' Collects, in one shared instance, the five product lists that MAJExist checks to decide whether
' any update is pending. Callers fill them with the Remplit methods and empty them with
' NettoyerListes. RemplitListeEvremex and RemplitListeRegional both reset the regional and MAC
' lists, so calling RemplitListeEvremex after RemplitListeRegional leaves the regional list empty.
' RemplitListeEvremexUser reads validerMAJProduitsEvremex, which has to be set before it runs. The
' lists start as Nothing, and each fill assigns a new list instead of clearing the old one.
Imports System.Data.SqlServerCe

Public NotInheritable Class ListeProduitsMajAuto

#Region "Fields"

    ''' <summary>
    ''' Built on the first read of Instance; ExecutionAndPublication makes concurrent first reads
    ''' run the factory once and share its result.
    ''' </summary>
    Private Shared ReadOnly _instance As New Lazy(Of ListeProduitsMajAuto)(Function() New ListeProduitsMajAuto(), Threading.LazyThreadSafetyMode.ExecutionAndPublication)

    ''' <summary>
    ''' Each list stays Nothing until its Remplit method or NettoyerListes runs; MAJExist treats
    ''' Nothing as empty.
    ''' </summary>
    Private _listeProduitsRegionaux As List(Of ProduitRegional) = Nothing
    Private _listeProduitsMAC As List(Of ProduitRegional) = Nothing
    Private _listeProduitsNationaux As List(Of ProduitNational) = Nothing
    Private _listeProduitsNationauxVersRegionaux As List(Of ProduitNational) = Nothing
    Private _listeProduitsEvremexUser As List(Of ProduitNational) = Nothing

#End Region

#Region "Properties"

    Public Shared ReadOnly Property Instance() As ListeProduitsMajAuto
        Get
            Return _instance.Value
        End Get
    End Property

    Public Property ListeProduitsRegionaux() As List(Of ProduitRegional)
        Get
            Return Me._listeProduitsRegionaux
        End Get
        Set(value As List(Of ProduitRegional))
            Me._listeProduitsRegionaux = value
        End Set
    End Property

    Public Property ListeProduitsMAC() As List(Of ProduitRegional)
        Get
            Return Me._listeProduitsMAC
        End Get
        Set(value As List(Of ProduitRegional))
            Me._listeProduitsMAC = value
        End Set
    End Property


    Public Property ListeProduitsNationaux() As List(Of ProduitNational)
        Get
            Return Me._listeProduitsNationaux
        End Get
        Set(value As List(Of ProduitNational))
            Me._listeProduitsNationaux = value
        End Set
    End Property

    Public Property ListeProduitsNationauxVersRegionaux() As List(Of ProduitNational)
        Get
            Return Me._listeProduitsNationauxVersRegionaux
        End Get
        Set(value As List(Of ProduitNational))
            Me._listeProduitsNationauxVersRegionaux = value
        End Set
    End Property

    Public Property ListeProduitsEvremexUser() As List(Of ProduitNational)
        Get
            Return Me._listeProduitsEvremexUser
        End Get
        Set(value As List(Of ProduitNational))
            Me._listeProduitsEvremexUser = value
        End Set
    End Property

    ''' <summary>Whether the mineral-card national products are offered for update to this user; set by the caller before RemplitListeEvremexUser.</summary>
    Public Property validerMAJProduitsEvremex As Boolean

#End Region

#Region "Constructor"

    Public Sub New()

    End Sub

#End Region

#Region "Methods"


    ''' <summary>
    ''' Also resets ListeProduitsRegionaux to an empty list, so any regional products filled earlier
    ''' are dropped.
    ''' </summary>
    Friend Sub RemplitListeEvremex(codeRegion As Integer, listeAllProduitsRegionaux As List(Of ProduitRegional))
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        GestionBase.OpenBaseDeDonnees(False)

        '-- produit mac 
        Me.ListeProduitsRegionaux = New List(Of ProduitRegional)
        Me.ListeProduitsMAC = New List(Of ProduitRegional)

        Dim listeProduitMAC_tmp As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeAllProduitsRegionauxEtMAC()

        For Each ppn As ProduitRegional In listeProduitMAC_tmp
            ' Only products of the given region with Mineral_carte set are kept. For example, with
            ' codeRegion 5, entries (region 5, true), (5, false) and (7, true) give a MAC list of
            ' one product.
            If (ppn.Code_region = codeRegion AndAlso ppn.Mineral_carte = True) Then
                Dim listeProduitsMac As ProduitRegional = (From source In listeAllProduitsRegionaux
                                   Where source.Code_produit_regional = ppn.Code_produit_regional And source.Code_region = ppn.Code_region
                                   Select source).SingleOrDefault()

                Me.ListeProduitsMAC.Add(ppn)
            End If
        Next

    End Sub


    ''' <summary>
    ''' Fills the regional list and rebuilds the MAC list, so after this call both reflect
    ''' codeRegion.
    ''' </summary>
    Friend Sub RemplitListeRegional(codeRegion As Integer, listeAllProduitsRegionaux As List(Of ProduitRegional))
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        GestionBase.OpenBaseDeDonnees(False)

        '-- produit regional 
        Dim listeProduitsRegio As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeProduitsRegionaux(codeRegion)

        Me.ListeProduitsRegionaux = New List(Of ProduitRegional)
        ' The MAC list is rebuilt here too, with the same rule as RemplitListeEvremex, so
        ' calling both gives the same MAC content.
        Me.ListeProduitsMAC = New List(Of ProduitRegional)

        ' Every product the repository returns for codeRegion is added, with no further filter.
        For Each ppn As ProduitRegional In listeProduitsRegio

            Dim listeProduitsRegionnaux As ProduitRegional = (From source In listeAllProduitsRegionaux
                                          Where source.Code_produit_regional = ppn.Code_produit_regional And source.Code_region = ppn.Code_region
                                          Select source).SingleOrDefault()

            Me.ListeProduitsRegionaux.Add(ppn)

        Next

        '-- produit mac 
        Dim listeProduitMAC_tmp As List(Of ProduitRegional) = ProduitRegionalRepository.GetListeAllProduitsRegionauxEtMAC()

        For Each ppn As ProduitRegional In listeProduitMAC_tmp
            If (ppn.Code_region = codeRegion AndAlso ppn.Mineral_carte = True) Then
                Dim listeProduitsMac As ProduitRegional = (From source In listeAllProduitsRegionaux
                                      Where source.Code_produit_regional = ppn.Code_produit_regional And source.Code_region = ppn.Code_region
                                      Select source).SingleOrDefault()

                Me.ListeProduitsMAC.Add(ppn)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Both national lists are rebuilt from scratch on each call.
    ''' </summary>
    Friend Sub RemplitListeNational()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The full national list is read again by RemplitListeEvremexUser, so each of the two
        ' methods queries the repository on its own.
        Dim listeAllProduitsNationaux As List(Of ProduitNational) = ProduitNationalRepository.GetListeAllElements(-1)

        Me.ListeProduitsNationaux = New List(Of ProduitNational)
        Me.ListeProduitsNationauxVersRegionaux = New List(Of ProduitNational)

        For Each ppn As ProduitNational In listeAllProduitsNationaux
            Dim codeProduit As Integer = ppn.Code_produit_national
            Dim codePays As Integer = ppn.Code_pays

            ' The region code does not depend on ppn, so every product is judged against the same
            ' base region.
            Dim region As Region = RegionModel.GetElementByCode(CODE_REGION_BASE)

            ' When the base region has automatic update, every national product is taken
            ' regardless of category.
            If (Not IsNothing(region) AndAlso region.MAJ_automatique = True) Then
                Me.ListeProduitsNationaux.Add(ppn)
            Else
                ' Otherwise only listed categories pass; with ListeCategoriesAMAJ Nothing, none
                ' do. For example, categories {2} and products in categories 1, 2, 2 give two
                ' products.
                If (Not IsNothing(ListeCategoriesAMAJ) AndAlso ListeCategoriesAMAJ.Contains(ppn.Code_categorie)) Then
                    '-- categorie ayant le droit d'etre mis a jour
                    Me.ListeProduitsNationaux.Add(ppn)
                End If
            End If

            ' This flag is checked separately from the branch above, so a product can sit in both
            ' national lists.
            If (EST_RESPONSABLE_REGION = True) Then
                Me.ListeProduitsNationauxVersRegionaux.Add(ppn)

            End If

        Next

    End Sub

    ''' <summary>
    ''' After this call the list is never Nothing; it is empty unless the flag is set and Icownic is
    ''' False.
    ''' </summary>
    Friend Sub RemplitListeEvremexUser()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If validerMAJProduitsEvremex = True Then
            If GestionInterfaces.ApplicationJalveLio.Icownic = True Then
                ' -- on ne fait rien ici car cela sera tratier dans JalveLio ( machine vendeur )
                Me.ListeProduitsEvremexUser = New List(Of ProduitNational)
            Else
                '-- on recupere la liste de produits Evremex National
                Dim listeAllProduitsNationaux As List(Of ProduitNational) = ProduitNationalRepository.GetListeAllElements(-1)
                '-- on recupere les produit a Maj pour EvreMex
                Me.ListeProduitsEvremexUser = New List(Of ProduitNational)
                For Each ppn As ProduitNational In listeAllProduitsNationaux
                    ' Only mineral-card national products are kept, with no region or category
                    ' filter.
                    If (ppn.Mineral_carte = True) Then
                        Me.ListeProduitsEvremexUser.Add(ppn)
                    End If
                Next
            End If
        Else
            Me.ListeProduitsEvremexUser = New List(Of ProduitNational)
        End If

    End Sub

    ''' <summary>
    ''' True as soon as one of the five lists holds at least one entry; the order of checks changes
    ''' only which branch returns, not the result.
    ''' </summary>
    Friend Function MAJExist() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If Not (IsNothing(Me.ListeProduitsRegionaux)) AndAlso Me.ListeProduitsRegionaux.Count > 0 Then
            Return True
        ElseIf Not (IsNothing(Me.ListeProduitsNationaux)) AndAlso Me.ListeProduitsNationaux.Count > 0 Then
            Return True
        ElseIf Not (IsNothing(Me.ListeProduitsNationauxVersRegionaux)) AndAlso Me.ListeProduitsNationauxVersRegionaux.Count > 0 Then
            Return True
        ElseIf Not (IsNothing(Me.ListeProduitsMAC)) AndAlso Me.ListeProduitsMAC.Count > 0 Then
            Return True
        ElseIf Not (IsNothing(Me.ListeProduitsEvremexUser)) AndAlso Me.ListeProduitsEvremexUser.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' New lists are assigned rather than cleared, so a list already handed out by a getter keeps
    ''' its contents.
    ''' </summary>
    Friend Sub NettoyerListes()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Me.ListeProduitsMAC = New List(Of ProduitRegional)
        Me.ListeProduitsNationaux = New List(Of ProduitNational)
        Me.ListeProduitsNationauxVersRegionaux = New List(Of ProduitNational)
        Me.ListeProduitsRegionaux = New List(Of ProduitRegional)
        Me.ListeProduitsEvremexUser = New List(Of ProduitNational)
    End Sub

#End Region

End Class
