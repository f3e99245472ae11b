' Exposes a technician-properties model to the view: the chosen breeder (eleveur), the archive
' flag, and several flags that decide what may be edited or shown. The constructor stores its
' inputs, loads the breeder list through EleveurViewModel.GetListeElementsEntite, and then
' computes whether the breeder chooser is visible. Setting CodeEleveur finds the matching element
' in that list, pushes it into the model, raises ProduitChanged and recomputes the chooser's
' visibility. Setting Obsolete archives or unarchives the model. Both user commands share
' ModifierEleveurPossible as their can-execute test, so they are enabled only at the ELEVEUR
' location outside the Visualiser state.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Input
Imports EnumsApplication
Imports LansaTro.Produits.Model
Namespace Produits.ViewModel
Public Class ProprietesTechnicienViewModel
    Inherits MyBaseViewModel
    ''' <summary>
    ''' The model that every property reads and writes; the reference never changes, but its
    ''' contents are changed through SetEleveur, Archiver and Desarchiver.
    ''' </summary>
    Private ReadOnly _proprietesTechnicien As TechniciensProprietes
    Private ReadOnly _location As Location
    Private _etat As EtatFiche
    ''' <summary>
    ''' Read only by EstProduitDesarchivable, and only when the product is currently archived.
    ''' </summary>
    Private ReadOnly _produitPasDesarchivable As Boolean
    Private ReadOnly _paramDB As LansaTro.ParametresApplication.Base.ParamDB

    ''' <summary>
    ''' Raised after the breeder or the archive state is changed through this view-model, so
    ''' listeners can react to an edit.
    ''' </summary>
    Public Event ProduitChanged()

    Public Sub New(proprietesTechnicien As TechniciensProprietes,
                   location As Location, 
                   etat As EtatFiche, 
                   produitPasDesarchivable As Boolean,
                   paramDB As LansaTro.ParametresApplication.Base.ParamDB)
        Me._proprietesTechnicien = proprietesTechnicien
        Me._location = location
        Me._etat = etat
        Me._produitPasDesarchivable = produitPasDesarchivable
        Me._paramDB = paramDB

        ' The list is loaded first because the CodeEleveur setter, including the one used by the
        ' commands, searches _listeEleveurs.
        ChargerListeElements()
        RafraichitAffichageElements()
    End Sub

    Private _listeEleveurs As List(Of ElementUser)
    Public Property ListeEleveurs As List(Of ElementUser)
        Get
            Return _listeEleveurs
        End Get
        Set(value As List(Of ElementUser))
            _listeEleveurs = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the model's breeder code, or an empty Nullable when the model has no breeder.
    ''' </summary>
    Public Property CodeEleveur As Nullable(Of Integer)
        Get
            Dim obj As ElementUser = _proprietesTechnicien.Eleveur
            If Not IsNothing(obj) Then
                Return obj.CodeElement
            Else
                Return New Nullable(Of Integer)
            End If

        End Get
        Set(value As Nullable(Of Integer))
            ' An empty value, or a code that is not in the list, matches nothing, so
            ' FirstOrDefault yields Nothing and the model's breeder is cleared. For example,
            ' setting 12 when no element has code 12 passes Nothing to SetEleveur.
            Dim eleveur = (From source In _listeEleveurs Where source.CodeElement = value Select source).FirstOrDefault()
            _proprietesTechnicien.SetEleveur(eleveur)
            ' There is no equality check, so assigning the current code still raises the
            ' notification and ProduitChanged.
            OnPropertyChanged(MethodBase.GetCurrentMethod)
            RaiseEvent ProduitChanged()
            ' The new breeder may or may not be the common one, and that decides whether the
            ' chooser stays visible.
            RafraichitAffichageEleveur()
        End Set
    End Property
    
    Public Property Obsolete As Boolean 
        Get
            Return _proprietesTechnicien.Obsolete.EstObsolete
        End Get
        Set(value As Boolean)
            ' Acts only on a real change, so assigning the current value neither archives nor
            ' raises any event.
            If Not IsEquals(value, _proprietesTechnicien.Obsolete.EstObsolete) Then
                If value Then
                    _proprietesTechnicien.Obsolete.Archiver()
                Else
                    _proprietesTechnicien.Obsolete.Desarchiver()
                End If
                RaiseEvent ProduitChanged()
                OnPropertyChanged(MethodBase.GetCurrentMethod)
            End If
        End Set
    End Property

    Private _AfficheChoixEleveur As Windows.Visibility
    Public ReadOnly Property AfficheChoixEleveur As Windows.Visibility
        Get
            Return _AfficheChoixEleveur
        End Get
    End Property
    Public ReadOnly Property AjoutEleveurDisponible As Boolean
        Get
            ' Adding is refused while DEMARRAGE_EN_COURS is set or while the
            ' GestionInterfaces.ApplicationJalveLio.Icownic flag is true.
            If DEMARRAGE_EN_COURS Or GestionInterfaces.ApplicationJalveLio.Icownic Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property EstProduitModifiable As Boolean
        Get
            ' Only the Ajouter and Modifier states allow editing; every other state is read-only.
            If _etat = EtatFiche.Ajouter Or _etat = EtatFiche.Modifier Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property ChoixEleveurDisponible As Boolean
        Get
            If _location <> Location.REGIONAL Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Trace: a state other than Modifier gives False. In Modifier, a product that is not archived
    ''' gives True. An archived product gives False when _produitPasDesarchivable is set, and True
    ''' otherwise.
    ''' </summary>
    Public ReadOnly Property EstProduitDesarchivable As Boolean
        Get
            If _etat <> EtatFiche.Modifier Then Return False
            If Obsolete Then
                If _produitPasDesarchivable Then Return False
            Else
                Return True
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property EstProduitArchivable As Boolean
        Get
            Return False
        End Get
    End Property


    Private Sub ChargerListeElements()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ChargerListeEleveurs()
    End Sub

    Private Sub ChargerListeEleveurs()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ListeEleveurs = EleveurViewModel.GetListeElementsEntite(False, _paramDB)
    End Sub

    Private Sub RafraichitAffichageEleveur()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Collapsed by default. It becomes Visible only at the REGIONAL location when the breeder
        ' is not the common one. The name is notified explicitly because the backing field is
        ' written directly.
        _AfficheChoixEleveur = Windows.Visibility.Collapsed
        If ChoixEleveurDisponible AndAlso Not EstEleveurCommnun() Then
            _AfficheChoixEleveur = Windows.Visibility.Visible
        End If
        OnPropertyChanged("AfficheChoixEleveur")
    End Sub

    Friend Function EstEleveurCommnun() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' A missing model counts as "not common" instead of throwing.
        If IsNothing(_proprietesTechnicien) Then Return False
        Return _proprietesTechnicien.EstEleveurCommnun
    End Function

#Region "Elements actions utilisateurs"
    Private Sub AjouterEleveur()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' The current code is saved before the dialog, then reassigned after the list is reloaded.
        ' This makes the model point to the matching element of the fresh list. Failures during
        ' the reload are logged, not rethrown.
        Dim CodeEleveur As Nullable(Of Integer) = Me.CodeEleveur
        Dim windowEleveur As New Param_Eleveur()
        windowEleveur.InitAjoutEleveur()
        Dim window As New WindowVide()
        window.Content = windowEleveur
        ' Modal, so the reload below runs only after the breeder dialog is closed.
        window.ShowDialog()
        Try
            ChargerListeEleveurs()
            Me.CodeEleveur = CodeEleveur
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Private Sub AttribuerEleveur()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Every element named "COMMUN" is assigned in turn, so the last match wins. If there is no
        ' match, the breeder is left unchanged.
        For Each element In _listeEleveurs
            If element.Nom = "COMMUN" Then
                Me.CodeEleveur = element.CodeElement
            End If
        Next
    End Sub

    ''' <summary>
    ''' Can-execute test shared by both commands.
    ''' </summary>
    Private Function ModifierEleveurPossible() As Boolean
        If _location = Location.ELEVEUR And _etat <> EtatFiche.Visualiser Then Return True
        Return False
    End Function

