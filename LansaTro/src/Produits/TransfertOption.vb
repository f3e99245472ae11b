' Describes one transfer option between two Location levels for display. The constructor fixes the
' source, the destination, whether products lack an origin and an optional RegionTransfert, then
' derives the translated headings, the region-selection flag, the Etat.Visible flag and the title.
' Visibility depends on the role flags ADMINISTRATEUR, EST_RESPONSABLE_NATION and
' EST_RESPONSABLE_REGION. Only REGIONAL to REGIONAL relies on RegionTransfert, for both its
' visibility and its title. MettreAJoursEntete recomputes the title after the selected regions
' change.
Imports System.Windows
Imports LansaTro.Produits.Model
Imports LansaTro.Produits.ViewModel

Namespace Produits
Public Class TransfertOption

#Region "EVENT"


#End Region
#Region "PRIVATE FIELD"
   
    Private _source As Location
    Private _destination As Location
    ''' <summary>
    ''' The constructor always overwrites this value as its last step.
    ''' </summary>
    Private _entete As String = "DEFAULT"
    Private _enteteChoix As String
    ''' <summary>
    ''' Etat.Visible tells whether this option is offered at all; InitialiserAccessibiliteOption
    ''' sets it.
    ''' </summary>
    Private _etat As New Etat
    Private _enteteSource As String
    Private _enteteDestination As String
    Private _SelectionRegionDisponible As Boolean
    Private _produitsSansOrigine As Boolean
    Private _regionTransfert As RegionTransfert
    ''' <summary>
    ''' The setter stores a new instance as it is; only the constructor copies _regionTransfert into
    ''' it.
    ''' </summary>
    Private WithEvents _ChoixRegionsViewModel As New ChoixRegionsTransfertViewModel
    Private _listeProduitsTransfere As New List(Of Integer)
#End Region

#Region "PUBLIC PROPERTY"

    Public ReadOnly Property Source As Location
        Get
            Return _source
        End Get
    End Property

    Public ReadOnly Property Destination As Location
        Get
            Return _destination
        End Get
    End Property

    Public ReadOnly Property Entete As String
        Get
            Return _entete
        End Get
    End Property

    Public ReadOnly Property EnteteChoix As String
        Get
            Return _enteteChoix
        End Get
    End Property

    Public ReadOnly Property Etat As Etat
        Get
            Return _etat
        End Get
    End Property

    Public ReadOnly Property EnteteSource As String
        Get
            Return _enteteSource
        End Get
    End Property

    Public ReadOnly Property EnteteDestination As String
        Get
            Return _enteteDestination
        End Get
    End Property

    Public ReadOnly Property SelectionRegionDisponible As Boolean
        Get
            Return _SelectionRegionDisponible
        End Get
    End Property

    Public ReadOnly Property ProduitsSansOrigine As Boolean
        Get
            Return _produitsSansOrigine
        End Get
    End Property

    Public ReadOnly Property RegionTransfert As RegionTransfert
        Get
            Return _regionTransfert
        End Get
    End Property


    Public Property ChoixRegionsViewModel As ChoixRegionsTransfertViewModel
        Get
            Return _ChoixRegionsViewModel
        End Get
        Set(ByVal value As ChoixRegionsTransfertViewModel)
            _ChoixRegionsViewModel = value
        End Set
    End Property


    ''' <summary>
    ''' With a RegionTransfert, this returns that object's shared list, so product codes added
    ''' through either object land in the same list. Without one, it returns this object's own list.
    ''' </summary>
    Public ReadOnly Property ListeProduitsTransfere As List(Of Integer)
        Get
            If Not IsNothing(_regionTransfert) Then
                Return _regionTransfert.ListeProduitsTransfere
            Else
                Return _listeProduitsTransfere
            End If
        End Get
    End Property

#End Region

#Region "PUBLIC SUB"
    ''' <summary>
    ''' Order matters: _regionTransfert must be assigned before InitialiserAccessibiliteOption and
    ''' RenvoieEnteteTitre read it, and the title is computed last.
    ''' </summary>
    Public Sub New(ByVal source As Location, ByVal destination As Location, produitsSansOrigine As Boolean, Optional regionTransfert As RegionTransfert = Nothing)
        _source = source
        _destination = destination
        _produitsSansOrigine = produitsSansOrigine
        _regionTransfert = regionTransfert
        ' Nothing is passed through unchanged when no RegionTransfert was given.
        _ChoixRegionsViewModel.RegionTransfert = _regionTransfert
        _enteteChoix = RenvoieNom(_source) & " " & Traduire("vers") & " " & RenvoieNom(_destination)
        _enteteSource = RenvoieEnteteDatagrid(source)
        _enteteDestination = RenvoieEnteteDatagrid(destination)
        ' Region selection is offered only for a REGIONAL to REGIONAL transfer.
        If _source = Location.REGIONAL And _destination = Location.REGIONAL Then
            _SelectionRegionDisponible = True
        Else
            _SelectionRegionDisponible = False
        End If
        InitialiserAccessibiliteOption()
        _entete = RenvoieEnteteTitre()
    End Sub
   
#End Region

#Region "PRIVATE SUB"


    ''' <summary>
    ''' Starts Collapsed and only ever switches to Visible, so the rules act as an OR. REGIONAL to
    ''' ELEVEUR and NATIONAL to ELEVEUR are shown to everyone; every other pair needs a role flag
    ''' and products that have an origin.
    ''' </summary>
    Private Sub InitialiserAccessibiliteOption()
        Me.Etat.Visible = Visibility.Collapsed
        If _source = Location.REGIONAL And _destination = Location.ELEVEUR Then
            Me.Etat.Visible = Visibility.Visible
        End If

        If _source = Location.NATIONAL And _destination = Location.ELEVEUR Then
            Me.Etat.Visible = Visibility.Visible
        End If
        ' When _produitsSansOrigine is True, only the two ELEVEUR destinations above can become
        ' visible.
        If Not _produitsSansOrigine Then
            If ADMINISTRATEUR Then
                If _source = Location.MONDIAL And _destination = Location.NATIONAL Then
                    Me.Etat.Visible = Visibility.Visible
                End If

                If _source = Location.NATIONAL And _destination = Location.MONDIAL Then
                    Me.Etat.Visible = Visibility.Visible
                End If


                If _source = Location.REGIONAL And _destination = Location.NATIONAL Then
                    Me.Etat.Visible = Visibility.Visible
                End If
            End If


            If EST_RESPONSABLE_NATION Then
                If _source = Location.MONDIAL And _destination = Location.NATIONAL Then
                    Me.Etat.Visible = Visibility.Visible
                End If

                If _source = Location.REGIONAL And _destination = Location.NATIONAL Then
                    Me.Etat.Visible = Visibility.Visible
                End If
            End If

            If EST_RESPONSABLE_REGION Then
                If _source = Location.NATIONAL And _destination = Location.REGIONAL Then
                    Me.Etat.Visible = Visibility.Visible
                End If
                If _source = Location.ELEVEUR And _destination = Location.REGIONAL Then
                    Me.Etat.Visible = Visibility.Visible
                End If
                If _source = Location.REGIONAL And _destination = Location.REGIONAL Then
                    ' REGIONAL to REGIONAL is shown only with a RegionTransfert whose user has
                    ' several regions. Example: one responsible region and two available ones
                    ' qualify; one responsible region and one available region do not.
                    If Not IsNothing(Me.RegionTransfert) AndAlso Me.RegionTransfert.UserContainsPlusieurRegions Then
                        Me.Etat.Visible = Visibility.Visible
                    End If
                End If
            End If
        End If
        
    End Sub
    ''' <summary>
    ''' REGIONAL is labelled "CLIENT". Any other unlisted value returns "INCONNU" untranslated.
    ''' </summary>
    Private Function RenvoieNom(ByVal location As Location) As String
        Dim result As String
        Select Case location
            Case Location.NATIONAL
                result = Traduire("NATIONAL")
            Case Location.MONDIAL
                result = Traduire("MONDIAL")
            Case Location.REGIONAL
                result = Traduire("CLIENT")
            Case Location.ELEVEUR
                result = Traduire("ELEVEUR")
            Case Else
                result = "INCONNU"
        End Select
        Return result
    End Function

    Private Function RenvoieEnteteDatagrid(ByVal location As Location) As String
        Dim result As String
        Select Case location
            Case Location.NATIONAL
                result = Traduire("Produits nationaux")
            Case Location.MONDIAL
                result = Traduire("Produits mondiaux")
            Case Location.REGIONAL
                result = Traduire("Produits clients")
            Case Location.ELEVEUR
                result = Traduire("Produits éleveurs")
            Case Else
                result = "INCONNU"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Pairs without a known heading give an empty string. REGIONAL to REGIONAL takes the
    ''' RegionTransfert caption, so the result follows the regions selected at the moment of the
    ''' call.
    ''' </summary>
    Private Function RenvoieEnteteTitre() As String
        Dim result As String

        If _source = Location.NATIONAL And _destination = Location.REGIONAL Then
            result = Traduire("Transferts des produits nationaux vers les produits clients")
        ElseIf _source = Location.REGIONAL And _destination = Location.ELEVEUR Then
            result = Traduire("Transferts des produits clients vers les produits éleveurs")
        ElseIf _source = Location.NATIONAL And _destination = Location.ELEVEUR Then
            result = Traduire("Transferts des produits nationaux vers les produits éleveurs")
        ElseIf _source = Location.MONDIAL And _destination = Location.NATIONAL Then
            result = Traduire("Transferts des produits mondiaux vers les produits nationaux")
        ElseIf _source = Location.NATIONAL And _destination = Location.MONDIAL Then
            result = Traduire("Transferts des produits nationaux vers les produits mondiaux")
        ElseIf _source = Location.ELEVEUR And _destination = Location.REGIONAL Then
            result = Traduire("Transferts des produits éleveurs vers les produits clients")
        ElseIf _source = Location.REGIONAL And _destination = Location.NATIONAL Then
            result = Traduire("Transferts des produits clients vers les produits nationaux")
        ElseIf _source = Location.REGIONAL And _destination = Location.REGIONAL Then
            If Not IsNothing(_regionTransfert) Then
                result = _regionTransfert.RenvoieTitre
            Else
                result = ""
            End If
        Else
            result = ""
        End If

        Return result
    End Function

    ''' <summary>
    ''' Nothing is raised here, so whatever displays Entete must read it again after this call.
    ''' </summary>
    Friend Sub MettreAJoursEntete()
        _entete = RenvoieEnteteTitre()
    End Sub
#End Region

End Class

End Namespace
