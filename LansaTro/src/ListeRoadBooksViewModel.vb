' Drives a screen that lists road books (ITK) for the current breeder and workshop, filtered by a
' selected type and race. The constructor loads both filter lists from ITKModel, and setting
' either selection reloads the road books through ChargerListeRoadBooks. Setters also raise
' notifications for the flags that depend on them. Modifier and Ajouter pick an editor by workshop
' code and show it modally, passing this view model so the editor can call back. The base
' overrides report no pending change, because editing happens inside those dialogs.
Imports System.Reflection
Public Class ListeRoadBooksViewModel
    Inherits EleveurAtelierBase

    Private _model As ITKModel

    Private _listeRoadBooks As List(Of ITK)
    Private _selectedRoadBook As ITK
    Private _isRoadBooksSelected As Boolean
    Private _roadBooksPresents As Boolean
    Private _roadBooksAbsents As Boolean
    Private _typeITKAChoisir As Boolean
    Private _raceAChoisir As Boolean
    Private _texteAucune As String
    Public Property ListeRoadBooks() As List(Of ITK)
        Get
            Return _listeRoadBooks
        End Get
        Set(ByVal value As List(Of ITK))
            ' Replacing the list also notifies the two presence flags, since both are computed
            ' from it and have no setter.
            _listeRoadBooks = value
            OnPropertyChanged("ListeRoadBooks")
            OnPropertyChanged("RoadBooksPresents")
            OnPropertyChanged("RoadBooksAbsents")
        End Set
    End Property

    Public Property SelectedRoadBook() As ITK
        Get
            Return _selectedRoadBook
        End Get
        Set(ByVal value As ITK)
            _selectedRoadBook = value
            OnPropertyChanged("SelectedRoadBook")
            OnPropertyChanged("IsRoadBooksSelected")
        End Set
    End Property

    Public ReadOnly Property IsRoadBooksSelected As Boolean
        Get
            If IsNothing(Me.SelectedRoadBook) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both this and RoadBooksAbsents return False while the list is Nothing, so neither state
    ''' shows before a load. With 3 items this returns True; with 0, RoadBooksAbsents does.
    ''' </summary>
    Public ReadOnly Property RoadBooksPresents As Boolean
        Get
            If IsNothing(Me._listeRoadBooks) Then
                Return False
            Else
                Return Me._listeRoadBooks.Count <> 0
            End If
        End Get
    End Property

    Public ReadOnly Property RoadBooksAbsents As Boolean
        Get
            If IsNothing(Me._listeRoadBooks) Then
                Return False
            Else
                Return Me._listeRoadBooks.Count = 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only when there are at least two types, so with one type there is no choice to offer.
    ''' </summary>
    Public ReadOnly Property TypeITKAChoisir As Boolean
        Get
            If IsNothing(Me._listeTypesITK) Then
                Return False
            Else
                Return Me._listeTypesITK.Count > 1
            End If
        End Get
    End Property

    Public ReadOnly Property RaceAChoisir As Boolean
        Get
            If IsNothing(Me._listeRaces) Then
                Return False
            Else
                Return Me._listeRaces.Count > 1
            End If
        End Get
    End Property


    Public ReadOnly Property TexteAucune As String
        Get
            ' The message depends on a flag of the running application, and is passed through the
            ' translation helper either way.
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                Return TraitementChaines.Traduire("Aucun programme alimentaire enregistré pour cet atelier !", False, False, "")
            Else
                Return TraitementChaines.Traduire("Aucun Road Book enregistré pour cet atelier !", False, False, "")
            End If
        End Get
    End Property

    Private _listeTypesITK As List(Of TypeITK)
    Public Property ListeTypesITK() As List(Of TypeITK)
        Get
            Return _listeTypesITK
        End Get
        Set(ByVal value As List(Of TypeITK))
            _listeTypesITK = value
            OnPropertyChanged("ListeTypesITK")
        End Set
    End Property

    Private _typeITKSelectionne As TypeITK
    Public Property TypeITKSelectionne() As TypeITK
        Get
            Return _typeITKSelectionne
        End Get
        Set(ByVal value As TypeITK)
            _typeITKSelectionne = value
            OnPropertyChanged("TypeITKSelectionne")
            ' Any type change refetches the road books with the current race.
            ChargerListeRoadBooks()
        End Set
    End Property

    Private _listeRaces As List(Of Race)
    Public Property ListeRaces() As List(Of Race)
        Get
            Return _listeRaces
        End Get
        Set(ByVal value As List(Of Race))
            _listeRaces = value
            OnPropertyChanged("ListeRace")
        End Set
    End Property

    Private _RaceSelectionne As Race
    Public Property RaceSelectionne() As Race
        Get
            Return _RaceSelectionne
        End Get
        Set(ByVal value As Race)
            _RaceSelectionne = value
            OnPropertyChanged("RaceSelectionne")
            ' Any race change refetches the road books with the current type.
            ChargerListeRoadBooks()
        End Set
    End Property

    Public Sub New(eleveurAtelierState As EleveurAtelierState)
        MyBase.New(eleveurAtelierState)
        _model = New ITKModel(eleveurAtelierState.EleveurEnCours, eleveurAtelierState.AtelierEnCours)
        ' Both filter lists must be loaded before the selections below, because the selections
        ' take their first element.
        Me.ListeTypesITK = _model.ChargerListeTypesRoadBooks()
        Me.ListeRaces = _model.ChargerListeRaces()
        ' FirstOrDefault gives Nothing on an empty list. Each of these two assignments triggers a
        ' reload, so the list is fetched twice. The first fetch runs before a race is set; the
        ' last uses both selections.
        Me.TypeITKSelectionne = Me.ListeTypesITK.FirstOrDefault()
        Me.RaceSelectionne = Me.ListeRaces.FirstOrDefault()
    End Sub

    Friend Sub ChargerListeRoadBooks()
        ' The model receives the current selections as they are, including Nothing when a filter
        ' list was empty.
        Me.ListeRoadBooks = _model.ChargerListeRoadBooks(Me.TypeITKSelectionne, Me.RaceSelectionne)
    End Sub

    ''' <summary>
    ''' This screen holds no edits of its own, so it reports no change and saving always succeeds.
    ''' </summary>
    Friend Overrides Function ModificationApportee() As Boolean
        Return False
    End Function

    Friend Overrides Function Enregistrer() As Boolean
        Return True
    End Function

    Friend Overrides Sub ValiderModifications()
    End Sub

    ''' <summary>
    ''' Opens the editor for the selected road book in modification mode. Nothing happens without a
    ''' selection, or when the workshop code matches none of the cases.
    ''' </summary>
    Friend Overrides Sub Modifier()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not IsRoadBooksSelected Then Exit Sub
        ' La propriété type_itk peut être non lue à cause de la jointure. On la rétablit si nécessaire.
        If IsNothing(Me.SelectedRoadBook.Type_itkX) Then Me.SelectedRoadBook.Type_itkX = Me.TypeITKSelectionne

        Select Case Me.EleveurAtelierState.AtelierEnCours.Code_atelier
            ' Both dairy workshop codes share the same editor.
            Case Constantes.ATELIER_VACHES_LAITIERES, Constantes.ATELIER_VACHES_DE_RATTRAPAGE
                Dim newWindow As New WindowVide
                Dim vache As New Itineraires.VacheLaitiere
                vache.Init(Me.SelectedRoadBook, Itineraires.State.Modification, Me)
                ' Setting the owner keeps the dialog tied to the main window, and ShowDialog
                ' blocks until it closes.
                newWindow.Owner = MyMainWindow
                newWindow.Content = vache
                newWindow.ShowDialog()
            Case Constantes.ATELIER_BREBIS_ALLAITANTE, Constantes.ATELIER_BREBIS_ALLAITANTE_EXTERNE
                Dim standardization As New LansaTro.Itineraires.BrebisAllaitante
                Dim windowsStaNdardization As New WindowVide
                standardization.Init(Me.SelectedRoadBook, Itineraires.State.Modification, Me)
                windowsStaNdardization.Content = standardization
                windowsStaNdardization.Owner = MyMainWindow
                windowsStaNdardization.ShowDialog()
            Case Constantes.ATELIER_GENISSES_ELEVAGE
                Dim newWindow As New WindowVide
                Dim genisse As New Itineraires.GenisseDElevage
                ' The heifer editor also receives the selected race and the workshop itself.
                genisse.Init(Me.RaceSelectionne, Me.EleveurAtelierState.AtelierEnCours, Me.SelectedRoadBook, Itineraires.State.Modification, Me)
                newWindow.Content = genisse
                newWindow.Owner = MyMainWindow
                newWindow.ShowDialog()
            Case Constantes.ATELIER_VACHES_DE_BOUCHERIE
                Dim vacheBoucherie As New Itineraires.VachesDeBoucherie
                Dim newWindow As New WindowVide
                ' The cull cow editor takes the selected type and its own State enumeration, not
                ' Itineraires.State.
                vacheBoucherie.Init(Me.TypeITKSelectionne, Me.SelectedRoadBook, Itineraires.VachesDeBoucherie.State.Modification, Me)
                newWindow.Content = vacheBoucherie
                newWindow.Owner = MyMainWindow
                newWindow.ShowDialog()
            Case Constantes.ATELIER_CHEVRE_LAITIERE
                Dim StandardSize As New LansaTro.Itineraires.ChevreLaitiere
                Dim StandardWindow As New WindowVide
                StandardSize.Init(Me.SelectedRoadBook, Itineraires.State.Modification, Me)
                StandardWindow.Content = StandardSize
                StandardWindow.Owner = MyMainWindow
                StandardWindow.ShowDialog()
        End Select
    End Sub

    ''' <summary>
    ''' Builds a new road book and opens the matching editor in creation mode. The record is
    ''' prefilled with the base technician and region codes, the current breeder, the selected type
    ''' and the race code. A race must be selected, because its Code_race is read directly.
    ''' </summary>
    Friend Overrides Sub Ajouter()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim roadBook As New ITK
        roadBook.Code_user = CODE_TECHNICIEN_BASE
        roadBook.Code_region_user = CODE_REGION_BASE
        roadBook.EleveurX = Me.EleveurAtelierState.EleveurEnCours
        roadBook.Type_itkX = Me.TypeITKSelectionne
        roadBook.Code_race = Me.RaceSelectionne.Code_race
        Select Case Me.EleveurAtelierState.AtelierEnCours.Code_atelier
            Case Constantes.ATELIER_VACHES_LAITIERES
                Dim newWindow As New WindowVide
                Dim vache As New Itineraires.VacheLaitiere
                vache.Init(roadBook, Itineraires.State.Creation, Me)
                newWindow.Owner = MyMainWindow
                newWindow.Content = vache
                newWindow.ShowDialog()
            Case Constantes.ATELIER_GENISSES_ELEVAGE
                Dim newWindow As New WindowVide
                Dim genisse As New Itineraires.GenisseDElevage
                genisse.Init(Me.RaceSelectionne, Me.EleveurAtelierState.AtelierEnCours, roadBook, Itineraires.State.Creation, Me)
                newWindow.Content = genisse
                newWindow.Owner = MyMainWindow
                newWindow.ShowDialog()
            Case Constantes.ATELIER_VACHES_DE_BOUCHERIE
                Dim newWindow As New WindowVide
                Dim vacheBoucherie As New Itineraires.VachesDeBoucherie
                ' roadBook.Type_itkX was just set from TypeITKSelectionne, so this passes the same
                ' type Modifier passes.
                vacheBoucherie.Init(roadBook.Type_itkX, roadBook, Itineraires.VachesDeBoucherie.State.Creation, Me)
                newWindow.Content = vacheBoucherie
                newWindow.Owner = MyMainWindow
                newWindow.ShowDialog()
            Case Constantes.ATELIER_BREBIS_ALLAITANTE, Constantes.ATELIER_BREBIS_ALLAITANTE_EXTERNE
                Dim standardization As New LansaTro.Itineraires.BrebisAllaitante
                Dim windowsStaNdardization As New WindowVide
                standardization.Init(roadBook, Itineraires.State.Creation, Me)
                windowsStaNdardization.Content = standardization
                windowsStaNdardization.Owner = MyMainWindow
                windowsStaNdardization.ShowDialog()
            Case Constantes.ATELIER_CHEVRE_LAITIERE
                Dim StandardSize As New LansaTro.Itineraires.ChevreLaitiere
                Dim StandardWindow As New WindowVide
                StandardSize.Init(roadBook, Itineraires.State.Creation, Me)
                StandardWindow.Content = StandardSize
                StandardWindow.Owner = MyMainWindow
                StandardWindow.ShowDialog()
            ' This case opens the same editor as the dairy cow case, as Modifier does.
            Case Constantes.ATELIER_VACHES_DE_RATTRAPAGE
                Dim newWindow As New WindowVide
                Dim vache As New Itineraires.VacheLaitiere
                vache.Init(roadBook, Itineraires.State.Creation, Me)
                newWindow.Content = vache
                newWindow.Owner = MyMainWindow
                newWindow.ShowDialog()
        End Select
    End Sub

End Class
