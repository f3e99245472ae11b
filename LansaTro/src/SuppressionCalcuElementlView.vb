''' <summary>
''' Backs one operation on saved calculs (archive, retrieve, delete archived, or delete current) as
''' two lists the user moves items between. An InitOnglet method sets the translated captions, the
''' source kind and the action, then loads ListeExistant from the model. DescendreElements and
''' AugmenterElements move grid selections between ListeExistant and ListeChoisi and keep both
''' sorted newest first. ValiderAction and RenvoieMessageAction gate the confirmation, then
''' EffectuerAction hands ListeChoisi to the model method for the action. Most setters raise
''' OnPropertyChanged so bound grids and labels refresh; TypeListeSource and ActionSuppression do
''' not.
''' </summary>
Public Class SuppressionCalcuElementlView
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' Each instance owns its own model; every list load and every archive, retrieve or delete call
    ''' goes through it.
    ''' </summary>
    Dim _suppressionCalculModel As New SuppressionCalculModel

#Region "Propriétés"

#Region "Public"

    ''' <summary>
    ''' Tells RenvoieListeCalculsExistants which stored set to read: Presents for archiving and for
    ''' deleting current calculs, Archive for retrieving and for deleting archived ones. Set only by
    ''' the InitOnglet methods, before the refresh that reads it.
    ''' </summary>
    Private _typeListeSource As SuppressionCalculEnum
    Public Property TypeListeSource() As SuppressionCalculEnum
        Get
            Return _typeListeSource
        End Get
        Set(ByVal value As SuppressionCalculEnum)
            _typeListeSource = value
        End Set
    End Property

    ''' <summary>
    ''' Value that RenvoieMessageAction and EffectuerAction switch on; the parent view copies it
    ''' when the tab changes.
    ''' </summary>
    Private _actionSuppression As ActionSuppressionEnum
    Public Property ActionSuppression() As ActionSuppressionEnum
        Get
            Return _actionSuppression
        End Get
        Set(ByVal value As ActionSuppressionEnum)
            _actionSuppression = value
        End Set
    End Property


    ''' <summary>
    ''' Text the parent returns from RenvoieMessagePatience while the action runs.
    ''' </summary>
    Private _messagePatience As String
    Public Property MessagePatience() As String
        Get
            Return _messagePatience
        End Get
        Set(ByVal value As String)
            _messagePatience = value
            OnPropertyChanged("MessagePatience")
        End Set
    End Property


    Private _entete As String
    Public Property Entete() As String
        Get
            Return _entete
        End Get
        Set(ByVal value As String)
            _entete = value
            OnPropertyChanged("Entete")
        End Set
    End Property

    Private _EnteteListeExistant As String
    Public Property EnteteListeExistant() As String
        Get
            Return _EnteteListeExistant
        End Get
        Set(ByVal value As String)
            _EnteteListeExistant = value
            OnPropertyChanged("EnteteListeExistant")
        End Set
    End Property

    Private _EnteteListeChoisi As String
    Public Property EnteteListeChoisi() As String
        Get
            Return _EnteteListeChoisi
        End Get
        Set(ByVal value As String)
            _EnteteListeChoisi = value
            OnPropertyChanged("EnteteListeChoisi")
        End Set
    End Property


    Private _ToolTipDown As String
    Public Property ToolTipDown() As String
        Get
            Return _ToolTipDown
        End Get
        Set(ByVal value As String)
            _ToolTipDown = value
            OnPropertyChanged("ToolTipDown")
        End Set
    End Property

    Private _ToolTipUp As String
    Public Property ToolTipUp() As String
        Get
            Return _ToolTipUp
        End Get
        Set(ByVal value As String)
            _ToolTipUp = value
            OnPropertyChanged("ToolTipUp")
        End Set
    End Property

    ''' <summary>
    ''' Calculs still available to pick. RafraichitListesCalcul replaces it and the move methods
    ''' edit it in place.
    ''' </summary>
    Private _ListeExistant As List(Of Calcul)
    Public Property ListeExistant() As List(Of Calcul)
        Get
            Return _ListeExistant
        End Get
        Set(ByVal value As List(Of Calcul))
            _ListeExistant = value
            OnPropertyChanged("ListeExistant")
        End Set
    End Property


    ''' <summary>
    ''' Calculs queued for the action. It stays Nothing until the first move or NettoyerListeChoisi,
    ''' and ValiderAction treats Nothing as empty.
    ''' </summary>
    Private _ListeChoisi As List(Of Calcul)
    Public Property ListeChoisi() As List(Of Calcul)
        Get
            Return _ListeChoisi
        End Get
        Set(ByVal value As List(Of Calcul))
            _ListeChoisi = value
            OnPropertyChanged("ListeChoisi")
        End Set
    End Property


    ''' <summary>
    ''' Selection in the grid of existing calculs. DescendreElements does nothing while it is
    ''' Nothing, and RenvoieRationSelectionne prefers it.
    ''' </summary>
    Private _rationChoisi As Calcul = Nothing
    Public Property RationChoisi() As Calcul
        Get
            Return _rationChoisi
        End Get
        Set(ByVal value As Calcul)
            _rationChoisi = value
            OnPropertyChanged("RationChoisi")
        End Set
    End Property


    ''' <summary>
    ''' Selection in the grid of chosen calculs. It gates AugmenterElements and is the fallback in
    ''' RenvoieRationSelectionne.
    ''' </summary>
    Private _rationBasChoisi As Calcul = Nothing
    Public Property RationBasChoisi() As Calcul
        Get
            Return _rationBasChoisi
        End Get
        Set(ByVal value As Calcul)
            _rationBasChoisi = value
            OnPropertyChanged("RationBasChoisi")
        End Set
    End Property


    ''' <summary>
    ''' Written only by the delete branch of EffectuerAction with the calculs the model reports as
    ''' not deleted. It starts as an empty list, so the parent's count reads 0 before any deletion.
    ''' </summary>
    Private _listeCalculsPasSupprime As New List(Of Calcul)

    Public Property ListeCalculsPasSupprime() As List(Of Calcul)
        Get
            Return _listeCalculsPasSupprime
        End Get
        Set(ByVal value As List(Of Calcul))
            _listeCalculsPasSupprime = value
            OnPropertyChanged("ListeCalculsPasSupprime")
        End Set
    End Property

