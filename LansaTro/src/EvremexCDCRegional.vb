' Maps a regional CDC record for one region, together with the editing state used to pick at most
' five regional products for it. AjouterMP and SupprimerMP flip a product's selected flag.
' ValiderQuantiteMP then recounts ListeProduitChoisi to enable or disable further choices, and
' both methods raise notifications for the two product lists and the availability flag.
' ValideParEntity checks nutrient bounds and product quantities, EstEgal compares this record
' against another instance, and CopyFrom overwrites it by reflection.
Imports System.ComponentModel
Imports System.Data.Linq.Mapping
Imports System.Windows.Forms
Imports System.Reflection

''' <summary>
''' Row of EVREMEX_CDC_REGIONAL, keyed by regional code and region. It also holds nutrient limits
''' and up to five chosen regional products.
''' </summary>
<Table(Name:="EVREMEX_CDC_REGIONAL")>
Public Class EvremexCDCRegional
    Inherits EvremexCDCCommun

    Private _Code_evremex_CDC_regional As Integer
    <Column(Storage:="_Code_evremex_CDC_regional", IsPrimaryKey:=True, Name:="Code_evremex_CDC_regional")>
    Public Overrides Property Code_evremex_CDC() As Integer
        Get
            Return _Code_evremex_CDC_regional
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_CDC_regional, value) Then
                _Code_evremex_CDC_regional = value
                OnPropertyChanged("Code_evremex_CDC")
            End If
        End Set
    End Property

    Private _Code_region As Integer
    <Column(Storage:="_Code_region", IsPrimaryKey:=True)>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    Private _cdc_ration As Boolean
    <Column(Storage:="_cdc_ration", IsPrimaryKey:=False, CanBeNull:=False)>
    Public Overrides Property CDC_ration() As Boolean
        Get
            Return Me._cdc_ration
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_cdc_ration, value) Then
                _cdc_ration = value
                OnPropertyChanged("CDC_ration")
            End If
        End Set
    End Property

    Private _Nom As String
    <Column(Storage:="_Nom")>
    Public Overrides Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
                OnElementChanged()
            End If
        End Set
    End Property

    Private _Affiche As Boolean
    <Column(Storage:="_Affiche", CanBeNull:=False)>
    Public Overrides Property Affiche() As Boolean
        Get
            Return _Affiche
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Affiche, value) Then
                _Affiche = value
                OnPropertyChanged("Affiche")
                OnElementChanged()
            End If
        End Set
    End Property

    Private _Statut As System.Nullable(Of Byte)
    <Column(Storage:="_Statut")>
    Public Overrides Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' MPChoisi and ChoixMPDisponible carry no Column attribute, so they are not mapped to the
    ''' table.
    ''' </summary>
    Private _MPChoisi As EvremexCDCRegionalProduitRegional
    Public Property MPChoisi() As EvremexCDCRegionalProduitRegional
        Get
            Return _MPChoisi
        End Get
        Set(ByVal value As EvremexCDCRegionalProduitRegional)
            If Not IsEquals(_MPChoisi, value) Then
                _MPChoisi = value
                OnPropertyChanged("MPChoisi")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The flag starts True, so a new record allows choosing products until ValiderQuantiteMP runs.
    ''' </summary>
    Private _choixMPDisponible As Boolean = True
    Public Property ChoixMPDisponible() As Boolean
        Get
            Return _choixMPDisponible
        End Get
        Set(ByVal value As Boolean)
            _choixMPDisponible = value
            OnPropertyChanged("ChoixMPDisponible")
        End Set
    End Property

    Friend Overrides ReadOnly Property GetNomTableBase() As String
        Get
            Return "EVREMEX_CDC_REGIONAL"
        End Get
    End Property

    Friend Sub AjouterMP()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' MPChoisi must be set before this call; if it is Nothing, this line throws.
        _MPChoisi.Etat.EstSelectionne = True
        ValiderQuantiteMP()
        OnPropertyChanged("ListeProduitsAChoisir")
        OnPropertyChanged("ListeProduitChoisi")
        OnPropertyChanged("ChoixMPDisponible")
    End Sub

    Friend Sub SupprimerMP(ByVal mp As EvremexCDCRegionalProduitRegional)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        mp.Etat.EstSelectionne = False
        ValiderQuantiteMP()
        OnPropertyChanged("ListeProduitsAChoisir")
        OnPropertyChanged("ListeProduitChoisi")
        OnPropertyChanged("ChoixMPDisponible")
    End Sub

    Private Sub ValiderQuantiteMP()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' The cap is five: with four chosen products, choosing stays available; with five, it is
        ' turned off.
        If Me.ListeProduitChoisi.Count < 5 Then
            ChoixMPDisponible = True
        Else
            ChoixMPDisponible = False
        End If
    End Sub

    Friend Overrides Function ValideParEntity(ByVal horsration As Boolean) As Boolean
        For Each n In ListeNutriments
            ' Comparing Single? values where either side is Nothing gives Nothing, which If treats
            ' as False, so a missing bound is never rejected. Mini 10 with Maxi 5 shows the
            ' message and returns False.
            If n.Mini > n.Maxi Then
                MsgBox(n.NutrimentX.Nom & " : " & Traduire("La valeur mini ne peut être supérieur à valeur maxi !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        Next

        For Each p In ListeProduitChoisi
            ' The checks run in order and stop at the first failure, so each call shows at most
            ' one message. A chosen product with quantity 0 fails even when horsration is False.
            If p.Quantite = 0 Then
                MsgBox(p.ProduitX.Nom & " : " & Traduire("Attention, vous devez renseigner une valeur non nulle !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        Next

        ' The total is capped only when horsration is True. Quantities 600 and 500 sum to 1100 and
        ' fail, while a total of exactly 1000 passes.
        If horsration Then
            Dim cpt As Single = 0
            For Each p In ListeProduitChoisi
                cpt += p.Quantite
            Next

            If cpt > 1000 Then
                MsgBox(Traduire("Attention, la somme des MP ne peut être supérieur à 1000 !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        End If

        Return True
    End Function

    Friend Function EstEgal(ByVal elementSource As EvremexCDCRegional) As Boolean
        If Not elementSource.Code_evremex_CDC = Code_evremex_CDC Then Return False
        If Not elementSource.Nom = Nom Then Return False
        If Not elementSource.Affiche = Affiche Then Return False

        If Not EstStatutChange(elementSource.ListeProductions, Me.ListeProductions, True) Then Return False

        ' Products are compared only when both lists exist: first by count, then position by
        ' position on code, label and quantity, so a reordering counts as a difference.
        If Not IsNothing(elementSource.ListeProduitChoisi) AndAlso Not IsNothing(Me.ListeProduitChoisi) Then
            If Not elementSource.ListeProduitChoisi.Count = Me.ListeProduitChoisi.Count Then Return False

            For index = 0 To elementSource.ListeProduitChoisi.Count - 1
                If Not elementSource.ListeProduitChoisi(index).Code_produit_regional = Me.ListeProduitChoisi(index).Code_produit_regional Then Return False
                If Not elementSource.ListeProduitChoisi(index).Libelle = Me.ListeProduitChoisi(index).Libelle Then Return False
                If Not elementSource.ListeProduitChoisi(index).Quantite = Me.ListeProduitChoisi(index).Quantite Then Return False
            Next
        End If

        If Not IsNothing(elementSource.ListeNutriments) AndAlso Not IsNothing(Me.ListeNutriments) Then
            For index = 0 To elementSource.ListeNutriments.Count - 1
                ' Here the bounds go through IsEquals, whereas the national record uses
                ' Object.Equals. The nutrient loop has no count check, so the two lists must line
                ' up by position.
                If Not IsEquals(elementSource.ListeNutriments(index).Mini, Me.ListeNutriments(index).Mini) Then Return False
                If Not IsEquals(elementSource.ListeNutriments(index).Maxi, Me.ListeNutriments(index).Maxi) Then Return False
            Next
        End If

        Return True
    End Function

    Public Sub CopyFrom(ByRef origin As EvremexCDCRegional)
        If Not IsNothing(origin) Then
            Dim pi() As PropertyInfo

            pi = origin.GetType.GetProperties

            ' As in the national record, every public writable property is copied, which here
            ' includes MPChoisi and ChoixMPDisponible, and a setter that throws is skipped without
            ' notice.
            For Each p In pi
                Try
                    If p.CanWrite Then p.SetValue(Me, p.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

End Class
