' Holds the technician-side settings of a product: the assigned breeder (Eleveur), the regional
' and obsolete state, and display/transfer/archiving flags. Which constructor is used decides
' whether a breeder is required: Valider enforces it only for instances built with the full
' constructor. After construction, only SetEleveur and CopierDepuis change the state. EstIdentique
' considers just the breeder, regional and obsolete parts.
Namespace Produits.Model
Public Class TechniciensProprietes
    Implements ICloneable
    Private _eleveur As ElementUser

    Private _regional As Boolean

    Private _obsolete As Obsolete

    Private _Transfert_manuel As Boolean

    Private _affiche As Boolean

    Private _Archivage_manuel As Boolean

    ''' <summary>
    ''' Set only by the constructors and kept by Clone. It is False for the default instance and
    ''' True for the full one.
    ''' </summary>
    Private ReadOnly _est_obligatoire As Boolean
    Public ReadOnly Property Eleveur As ElementUser
        Get
            Return _eleveur
        End Get
    End Property

    Public ReadOnly Property Regional As Boolean
        Get
            Return _regional
        End Get

    End Property

    Public ReadOnly Property Obsolete As Obsolete
        Get
            Return _obsolete
        End Get
    End Property

    Public ReadOnly Property Transfert_manuel As Boolean
        Get
            Return _Transfert_manuel
        End Get

    End Property

    Public ReadOnly Property Affiche As Boolean
        Get
            Return _affiche
        End Get
    End Property

    Public ReadOnly Property Archivage_manuel As Boolean
        Get
            Return _Archivage_manuel
        End Get
    End Property

    ''' <summary>
    ''' The default instance has no breeder, is visible, has a not-obsolete Obsolete object and is
    ''' not subject to the breeder check in Valider.
    ''' </summary>
    Public Sub New()

        _eleveur = Nothing
        _regional = False
        _obsolete = New Obsolete(False, Nothing)
        _Transfert_manuel = False
        _affiche = True
        _Archivage_manuel = False
        _est_obligatoire = False
    End Sub
    Public Sub New(eleveur As ElementUser,
                   regional As Boolean,
                   obsolete As Obsolete,
                   Transfert_manuel As Boolean,
                   affiche As Boolean,
                   archivage_manuel As Boolean)

        _eleveur = eleveur
        _regional = regional
        _obsolete = obsolete
        _Transfert_manuel = Transfert_manuel
        _affiche = affiche
        _Archivage_manuel = archivage_manuel

        _est_obligatoire = True
    End Sub

    Public Sub SetEleveur(eleveur As ElementUser)
        _eleveur = eleveur
    End Sub

    ''' <summary>
    ''' Recognises the shared breeder by its exact name "COMMUN". A missing breeder gives False.
    ''' </summary>
    Friend Function EstEleveurCommnun() As Boolean
        If IsNothing(_eleveur) Then Return False
        If _eleveur.Nom = "COMMUN" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' A source with no breeder leaves the current one unchanged. Regional is always reset to False
    ''' rather than copied, and the remaining flags are not touched.
    ''' </summary>
    Friend Sub CopierDepuis(techniciensProprietes As TechniciensProprietes)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(techniciensProprietes.Eleveur) Then

            SetEleveur(techniciensProprietes.Eleveur)
        End If


        _regional = False


    End Sub

    ''' <summary>
    ''' A default-constructed instance always passes. A fully constructed instance fails when its
    ''' breeder is Nothing.
    ''' </summary>
    Friend Function Valider() As Reponse


        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Me._est_obligatoire Then
            If IsNothing(_eleveur) Then Return Reponse.ErreurEleveurVide
        End If

        Return Reponse.OK
    End Function

    ''' <summary>
    ''' Transfert_manuel, Affiche and Archivage_manuel are not compared, so changing only those
    ''' still counts as identical. The ?. operators let a Nothing argument be compared instead of
    ''' throwing.
    ''' </summary>
    Friend Function EstIdentique(techniciensProprietes As TechniciensProprietes) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsEquals(_eleveur?.CodeElement, techniciensProprietes?.Eleveur?.CodeElement) Then Return False
        If Not IsEquals(_regional, techniciensProprietes?.Regional) Then Return False
        If Not IsEquals(_obsolete, techniciensProprietes?.Obsolete) Then Return False
        Return True

    End Function

    ''' <summary>
    ''' The copy shares the breeder and Obsolete objects with the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()

    End Function
End Class
End Namespace
