' Maps a product row for LINQ to SQL and checks a product before it is saved. Each column property
' writes its backing field and raises PropertyChanged only when the value really changes. The two
' association properties hold the related LettreCarte and Gamme entities next to their nullable
' key columns. Valider normalises the name, checks it for duplicates in PRODUIT (and in
' PRODUIT_REGIONAL for new products), requires a category and a breeder, and then fills in base
' user, region and default values. It returns False at the first failed check, after showing an
' error message.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Windows

Partial Public Class Produit
    Inherits ProduitCommun

#Region "Attributes"
    Private _Color As String
    Private _Code_produit As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    ''' <summary>
    ''' Nullable key column that LettreCarteX joins on; Nothing means no letter card is linked.
    ''' </summary>
    Private _Code_lettre_carte As Nullable(Of Integer)
    ''' <summary>
    ''' EntityRef wrapper that LINQ to SQL fills for the LettreCarteX association through its
    ''' Storage name.
    ''' </summary>
    Private _LettreCarteX As EntityRef(Of LettreCarte)
    Private _Code_categorie As Integer
    Private _Nom As String
    Private _Prix_kg As Nullable(Of Single)
    Private _Compose As Nullable(Of Boolean)
    Private _Myriade As Nullable(Of Boolean)
    Private _Surtaxe As Nullable(Of Single)
    Private _Obsolete As Boolean
    Private _Cultivable As Nullable(Of Boolean)
    Private _Code_gamme As Nullable(Of Integer)
    ''' <summary>
    ''' EntityRef wrapper behind GammeX, joined on Code_gamme.
    ''' </summary>
    Private _GammeX As EntityRef(Of Gamme)
    Private _Code_gamme_mineral As Nullable(Of Integer)
#End Region


#Region "Propriétés"

    ''' <summary>
    ''' Code_produit, Code_user and Code_region_user together form the composite primary key, so all
    ''' three identify a row.
    ''' </summary>
    <Column(Storage:="_Code_produit", IsPrimaryKey:=True)> _
    Public Property Code_produit() As Integer
        Get
            Return _Code_produit
        End Get
        Set(ByVal value As Integer)
            ' IsEquals guards the notification, so assigning the current value raises no
            ' PropertyChanged.
            If Not IsEquals(_Code_produit, value) Then
                _Code_produit = value
                OnPropertyChanged("Code_produit")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_user, value) Then
                _Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Valider overwrites this key part with CODE_REGION_BASE, so every validated product has the
    ''' same value here.
    ''' </summary>
    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region_user, value) Then
                _Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_lettre_carte")> _
    Public Property Code_lettre_carte() As Nullable(Of Integer)
        Get
            Return _Code_lettre_carte
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_lettre_carte, value) Then
                _Code_lettre_carte = value
                OnPropertyChanged("Code_lettre_carte")
            End If
        End Set
    End Property

    <Association(Storage:="_LettreCarteX", ThisKey:="Code_lettre_carte")> _
    Public Property LettreCarteX() As LettreCarte
        Get
            Return Me._LettreCarteX.Entity
        End Get
        Set(ByVal value As LettreCarte)
            ' Setting Nothing clears the entity but leaves _Code_lettre_carte unchanged, because
            ' the key is copied only for a non-null value.
            Me._LettreCarteX.Entity = value
            If (Not IsNothing(value)) Then
                ' Writes the backing field directly, so no PropertyChanged is raised for
                ' Code_lettre_carte.
                _Code_lettre_carte = Me._LettreCarteX.Entity.Code_lettre_carte
            End If
        End Set
    End Property

    <Column(Storage:="_Prix_ms", CanBeNull:=False)> _
    Public Property Prix_ms() As Boolean
        Get
            Return _Prix_ms
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Prix_ms, value) Then
                _Prix_ms = value
                OnPropertyChanged("Prix_ms")
            End If
        End Set
    End Property

    <Column(Storage:="_Compose")> _
    Public Property Compose() As Nullable(Of Boolean)
        Get
            Return _Compose
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Compose, value) Then
                _Compose = value
                OnPropertyChanged("Compose")
            End If
        End Set
    End Property

    <Column(Storage:="_Myriade")> _
    Public Property Myriade() As Nullable(Of Boolean)
        Get
            Return _Myriade
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not IsEquals(_Myriade, value) Then
                _Myriade = value
                OnPropertyChanged("Myriade")
            End If
        End Set
    End Property

    <Column(Storage:="_Surtaxe")> _
    Public Property Surtaxe() As Nullable(Of Single)
        Get
            Return _Surtaxe
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Surtaxe, value) Then
                _Surtaxe = value
                OnPropertyChanged("Surtaxe")
            End If
        End Set
    End Property

    <Column(Storage:="_Cultivable")> _
    Public Property Cultivable() As Nullable(Of Boolean)
        Get
            Return _Cultivable
        End Get
        Set(value As Nullable(Of Boolean))
            If Not IsEquals(_Cultivable, value) Then
                _Cultivable = value
                OnPropertyChanged("Cultivable")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_gamme")> _
    Public Property Code_gamme() As Nullable(Of Integer)
        Get
            Return _Code_gamme
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_gamme, value) Then
                _Code_gamme = value
                OnPropertyChanged("Code_gamme")
            End If
        End Set
    End Property

    <Association(Storage:="_GammeX", ThisKey:="Code_gamme")> _
