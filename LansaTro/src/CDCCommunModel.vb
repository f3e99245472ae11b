''' <summary>
''' Abstract base for specification models that drives loading, saving and deleting of three related
''' lists through template methods. EnregistrerListes, SupprimerListes and ChargerListes call the
''' derived overrides in a fixed order, and skip the production list whenever HorsRation is True.
''' The product hooks are empty overridables, so a subclass without products does not need to
''' implement them. CopierDepuis fills a temporary regional or national model from the given record,
''' then hands that model to the matching override for copying.
''' </summary>
Public MustInherit Class CDCCommunModel

#Region "membres"

    ''' <summary>
    ''' When True, production lists are not loaded, saved or deleted by the list routines below.
    ''' </summary>
    Private _horsRation As Boolean

#End Region

#Region "Proiriété"

    Public Property HorsRation() As Boolean
        Get
            Return _horsRation
        End Get
        Set(ByVal value As Boolean)
            _horsRation = value
        End Set
    End Property

#End Region

#Region "Constructeur"

    Protected Sub New()

    End Sub

#End Region

#Region "Enregistrer"

    Friend MustOverride Function Enregistrer() As Boolean
    ''' <summary>
    ''' An exception in any step stops the remaining steps; it is logged and the log is sent, and
    ''' nothing is returned to or rethrown at the caller.
    ''' </summary>
    Friend Sub EnregistrerListes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            If Not HorsRation Then
                SauvegarderProductions()
            End If
            SauvegarderProduits()
            SauvegarderNutriments()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
        End Try
    End Sub

#End Region

#Region "EnregistrerList"


    Friend MustOverride Sub SauvegarderProductions()
    Friend MustOverride Sub SupprimerProductions()

    Friend Overridable Sub SauvegarderProduits()

    End Sub
    Friend Overridable Sub SupprimerProduits()

    End Sub

    Friend MustOverride Sub SauvegarderNutriments()
    Friend MustOverride Sub SupprimerNutriments()
    Friend MustOverride Function Valider() As Boolean


#End Region

#Region "supprimer"

    Friend MustOverride Function Supprmer(elementSelectionne As EvremexCDCCommun) As Boolean
    ''' <summary>
    ''' Returns True only when every deletion step finishes without an exception; otherwise the
    ''' later steps are skipped, the error is logged and False is returned.
    ''' </summary>
    Friend Function SupprimerListes() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            If Not HorsRation Then
                SupprimerProductions()
            End If
            SupprimerProduits()
            SupprimerNutriments()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionApplication.EnvoieLog(False, False)
            Return False
        End Try
    End Function

#End Region

#Region "editer"

    Friend MustOverride Function Modifier(elementSelectionne As EvremexCDCCommun) As EvremexCDCCommun

#End Region

#Region "Creer"

    Friend MustOverride Function Ajouter() As EvremexCDCCommun

#End Region

#Region "Charger"
    Public MustOverride Function ModificationsApportee() As Boolean

    ''' <summary>
    ''' Unlike saving and deleting, this has no exception handling, so errors reach the caller;
    ''' nutrients load before products here, while saving handles products first.
    ''' </summary>
    Friend Sub ChargerListes()

        If Not HorsRation Then
            ChargerListeProductions()
        End If
        ChargerListeNutriments()
        ChargerListeProduits()
    End Sub

    Friend MustOverride Sub ChargerListeNutriments()
    Friend MustOverride Sub ChargerListeProductions()

    Friend Overridable Sub ChargerListeProduits()

    End Sub
    Friend MustOverride Function ChargerListeCDC() As IEnumerable(Of EvremexCDCCommun)

#End Region

#Region "copie"
    Friend MustOverride Sub CopierDepuisModeleNational(modele As CDCNationalModel)

    Friend MustOverride Sub CopierDepuisModeleRegional(modele As CDCRegionalModel)
    ''' <summary>
    ''' A location other than REGIONAL or NATIONAL matches no case, so nothing is copied.
    ''' </summary>
    Friend Sub CopierDepuis(copie As EvremexCDCCommun, location As Declarations.Location)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Select Case location
            Case Declarations.Location.REGIONAL
                Dim modele As New CDCRegionalModel
                modele.Modifier(copie)
                CopierDepuisModeleRegional(modele)
                Exit Sub
            Case Declarations.Location.NATIONAL
                Dim modele As New CDCNationalModel
                modele.Modifier(copie)
                CopierDepuisModeleNational(modele)
        End Select

    End Sub
#End Region

#Region "matière première"
    Friend Overridable Sub AjouterMP()

    End Sub
    Friend Overridable Sub SupprimerMP(mp As EvremexCDCRegionalProduitRegional)

    End Sub

#End Region


End Class