#End Region


    Private Sub RafraichitAffichageElements()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        RafraichitAffichageEleveur()
    End Sub

    Friend Sub Rafraichit()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        OnPropertyChanged()
    End Sub


    ''' <summary>
    ''' Raises no change notification, so bound flags such as EstProduitModifiable are not re-read
    ''' until some later notification.
    ''' </summary>
    Friend Sub SetEtat(etat As EtatFiche)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        _etat = etat
    End Sub


#Region " Relay Command "
    Private _attribuerALEleveurCommun As ICommand
    Public ReadOnly Property AttribuerALEleveurCommun As ICommand
        Get
            ' Created lazily once and cached, so bindings always receive the same command
            ' instance.
            If IsNothing(_attribuerALEleveurCommun) Then
                _attribuerALEleveurCommun = New RelayCommand(AddressOf AttribuerEleveur, AddressOf ModifierEleveurPossible)
            End If
            Return _attribuerALEleveurCommun
        End Get
    End Property

    Private _ajouterEleveur As ICommand
    Public ReadOnly Property AjouterEleveurCommand As ICommand
        Get
            If IsNothing(_ajouterEleveur) Then
                _ajouterEleveur = New RelayCommand(AddressOf AjouterEleveur, AddressOf ModifierEleveurPossible)
            End If
            Return _ajouterEleveur
        End Get
    End Property


#End Region


End Class

End Namespace
