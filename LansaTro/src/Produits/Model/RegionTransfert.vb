' Tracks which source and destination Region a transfer uses and keeps the two pickers consistent.
' The constructor loads both region lists from RegionRepository for CODE_TECHNICIEN_BASE, sets
' UserContainsPlusieurRegions and pre-selects a side whose list holds exactly one region. Each
' real change to RegionSource or RegionDestination runs ValiderChangementRegion first, then raises
' its own event and PropertyChanged. ValiderChangementRegion hides the source region among the
' destinations, clears a destination equal to the source, and picks the destination when one
' visible choice is left. RenvoieTitre builds the caption from the pair currently selected.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows

Namespace Produits.Model


    Public Class RegionTransfert : Inherits MyBaseViewModel
#Region "EVENT"

        ''' <summary>
        ''' Raised after ValiderChangementRegion, so a nested destination change can raise
        ''' RegionDestinationChanged before this event fires.
        ''' </summary>
        Public Event RegionSourceChanged()
        Public Event RegionDestinationChanged()
#End Region


#Region "PRIVATE FIELD"
        Private _regionSource As Region
        ''' <summary>
        ''' Created once and never replaced; callers fill it in place, and TransfertOption hands out
        ''' this same instance.
        ''' </summary>
        Private _listeProduitsTransfere As New List(Of Integer)
        Private _regionDestination As Region
        ''' <summary>
        ''' Both lists stay Nothing unless InitialiserListeRegions finds a user with several
        ''' regions.
        ''' </summary>
        Private _listeRegionsSource As List(Of Region)
        Private _listeRegionsDestination As List(Of Region)
        Private _userContainsPlusieurRegions As Boolean
        Private _choixSourceActive As Boolean
        Private _choixDestinationActive As Boolean
#End Region


