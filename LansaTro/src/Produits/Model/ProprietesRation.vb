' Holds a product's ration-side settings: a Prix object and an ingestibility with the flag that
' activates it. Price operations are forwarded to the Prix given to the constructor, which must
' not be Nothing when they are used. CopierDepuis, Valider, EstIdentique and Clone handle the
' ingestibility and the price together. Clone gives a copy with its own ingestibility and price
' instances.
Imports System.Reflection
Imports LansaTro.Enumerations
Imports LansaTro.GestionTraductions


Namespace Produits.Model
    Public Class ProprietesRation
        Implements ICloneable

#Region "Propriétés"

        '
        Private ReadOnly _prix As Prix
        ''' <summary>
        ''' Held by reference. SetIngestibilite and CopierDepuis store the caller's instance, so two
        ''' objects can share one Ingestibilite, which has no setters.
        ''' </summary>
        Private _ingestibilite As Ingestibilite
        Private _ingestibiliteActive As Boolean
        Private _CodeCalcul As Integer?

        Public ReadOnly Property Prix As Prix
            Get
                Return _prix
            End Get
        End Property

        Public ReadOnly Property Ingestibilite As Ingestibilite
            Get
                Return _ingestibilite
            End Get
        End Property

        Public ReadOnly Property IngestibiliteActive As Boolean
            Get
                Return _ingestibiliteActive
            End Get
        End Property

        Public ReadOnly Property CodeCalcul As Integer?
            Get
                Return _CodeCalcul
            End Get
        End Property
#End Region


#Region "Constructeur"
        '
        ''' <summary>
        ''' Constructeur
        ''' </summary>
        Public Sub New(prix As Prix, ingestibilite As Ingestibilite, ingestibiliteActive As Boolean)
            _ingestibilite = ingestibilite
            _ingestibiliteActive = ingestibiliteActive
            _prix = prix
        End Sub
#End Region

#Region "Méthodes publiques"

#End Region


#Region "Méthodes internes"
        '
        Friend Sub SetPrixExprimeEnMs(value As Boolean)
            ' Every price forwarder reads _prix directly. Because the field is ReadOnly, the only
            ' Prix is the one passed to the constructor.
            _prix.SetPrixExprimeEnMs(value)
        End Sub

        Friend Sub SetIngestibilite(value As Ingestibilite)
            _ingestibilite = value
        End Sub
        Friend Function GetIngestibilite() As Ingestibilite
            Return _ingestibilite
        End Function
        '
        Friend Sub SetIngestibiliteActive(value As Boolean)
            _ingestibiliteActive = value
        End Sub
        Friend Function GetIngestibiliteActive() As Boolean
            Return _ingestibiliteActive
        End Function
        '
        ''' <summary>
        ''' Retourne le prix en Affichage.
        ''' </summary>
        Friend Function GetPrixAffichage() As String
            Return _prix.GetPrixAffichage
        End Function
        '
        Friend Sub SetPrixAffichage(value As System.Nullable(Of Single))
            _prix.SetPrixAffichage(value)
        End Sub
        '
        Friend Function GetPrixMsChoisi() As Boolean
            Return _prix.GetPrixMsChoisi
        End Function
        '
        Friend Sub SetPrixMsChoisi(value As Boolean)
            _prix.SetPrixMsChoisi(value)
        End Sub
        '
        Friend Function GetPrixMbChoisi() As Boolean
            Return _prix.GetPrixMbChoisi
        End Function
        '
        Friend Sub SetPrixMbChoisi(value As Boolean)
            _prix.SetPrixMbChoisi(value)
        End Sub

        '
        Friend Sub SetValeurMS(valeur As Single)
            _prix.SetValeurMS(valeur)
        End Sub

        ''' <summary>
        ''' Copie les propriétés du produit indiqué dans le produit courant.
        ''' </summary>
        Friend Sub CopierDepuis(proprietesRation As ProprietesRation)
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            SetIngestibilite(proprietesRation.Ingestibilite)
            SetIngestibiliteActive(proprietesRation.IngestibiliteActive)
            ' Writes the price choice and displayed value into this object's own Prix rather than
            ' replacing it. The source's MB price choice is not copied.
            SetPrixMsChoisi(proprietesRation.GetPrixMsChoisi)
            ' An empty displayed price is skipped and the current one is kept. Otherwise CSng
            ' converts the text using the current culture; for example, "12,5" under a French
            ' culture gives 12.5, and text that is not a number throws InvalidCastException.
            If (proprietesRation.GetPrixAffichage <> "") Then SetPrixAffichage(CSng(proprietesRation.GetPrixAffichage))
        End Sub

        '
        ''' <summary>
        ''' Valide que le produit est cohérent avec les règles métier actuelles.
        ''' </summary>
        Friend Function Valider() As Boolean
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            ' The translated message is the only effect: the function returns True whether or not
            ' the message was shown.
            If _ingestibiliteActive AndAlso IsNothing(_ingestibilite) Then
                Call FunctionsApplication.MsgBox(GestionTraduction.Traduire("Vous devez sélectionner l'ingestibilité !", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
            End If
            Return True
        End Function

        Friend Function EstIdentique(proprietesRation As ProprietesRation) As Boolean
            ' Ingestibilities are compared by code only, with ?. giving Nothing when either one is
            ' absent. Two different instances with the same code therefore match, and their name
            ' and value are not compared. The price comparison is delegated to Prix.EstIdentique.
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            'contrôle _IDIngestibilite
            If Not FunctionsApplication.IsEquals(_ingestibilite?.Code, proprietesRation.Ingestibilite?.Code) Then Return False

            'contrôle Ingestibilite
            If Not FunctionsApplication.IsEquals(_ingestibiliteActive, proprietesRation.IngestibiliteActive) Then Return False

            'contrôle Prix
            If Not _prix.EstIdentique(proprietesRation.Prix) Then Return False

            Return True
        End Function

#End Region

#Region "ICloneable Membres"

        '
        ''' <summary>
        ''' Duplique le produit.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            'Initialisations.
            Dim clonedIngestibilite As Ingestibilite = Nothing
            ' A Boolean initialised with Nothing is False.
            Dim clonedIngestibiliteActive As Boolean = Nothing
            Dim clonedPrix As Prix = Nothing

            'Clône l'ingestibilité.
            If Not IsNothing(Me.Ingestibilite) Then
                clonedIngestibilite = DirectCast(Me.Ingestibilite.Clone, Ingestibilite)
            End If

            ' IsNothing on a Boolean value is always False, so the flag is always copied.
            If Not IsNothing(IngestibiliteActive) Then
                clonedIngestibiliteActive = IngestibiliteActive
            End If

            If Not IsNothing(Me.Prix) Then
                ' The new object gets clones of the ingestibility and the price, so later changes
                ' on the copy leave the original alone. An absent ingestibility or price stays
                ' Nothing in the copy.
                clonedPrix = DirectCast(Me.Prix.Clone, Prix)
            End If

            'Création du clone.
            Dim proprietesRation As New ProprietesRation(clonedPrix, clonedIngestibilite, clonedIngestibiliteActive)

            '
            Clone = proprietesRation
        End Function

#End Region
    End Class
End Namespace
