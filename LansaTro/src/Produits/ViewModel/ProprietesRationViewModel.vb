' Binds the ration properties of a product to a view through a ProprietesRation object: the
' ingestibility choice, the displayed price and the MS/MB price choice. The constructor loads the
' list of ingestibility values from the repository before any binding can read CodeIngestibilite.
' The form state and location are fixed at construction, so price editing and price visibility
' never change for an instance. The category arrives later through SetCategorie, which notifies
' the properties tied to it. Each setter writes to the model, notifies, then raises
' ProduitChanged.
Option Explicit On
Imports System.ComponentModel

Imports System.Windows.Controls

Imports LansaTro.Produits.Model
Imports LansaTro.Produits.Repository
Imports EnumsApplication
Namespace Produits.ViewModel
Public Class ProprietesRationViewModel
    Inherits MyBaseViewModel

#Region "Evenements"

    Public Event ProduitChanged()

#End Region

#Region "Membres privés"

    Private ReadOnly _proprietesRation As ProprietesRation

    Private ReadOnly _etat As EtatFiche

    Private ReadOnly _location As Location

    ''' <summary>
    ''' Nothing until SetCategorie is called, which keeps the ingestibility field hidden.
    ''' </summary>
    Private _categorie As Model.Categorie

#End Region

#Region "Constructeurs"

    Public Sub New(proprietesRation As ProprietesRation, etat As EtatFiche, location As Location)
        _proprietesRation = proprietesRation
        _etat = etat
        _location = location

        ChargerListeElements()

    End Sub


#End Region

#Region "Propriétés"

    Private _listeIngestibilite As List(Of Model.Ingestibilite)
    Public Property ListeIngestibilite() As List(Of Model.Ingestibilite)
        Get
            Return _listeIngestibilite
        End Get
        Set(ByVal value As List(Of Model.Ingestibilite))
            _listeIngestibilite = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns 0 when no ingestibility is chosen. The setter looks the code up in the
    ''' loaded list, and a code with no match passes Nothing to the model.
    ''' </summary>
    Public Property CodeIngestibilite() As Integer
        Get
            Dim ingestibiliteChoisie As Model.Ingestibilite = _proprietesRation.GetIngestibilite()
            If Not (IsNothing(ingestibiliteChoisie)) Then
                Return ingestibiliteChoisie.Code
            End If
            Return 0
        End Get
        Set(ByVal value As Integer)
            Dim ingestibiliteChoisie As Model.Ingestibilite = (From source In (_listeIngestibilite) Where source.Code = value Select source).FirstOrDefault()
            _proprietesRation.SetIngestibilite((ingestibiliteChoisie))
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    Public Property Prix_affichage() As String
        Get
            Return _proprietesRation.GetPrixAffichage
        End Get
        Set(ByVal value As String)
            ' CSng parses with the current culture, so "12,5" gives 12.5 under a French culture;
            ' text that is not a number throws before the model is touched.
            _proprietesRation.SetPrixAffichage(CSng(value))
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property


    Public Property PrixMsChoisi() As Boolean
        Get
            Return _proprietesRation.GetPrixMsChoisi
        End Get
        Set(ByVal value As Boolean)
            _proprietesRation.SetPrixMsChoisi(value)
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property

    Public Property PrixMbChoisi() As Boolean
        Get
            Return _proprietesRation.GetPrixMbChoisi
        End Get
        Set(ByVal value As Boolean)
            _proprietesRation.SetPrixMbChoisi(value)
            OnPropertyChanged(System.Reflection.MethodBase.GetCurrentMethod())
            RaiseEvent ProduitChanged()
        End Set
    End Property


    ''' <summary>
    ''' False both when no category is set and when the category's IngestibiliteActive is False.
    ''' </summary>
    Public ReadOnly Property AfficheIngestibilite() As Boolean
        Get
            If Not IsNothing(_categorie) Then
                If _categorie.IngestibiliteActive Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property EstPrixModifiable() As Boolean
        Get
            ' Only the Visualiser state blocks price editing; every other state allows it.
            If _etat = EtatFiche.Visualiser Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property AfficherPrix() As Windows.Visibility
        Get

            ' Prices are hidden only at MONDIAL level.
            If _location = Location.MONDIAL Then
                Return Windows.Visibility.Collapsed
            End If
            Return Windows.Visibility.Visible

        End Get
    End Property


#End Region

#Region "Membres privés"


    Private Sub ChargerListeElements()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ChargerListeIngestibilite()

    End Sub


    ''' <summary>
    ''' Assigned through the property setter, which raises no change notification; the constructor
    ''' runs this before any view can bind to the instance.
    ''' </summary>
    Private Sub ChargerListeIngestibilite()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ListeIngestibilite = ProduitTablesSupplimentairesRepository.ChargerListeIngestibilite()

    End Sub

#End Region

#Region "Membres publics"
    Friend Sub SetCategorie(categorie As Model.Categorie)
        _categorie = categorie
        ' CodeIngestibilite is notified as well, so the view re-reads the chosen code when the
        ' field may have just become visible.
        OnPropertyChanged("AfficheIngestibilite")
        OnPropertyChanged("CodeIngestibilite")
    End Sub

    Friend Sub Rafraichit()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Passes no property name; which bindings refresh is left to the base class.
        OnPropertyChanged()
    End Sub
#End Region

End Class

End Namespace
