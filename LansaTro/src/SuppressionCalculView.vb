' Parent view model for the calcul-removal screen, holding one SuppressionCalcuElementlView per
' tab plus a separate SubViewSupression. RenvoieCurrentElement picks the element that serves each
' request, and most members just forward to it. In definitive mode, when ARCHIVAGE_CALCUL is
' False, that element is always SubViewSupression; otherwise it is the tab at IndexOngletChoisi.
' Setting IndexOngletChoisi runs ValiderChangementOnglet, which copies the tab's action and raises
' ActionSupressionChanged. The Visibility properties show or hide the locks, info and Pb panels,
' and each Activer or Desactiver method also sets Etat.EstActive.
Imports System.Windows

Public Class SuppressionCalculView
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' Fixed at construction. True means definitive mode, where the tab list is bypassed entirely.
    ''' </summary>
    Dim _isSuppressionDefinitiv As Boolean = Not ARCHIVAGE_CALCUL

#Region "Donnees"

#Region "Private"

    ''' <summary>
    ''' Indexed by IndexOngletChoisi and starts empty.
    ''' </summary>
    Private _listeSubViews As List(Of SuppressionCalcuElementlView) = New List(Of SuppressionCalcuElementlView)
    Private _SubViewSupression As SuppressionCalcuElementlView = New SuppressionCalcuElementlView()

    Private _affichageSuppressionDefinitivement As Visibility
    Private _affichageArchivage As Visibility
    Private _affichageVerrous As Visibility
    Private _affichageInfo As Visibility
    ''' <summary>
    ''' Only this field is explicitly Collapsed. The other Visibility fields start at the enum
    ''' default, Visible, until Init sets them.
    ''' </summary>
    Private _affichagePb As Visibility = Visibility.Collapsed
    Private _etat As Etat = New Etat()
    Private _indexOngletChoisi As Integer = 0
    Private _actionSuppressionActive As ActionSuppressionEnum = ActionSuppressionEnum.Archiver

#End Region

#End Region

#Region "Evenements"

    ''' <summary>
    ''' Raised after _actionSuppressionActive has been updated, so handlers can read
    ''' ActionSuppressionActive.
    ''' </summary>
    Public Event ActionSupressionChanged()

#End Region


#Region "Propriétés"
#Region "Public"

    Public Property ListeSubViews() As List(Of SuppressionCalcuElementlView)
        Get
            Return _listeSubViews
        End Get
        Set(value As List(Of SuppressionCalcuElementlView))
            _listeSubViews = value
            OnPropertyChanged("ListeSubViews")
        End Set
    End Property

    Public Property SubViewSupression() As SuppressionCalcuElementlView
        Get
            Return _SubViewSupression
        End Get
        Set(value As SuppressionCalcuElementlView)
            _SubViewSupression = value
            OnPropertyChanged("SubViewSupression")
        End Set
    End Property

    Public Property AffichageSuppressionDefinitivement() As Visibility
        Get
            Return _affichageSuppressionDefinitivement
        End Get
        Set(value As Visibility)
            _affichageSuppressionDefinitivement = value
            OnPropertyChanged("AffichageSuppressionDefinitivement")
        End Set
    End Property


    Public Property AffichageArchivage() As Visibility
        Get
            Return _affichageArchivage
        End Get
        Set(value As Visibility)
            _affichageArchivage = value
            OnPropertyChanged("AffichageArchivage")
        End Set
    End Property

    Public Property AffichageVerrous() As Visibility
        Get
            Return _affichageVerrous
        End Get
        Set(value As Visibility)
            _affichageVerrous = value
            OnPropertyChanged("AffichageVerrous")
        End Set
    End Property

    Public Property AffichageInfo() As Visibility
        Get
            Return _affichageInfo
        End Get
        Set(value As Visibility)
            _affichageInfo = value
            OnPropertyChanged("AffichageInfo")
        End Set
    End Property


    Public Property AffichagePb() As Visibility
        Get
            Return _affichagePb
        End Get
        Set(value As Visibility)
            _affichagePb = value
            OnPropertyChanged("AffichagePb")
        End Set
    End Property

    Public Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(value As Etat)
            _etat = value
            OnPropertyChanged("Etat")
        End Set
    End Property


    ''' <summary>
    ''' Notifies and then revalidates, so every tab switch re-reads the action of the newly selected
    ''' element.
    ''' </summary>
    Public Property IndexOngletChoisi() As Integer
        Get
            Return _indexOngletChoisi
        End Get
        Set(value As Integer)
            _indexOngletChoisi = value
            OnPropertyChanged("IndexOngletChoisi")
            ValiderChangementOnglet()
        End Set
    End Property

    ''' <summary>
    ''' Raises no change notification; listeners learn of changes through ActionSupressionChanged.
    ''' </summary>
    Public Property ActionSuppressionActive() As ActionSuppressionEnum
        Get
            Return _actionSuppressionActive
        End Get
        Set(value As ActionSuppressionEnum)
            _actionSuppressionActive = value
        End Set
    End Property

#End Region


#End Region

#Region "Methodes"

#Region "Internal"

    ''' <summary>
    ''' Shows exactly one of the archiving view and the definitive-deletion view, depending on the
    ''' mode, and hides the info and locks panels.
    ''' </summary>
    Friend Sub Init()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _isSuppressionDefinitiv = False Then
            AffichageSuppressionDefinitivement = Visibility.Collapsed
            AffichageArchivage = Visibility.Visible
        Else
            AffichageSuppressionDefinitivement = Visibility.Visible
            AffichageArchivage = Visibility.Collapsed
        End If

        AffichageInfo = Visibility.Collapsed
        AffichageVerrous = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Number of calculs queued on the current element. Expects its ListeChoisi to exist.
    ''' </summary>
    Friend Function GetQuantiteAction() As Integer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return RenvoieCurrentElement().ListeChoisi.Count
    End Function