#End Region


#End Region

#Region "Methodes"

#Region "Public"

    ''' <summary>
    ''' Sets source Presents and action Archiver. Both must be set before RafraichitListesCalcul,
    ''' which reads TypeListeSource to choose what to load.
    ''' </summary>
    Public Sub InitOngletArchivage()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Entete = TraitementChaines.Traduire("Archivage de calculs enregistrés", False, False, "")
        EnteteListeExistant = TraitementChaines.Traduire("Calculs présents", False, False, "")
        EnteteListeChoisi = TraitementChaines.Traduire("Calculs à archiver", False, False, "")
        ToolTipDown = TraitementChaines.Traduire("Cliquer pour passer les calculs sélectionnés au dessus dans 'Calculs à archiver'", False, False, "")
        ToolTipUp = TraitementChaines.Traduire("Cliquer pour repasser les calculs sélectionnés au dessous dans 'Calculs présents'", False, False, "")
        MessagePatience = TraitementChaines.Traduire("Patience, archivage en cours...", False, False, "")


        TypeListeSource = SuppressionCalculEnum.Presents
        ActionSuppression = ActionSuppressionEnum.Archiver

        RafraichitListesCalcul()

    End Sub

    ''' <summary>
    ''' Same sequence as archiving, but reads the Archive set and uses action Recuperer.
    ''' </summary>
    Public Sub InitOngletRecuperation()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Entete = TraitementChaines.Traduire("Récupération de calculs archivés", False, False, "")
        EnteteListeExistant = TraitementChaines.Traduire("Calculs archivés", False, False, "")
        EnteteListeChoisi = TraitementChaines.Traduire("Calculs à récupérer", False, False, "")
        ToolTipDown = TraitementChaines.Traduire("Cliquer pour passer les calculs sélectionnés au dessus dans 'Calculs à récupérer'", False, False, "")
        ToolTipUp = TraitementChaines.Traduire("Cliquer pour repasser les calculs sélectionnés au dessous dans 'Calculs archivés'", False, False, "")
        MessagePatience = TraitementChaines.Traduire("Patience, récupération en cours...", False, False, "")

        TypeListeSource = SuppressionCalculEnum.Archive
        ActionSuppression = ActionSuppressionEnum.Recuperer

        RafraichitListesCalcul()
    End Sub

    ''' <summary>
    ''' Reads the Archive set and uses action Supprimer, so only already archived calculs can be
    ''' picked.
    ''' </summary>
    Public Sub InitOngletSuppression()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Entete = TraitementChaines.Traduire("Suppression de calculs archivés", False, False, "")
        EnteteListeExistant = TraitementChaines.Traduire("Calculs archivés", False, False, "")
        EnteteListeChoisi = TraitementChaines.Traduire("Calculs à supprimer", False, False, "")
        ToolTipDown = TraitementChaines.Traduire("Cliquer pour passer les calculs sélectionnés au dessus dans 'Calculs à supprimer'", False, False, "")
        ToolTipUp = TraitementChaines.Traduire("Cliquer pour repasser les calculs sélectionnés au dessous dans 'Calculs archivés'", False, False, "")
        MessagePatience = TraitementChaines.Traduire("Patience, suppression en cours...", False, False, "")


        TypeListeSource = SuppressionCalculEnum.Archive
        ActionSuppression = ActionSuppressionEnum.Supprimer

        RafraichitListesCalcul()
    End Sub

    ''' <summary>
    ''' Returns the existing-grid selection when there is one, otherwise the chosen-grid selection,
    ''' which may itself be Nothing.
    ''' </summary>
    Friend Function RenvoieRationSelectionne() As Calcul
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(RationChoisi) Then
            Return RationBasChoisi
        End If

        Return RationChoisi
    End Function

    ''' <summary>
    ''' Used in the parent's definitive mode. It reads the Presents set with action Supprimer, so
    ''' current calculs are deleted without first being archived.
    ''' </summary>
    Public Sub InitOngletSuppressionDefinitivement()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Entete = TraitementChaines.Traduire("Suppression de calculs enregistrés", False, False, "")
        EnteteListeExistant = TraitementChaines.Traduire("Calculs présents", False, False, "")
        EnteteListeChoisi = TraitementChaines.Traduire("Calculs à supprimer", False, False, "")
        ToolTipDown = TraitementChaines.Traduire("Cliquer pour passer les calculs sélectionnés au dessus dans 'Calculs à supprimer'", False, False, "")
        ToolTipUp = TraitementChaines.Traduire("Cliquer pour repasser les calculs sélectionnés au dessous dans 'Calculs présents'", False, False, "")
        MessagePatience = TraitementChaines.Traduire("Patience, suppression en cours...", False, False, "")

        TypeListeSource = SuppressionCalculEnum.Presents
        ActionSuppression = ActionSuppressionEnum.Supprimer

        RafraichitListesCalcul()
    End Sub

    ''' <summary>
    ''' True only when at least one calcul is queued.
    ''' </summary>
    Friend Function ValiderAction() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If IsNothing(ListeChoisi) OrElse ListeChoisi.Count = 0 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Chooses the singular question when exactly one calcul is queued and the plural otherwise.
    ''' For example, 3 queued under Recuperer gives the "ces calculs" text. Any other action leaves
    ''' the empty string. Expects ListeChoisi to exist, as it does once ValiderAction has returned
    ''' True.
    ''' </summary>
    Friend Function RenvoieMessageAction() As String
        Dim message = ""
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Select Case ActionSuppression
            Case ActionSuppressionEnum.Archiver
                If ListeChoisi.Count = 1 Then
                    message = TraitementChaines.Traduire("Etes-vous sûr de vouloir archiver ce calcul ?", False, False, "")
                Else
                    message = TraitementChaines.Traduire("Etes-vous sûr de vouloir archiver ces calculs ?", False, False, "")
                End If
                Exit Select
            Case ActionSuppressionEnum.Recuperer
                If ListeChoisi.Count = 1 Then
                    message = TraitementChaines.Traduire("Etes-vous sûr de vouloir récupérer ce calcul ?", False, False, "")
                Else
                    message = TraitementChaines.Traduire("Etes-vous sûr de vouloir récupérer ces calculs ?", False, False, "")
                End If
                Exit Select
            Case ActionSuppressionEnum.Supprimer
                If ListeChoisi.Count = 1 Then
                    message = TraitementChaines.Traduire("Etes-vous sûr de vouloir supprimer ce calcul ?", False, False, "")
                Else
                    message = TraitementChaines.Traduire("Etes-vous sûr de vouloir supprimer ces calculs ?", False, False, "")
                End If
                Exit Select
        End Select

        Return message
    End Function

    ''' <summary>
    ''' Calls GestionApplication.ChangerCultureInfo on the thread running this method before any
    ''' model call, then passes ListeChoisi and the worker to the model method matching
    ''' ActionSuppression. Only deletion keeps a result, which the parent later reads through
    ''' GetListeElementsPasSupprime.
    ''' </summary>
    Friend Sub EffectuerAction(ByVal worker As System.ComponentModel.BackgroundWorker)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        GestionApplication.ChangerCultureInfo()
        Select Case ActionSuppression
            Case ActionSuppressionEnum.Archiver
                _suppressionCalculModel.ArchiverElements(ListeChoisi, worker)
                Exit Select
            Case ActionSuppressionEnum.Recuperer
                _suppressionCalculModel.RecupererElements(ListeChoisi, worker)
                Exit Select
            Case ActionSuppressionEnum.Supprimer
                ListeCalculsPasSupprime = _suppressionCalculModel.SupprimerElements(ListeChoisi, worker)
                Exit Select
        End Select
    End Sub

    ''' <summary>
    ''' Replaces ListeExistant with a fresh load for TypeListeSource, so the setter notifies.
    ''' ListeChoisi is left as is, which is why the parent follows this with NettoyerListeChoisi.
    ''' </summary>
    Public Sub RafraichitListesCalcul()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ListeExistant = _suppressionCalculModel.RenvoieListeCalculsExistants(TypeListeSource)
    End Sub

    ''' <summary>
    ''' Assigns a new list instead of clearing the old one, so the setter raises the change
    ''' notification.
    ''' </summary>
    Public Sub NettoyerListeChoisi()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ListeChoisi = New List(Of Calcul)
    End Sub

    ''' <summary>
    ''' Runs only while RationChoisi is set. Moves the passed grid selection into ListeChoisi,
    ''' creating that list on first use, and removes it from ListeExistant.
    ''' </summary>
    Friend Sub DescendreElements(ByVal ListeCalculsGridChoisi As System.Collections.Generic.List(Of Calcul))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)


        If IsNothing(RationChoisi) = False Then
            If IsNothing(ListeChoisi) Then
                ListeChoisi = New List(Of Calcul)
            End If
            ListeChoisi.AddRange(ListeCalculsGridChoisi)

            ' Matching relies on Contains, that is, on the equality Calcul provides.
            ListeExistant.RemoveAll(Function(x) ListeCalculsGridChoisi.Contains(x))
            ' Both lists are rebuilt and reassigned rather than only edited, so their setters fire
            ' and the grids refresh. For example, existing A, B, C (newest to oldest) with B and C
            ' moved gives existing [A] and chosen [B, C].
            ListeExistant = (From x In ListeExistant
                            Order By x.Date_derniere_utilisation Descending).ToList

            ListeChoisi = (From x In ListeChoisi
                          Order By x.Date_derniere_utilisation Descending).ToList
        End If

    End Sub


    ''' <summary>
    ''' Reverse of DescendreElements, gated by RationBasChoisi. It expects ListeChoisi to have been
    ''' created by an earlier move down.
    ''' </summary>
    Friend Sub AugmenterElements(ByVal ListeCalculsGridChoisi As System.Collections.Generic.List(Of Calcul))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If IsNothing(RationBasChoisi) = False Then
            ListeExistant.AddRange(ListeCalculsGridChoisi)
            ListeChoisi.RemoveAll(Function(x) ListeCalculsGridChoisi.Contains(x))

            ' Re-sorting puts returned calculs back in newest-first order among the others, not at
            ' the end, and the reassignment makes the setters notify.
            ListeExistant = (From x In ListeExistant
                              Order By x.Date_derniere_utilisation Descending).ToList

            ListeChoisi = (From x In ListeChoisi
                          Order By x.Date_derniere_utilisation Descending).ToList
        End If
    End Sub

#End Region


#End Region

End Class