Public Property GammeX() As Gamme
        Get
            Return Me._GammeX.Entity
        End Get
        Set(ByVal value As Gamme)
            ' Only the entity reference is set here; Code_gamme keeps whatever value it had.
            Me._GammeX.Entity = value
        End Set
    End Property

#End Region

    Public Function Valider(Optional ByVal modification As Boolean = False, Optional ByVal estCopie As Boolean = False) As Boolean
        ' Strips accents, upper-cases and trims the name before any check, so "  éclair " becomes
        ' "ECLAIR" and every later comparison uses this form.
        Nom = Trim(UCase(TraitementChaines.SansAccents(Nom)))
        If Len(Nom) = 0 Then
            StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de produit correct")
            Return False
        Else
            If modification Then
                Dim nomExistant, codeExistant As String
                ' Reads the name stored for this product's own code, so it can be compared with
                ' the edited name.
                nomExistant = GestionDonnees.RenvoieNom(CStr(Code_produit), "PRODUIT", "", "", "", False, True, False, "")
                codeExistant = GestionDonnees.RenvoieCode(Nom, "PRODUIT", "", "", False, True)
                ' A code is found for the name and it belongs to another product. For example,
                ' product 12 is being edited and RenvoieCode returns "15".
                If codeExistant <> "" And codeExistant <> Code_produit.ToString Then
                    If Trim(UCase(TraitementChaines.SansAccents(nomExistant))) = Nom Then
                        ' If the stored name of this product normalises to the same Nom, its
                        ' stored spelling is kept and validation continues. For example, stored
                        ' "Éclair" gives "ECLAIR", which equals Nom.
                        Nom = nomExistant
                    Else
                        StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                        Return False
                    End If
                End If
            Else
                ' For a new product, any code found for the normalised name means it is a
                ' duplicate.
                If GestionDonnees.RenvoieCode(Nom, "PRODUIT", "", "", False, True) <> "" Then
                    StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            End If
            ' An empty origin defaults to "T" before the remaining checks.
            If Origine = "" Then Origine = "T"
            ' The PRODUIT_REGIONAL check is skipped when editing or copying, so only brand-new
            ' products are compared with client products.
            If Not modification AndAlso Not estCopie AndAlso GestionDonnees.RenvoieCode(Nom, "PRODUIT_REGIONAL", "", "", False, True) <> "" Then
                StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_PRODUIT_DOUBLON, "clients")
                Return False
            Else
                ' A product whose CategorieX is Nothing is rejected here.
                If IsNothing(CategorieX) Then
                    StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "la catégorie")
                    Return False
                Else
                    ' A breeder is required after the category, and the first missing one stops
                    ' validation.
                    If IsNothing(EleveurX) Then
                        StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "l'éleveur")
                        Return False
                    Else
                        If Compose And Myriade Then
                            StandardMessages.AfficherMessageErreur(TypeMessage.ERREUR_PRODUIT_COMPOSE_MYRIADE, "")
                        Else
                            Surtaxe = 0
                        End If
                        If IsNothing(TechnicienX) Then
                            ' If assigning the base technician throws, the error is logged and
                            ' validation continues without failing.
                            Try
                                Code_technicien = CODE_TECHNICIEN_BASE
                            Catch ex As Exception
                                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                            End Try
                        End If
                        ' Both key parts are forced to base values whatever the caller set, so
                        ' they must not be relied on to carry user input.
                        Code_user = CODE_TECHNICIEN_BASE
                        Code_region_user = CODE_REGION_BASE
                        Code_region = CODE_REGION_BASE
                        ' RegionX is reloaded after Code_region is set, so the entity and its key
                        ' point to the same base region.
                        RegionX = RegionModel.GetElementByCode(Code_region.Value)
                        ' Nullable flags that are still unset get defaults, so the row is saved
                        ' with False and 0 rather than nulls.
                        If IsNothing(Regional) Then Regional = False
                        If IsNothing(Code_ingestibilite) Then Code_ingestibilite = 0
                        Return True
                    End If
                End If
            End If
        End If
    End Function

    ' No value anywhere in the program: chosen past the statuts 0 to 3 the rows use.
    Public Enum StatutProduit As Byte
        ''' <summary>
        ''' Byte is the underlying type, so status values must stay within 0 to 255.
        ''' </summary>
        NP_ORIGINE_NATIONALE = 4
    End Enum

End Class