#End Region

#Region "Public"

    ''' <summary>
    ''' Outside definitive mode it returns silently when no tab matches the index, so no event is
    ''' raised for an out-of-range index. In definitive mode it always proceeds, using
    ''' SubViewSupression's action.
    ''' </summary>
    Public Sub ValiderChangementOnglet()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not _isSuppressionDefinitiv AndAlso (IsNothing(ListeSubViews) OrElse ListeSubViews.Count <= IndexOngletChoisi) Then
            Return
        End If

        _actionSuppressionActive = RenvoieCurrentElement().ActionSuppression
        RaiseEvent ActionSupressionChanged()
    End Sub

    ''' <summary>
    ''' Shows the locks panel and sets Etat.EstActive to False; DesactiverVerrous reverses both.
    ''' </summary>
    Public Sub ActiverVerrous()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        AffichageVerrous = Visibility.Visible
        [Etat].EstActive = False
    End Sub

    Public Sub ActiverInfo()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        AffichageInfo = Visibility.Visible
        [Etat].EstActive = False
    End Sub

#End Region


#End Region

#Region "Methodes"


    ''' <summary>
    ''' Reloads every tab and SubViewSupression and empties their queues, so after an action each
    ''' list matches what the model returns and nothing stays queued.
    ''' </summary>
    Friend Sub RafraichitListesCalcul()
        For Each element As SuppressionCalcuElementlView In ListeSubViews
            element.RafraichitListesCalcul()
            element.NettoyerListeChoisi()
        Next

        SubViewSupression.RafraichitListesCalcul()
        SubViewSupression.NettoyerListeChoisi()
    End Sub

    ''' <summary>
    ''' Count of calculs the current element's last deletion did not remove. It is 0 if that element
    ''' has never deleted anything.
    ''' </summary>
    Friend Function GetQuantiteElementsPasSupprime() As Integer
        Return RenvoieCurrentElement().ListeCalculsPasSupprime.Count
    End Function

    Friend Function GetListeElementsPasSupprime() As List(Of Calcul)
        Return RenvoieCurrentElement().ListeCalculsPasSupprime
    End Function


#End Region


#Region "Methodes"
#Region "Public"


    Public Sub ActiverPb()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            AffichagePb = Visibility.Visible
            [Etat].EstActive = False
    End Sub

    Public Sub DesactiverVerrous()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        AffichageVerrous = Visibility.Collapsed
        [Etat].EstActive = True
    End Sub

    ''' <summary>
    ''' Sets EstActive back to True even if the locks or Pb panel is still shown.
    ''' </summary>
    Public Sub DesactiverInfo()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        AffichageInfo = Visibility.Collapsed
        [Etat].EstActive = True
    End Sub


    Public Sub DesactiverPb()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        AffichagePb = Visibility.Collapsed
        [Etat].EstActive = True
    End Sub


#End Region

#Region "Private"

    ''' <summary>
    ''' Selection rule. In definitive mode it returns SubViewSupression. Otherwise it returns the
    ''' tab at IndexOngletChoisi when that index exists, and falls back to SubViewSupression when it
    ''' does not. For example, with 3 tabs, index 2 gives the third tab and index 3 gives
    ''' SubViewSupression.
    ''' </summary>
    Private Function RenvoieCurrentElement() As SuppressionCalcuElementlView

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _isSuppressionDefinitiv Then
            Return SubViewSupression
        End If

        If IsNothing(ListeSubViews) = False AndAlso ListeSubViews.Count > IndexOngletChoisi Then
            Return ListeSubViews(IndexOngletChoisi)
        End If

        Return SubViewSupression
    End Function


#End Region


#End Region


#Region "Functions"
#Region "Public"

    Public Function RenvoieRationSelectionne() As Calcul
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return RenvoieCurrentElement.RenvoieRationSelectionne
    End Function

    Public Function RenvoieMessagePatience() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return RenvoieCurrentElement.MessagePatience
    End Function

    Friend Function ValiderAction() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return RenvoieCurrentElement.ValiderAction()
    End Function

    Friend Function RenvoieMessageAction() As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return RenvoieCurrentElement.RenvoieMessageAction()
    End Function

    ''' <summary>
    ''' Shows the Pb panel and sets EstActive to False before the element's action runs with the
    ''' worker.
    ''' </summary>
    Friend Sub EffectuerAction(ByVal worker As System.ComponentModel.BackgroundWorker)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ActiverPb()
        RenvoieCurrentElement.EffectuerAction(worker)
    End Sub

    Friend Sub NettoyerElementsPasSuprrimer()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
    End Sub

#End Region


#End Region

End Class