#Region "PUBLIC PROPERTY"

        Public Property RegionSource As Region
            Get
                Return _regionSource
            End Get
            Set(ByVal value As Region)
                ' When IsEquals reports no change nothing runs, which ends the loop where
                ' ValiderChangementRegion sets RegionDestination and that setter calls
                ' ValiderChangementRegion again.
                If Not IsEquals(value, _regionSource) Then
                    _regionSource = value
                    ' Validation runs before the event so handlers already see the adjusted
                    ' destination.
                    ValiderChangementRegion()
                    RaiseEvent RegionSourceChanged()
                    OnPropertyChanged("RegionSource")
                End If

            End Set
        End Property

        Public ReadOnly Property ListeProduitsTransfere As List(Of Integer)
            Get
                Return _listeProduitsTransfere
            End Get
        End Property

        Public Property RegionDestination As Region
            Get
                Return _regionDestination
            End Get
            Set(ByVal value As Region)
                If Not IsEquals(value, _regionDestination) Then
                    _regionDestination = value
                    ' Setting Nothing here also revalidates; with a source selected, the
                    ' destination can be re-chosen at once when a single visible option remains.
                    ValiderChangementRegion()
                    RaiseEvent RegionDestinationChanged()
                    OnPropertyChanged("RegionDestination")
                End If
            End Set
        End Property

        Public Property ListeRegionsSource As List(Of Region)
            Get
                Return _listeRegionsSource
            End Get
            Set(ByVal value As List(Of Region))
                _listeRegionsSource = value
            End Set
        End Property


        Public Property ListeRegionsDestination As List(Of Region)
            Get
                Return _listeRegionsDestination
            End Get
            Set(ByVal value As List(Of Region))
                _listeRegionsDestination = value
            End Set
        End Property


        ''' <summary>
        ''' Only InitialiserListeRegions sets this, and no PropertyChanged is raised for it.
        ''' </summary>
        Public ReadOnly Property UserContainsPlusieurRegions As Boolean
            Get
                Return _userContainsPlusieurRegions
            End Get
        End Property


        Public ReadOnly Property ChoixSourceActive As Boolean
            Get
                Return _choixSourceActive
            End Get
        End Property

        Public ReadOnly Property ChoixDestinationActive As Boolean
            Get
                Return _choixDestinationActive
            End Get
        End Property


        ''' <summary>
        ''' Rebuilt on every read and never announced through PropertyChanged, so a screen showing
        ''' it has to re-read it, as TransfertOption.MettreAJoursEntete does. With only a source
        ''' named X it gives the translated heading followed by " (X ---&gt;  (à déterminer))"; the
        ''' placeholder carries its own leading space.
        ''' </summary>
        Public ReadOnly Property RenvoieTitre As String
            Get
                Dim libelleSource As String = GestionTraduction.Traduire(" (à déterminer)")
                Dim libelleDestination As String = GestionTraduction.Traduire(" (à déterminer)")
                If Not IsNothing(RegionSource) Then
                    libelleSource = RegionSource.NomTraduction
                End If

                If Not IsNothing(RegionDestination) Then
                    libelleDestination = RegionDestination.NomTraduction
                End If

                Dim titre As String = GestionTraduction.Traduire("Transferts des produits de client")
                titre &= " (" & libelleSource & " ---> " & libelleDestination & ")"

                Return titre
            End Get
        End Property
#End Region


#Region "PUBLIC SUB"
        Public Sub New()
            InitialiserListeRegions()
        End Sub
#End Region

#Region "PRIVATE SUB"

        ''' <summary>
        ''' Case table: more than one responsible region means every available region is a source
        ''' and every responsible region a destination. Exactly one responsible region needs more
        ''' than one available region. Anything else leaves both lists Nothing and the flag False.
        ''' </summary>
        Private Sub InitialiserListeRegions()
            EcritFunctionName(MethodInfo.GetCurrentMethod)
            Dim listeRegionsResponsable As List(Of Region) = RegionRepository.GetListeRegionsTechnicienResponsable(CODE_TECHNICIEN_BASE)
            Dim listeRegionsTechnicien As List(Of Region) = RegionRepository.GetListeRegionsTechnicienDisponible(CODE_TECHNICIEN_BASE)
            _userContainsPlusieurRegions = False
            If Not IsNothing(listeRegionsResponsable) AndAlso listeRegionsResponsable.Count > 1 Then  'le responsable contient plusieurs région
                _userContainsPlusieurRegions = True
                _listeRegionsSource = listeRegionsTechnicien
                _listeRegionsDestination = listeRegionsResponsable
            ElseIf Not IsNothing(listeRegionsResponsable) AndAlso listeRegionsResponsable.Count > 0 Then
                If listeRegionsTechnicien.Count > 1 Then
                    _userContainsPlusieurRegions = True
                    Dim codeRegionFiltre As Integer = listeRegionsResponsable.FirstOrDefault.Code_region
                    _listeRegionsSource = (From source In listeRegionsTechnicien Where source.Code_region <> codeRegionFiltre Select source).ToList
                    _listeRegionsDestination = listeRegionsResponsable
                Else
                    _userContainsPlusieurRegions = False
                End If
            Else
                _userContainsPlusieurRegions = False
            End If

            ' Pre-selection goes through the setters, so validation runs. The source is set first
            ' so destination visibility is already filtered when the destination is chosen.
            If Not IsNothing(_listeRegionsSource) AndAlso _listeRegionsSource.Count = 1 Then
                RegionSource = _listeRegionsSource.FirstOrDefault
            End If

            If Not IsNothing(_listeRegionsDestination) AndAlso _listeRegionsDestination.Count = 1 Then
                RegionDestination = _listeRegionsDestination.FirstOrDefault
            End If
        End Sub

        ''' <summary>
        ''' Recomputes Etat.Visible on both lists for the current source and adjusts
        ''' RegionDestination to match. It can call itself again indirectly through the
        ''' RegionDestination setter.
        ''' </summary>
        Private Sub ValiderChangementRegion()
            EcritFunctionName(MethodInfo.GetCurrentMethod)
            ' Source regions are never hidden; they are all made visible again on every call.
            For Each region In _listeRegionsSource
                region.Etat.Visible = Visibility.Visible
            Next

            'on gère les visibilité
            If Not IsNothing(RegionSource) Then
                'on gère les visibilités
                Dim nbRegionDestination As Integer = 0
                ' Regions are matched on Code_region, not by reference, so a destination entry
                ' equal to the source is hidden even when it is a separate object.
                For Each region In _listeRegionsDestination
                    If region.Code_region = RegionSource.Code_region Then
                        region.Etat.Visible = Visibility.Collapsed
                    Else
                        region.Etat.Visible = Visibility.Visible
                        nbRegionDestination += 1
                    End If
                Next
                'on nettoie si le regionDEstination est la region source
                If Not IsNothing(RegionDestination) Then
                    If RegionSource.Code_region = RegionDestination.Code_region Then
                        ' Re-enters the setter, which runs this method again with no destination
                        ' and may pick the single remaining one there.
                        RegionDestination = Nothing
                    End If
                End If

                'si il ne reste qu'un choix possible, on le sélectionne
                If nbRegionDestination = 1 Then
                    ' Example: source A and destinations [A, B] leave only B visible, so B is
                    ' selected. The nested validation counts 1 again, sets B again, and the
                    ' IsEquals guard stops the loop.
                    RegionDestination = (From source In ListeRegionsDestination Where source.Etat.Visible = Visibility.Visible Select source).FirstOrDefault
                End If

            End If

        End Sub


#End Region


    End Class
End Namespace
