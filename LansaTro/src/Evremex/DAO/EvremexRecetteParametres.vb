' Maps one row of EVREMEX_RECETTE_PARAMETRES for LINQ to SQL, keyed by
' Code_evremex_recette_parametres together with Code_user and Code_region_user. Two associations
' reuse the user and region key parts to reach the linked EvremexRecette and
' EvremexRecetteRegional. Each association setter copies the linked entity's code into the
' matching code field. Most setters store a value only when FunctionsApplication.IsEquals reports
' a difference, and then raise PropertyChanged. Clone and CopyFrom move state between instances,
' EstEgal compares them, and SetCodeParametre draws a new key code from GestionDonnees.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
Imports System.Data.Linq
Namespace Evremex.DAO

''' <summary>
''' Each Column below names its backing field in Storage. LINQ to SQL reads and writes that field
''' directly when it loads rows, so the setters, their IsEquals checks and their events do not run
''' during materialisation.
''' </summary>
<Table(Name:="EVREMEX_RECETTE_PARAMETRES")> _
 Public Class EvremexRecetteParametres
    Implements INotifyPropertyChanged
    Implements ICloneable
    '
    ' Events 
    '
    Public Event ParametresChanged()
    ''' <summary>
    ''' ParametresChanged is raised only by Nom, Commentaire, Code_eleveur, Code_atelier, Volume and
    ''' Code_evremex_tonnage_regional, and always before PropertyChanged. Prix, Statut and
    ''' Date_calcul_prix raise neither event.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    '
    ' On
    '
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        ' Every call allocates fresh event args. Listeners tell properties apart only by this
        ' string, so each setter must pass its property's exact name.
        ' Code_evremex_tonnage_regional, for example, passes the capitalised property name rather
        ' than its lowercase field name.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    '
    ' Clones 
    '
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim oClone As EvremexRecetteParametres = CType(Me.MemberwiseClone, EvremexRecetteParametres)
        ' The recipe is cloned so edits on the copy do not reach the original. Without an
        ' attached recipe the copy has none either. The regional recipe and the event handlers stay
        ' shared with the original.
        If (IsNothing(Me.EvremexRecetteX) = False) Then
            oClone.EvremexRecetteX = CType(Me.EvremexRecetteX.Clone, EvremexRecette)
        End If
        Return oClone
    End Function

    ''' <summary>
    ''' This constructor is written out because the three-argument constructor below would otherwise
    ''' remove the implicit parameterless one, which LINQ to SQL uses to create entities when
    ''' loading rows.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Storage"

    Private _Code_evremex_recette_parametres As Integer
    ''' <summary>
    ''' Together with Code_user and Code_region_user this forms the three-part primary key.
    ''' SetCodeParametre fills this part from GestionDonnees.
    ''' </summary>
    <Column(Storage:="_Code_evremex_recette_parametres", IsPrimaryKey:=True)> _
    Public Property Code_evremex_recette_parametres() As Integer
        Get
            Return Me._Code_evremex_recette_parametres
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_evremex_recette_parametres, value) = False) Then
                Me._Code_evremex_recette_parametres = value
                OnPropertyChanged("Code_evremex_recette_parametres")
            End If
        End Set
    End Property

    Private _Code_user As Integer
    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Integer
        Get
            Return _Code_user
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_user, value) = False) Then
                Me._Code_user = value
                OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    Private _Code_region_user As Integer
    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Integer
        Get
            Return _Code_region_user
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_region_user, value) = False) Then
                Me._Code_region_user = value
                OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no recipe code is stored. The EvremexRecetteX setter can overwrite this field
    ''' without going through this setter, so that change raises no PropertyChanged.
    ''' </summary>
    Private _Code_evremex_recette As Integer?
    <Column(Storage:="_Code_evremex_recette", IsPrimaryKey:=False, CanBeNull:=True)> _
    Public Property Code_evremex_recette() As Integer?
        Get
            Return Me._Code_evremex_recette
        End Get
        Set(ByVal value As Integer?)
            If (FunctionsApplication.IsEquals(Me._Code_evremex_recette, value) = False) Then
                Me._Code_evremex_recette = value
                OnPropertyChanged("Code_evremex_recette")
            End If
        End Set
    End Property
    ''' <summary>
    ''' It has no Column attribute, so LINQ to SQL neither loads nor saves it. It raises no event,
    ''' yet CopyFrom still copies it because it is writable.
    ''' </summary>
    Public Property NomSupplimentaire As String

    Private _Code_evremex_recette_regional As Integer?
    <Column(Storage:="_Code_evremex_recette_regional", IsPrimaryKey:=False, CanBeNull:=True)> _
    Public Property Code_evremex_recette_regional() As Integer?
        Get
            Return Me._Code_evremex_recette_regional
        End Get
        Set(ByVal value As Integer?)
            If (FunctionsApplication.IsEquals(Me._Code_evremex_recette_regional, value) = False) Then
                Me._Code_evremex_recette_regional = value
                OnPropertyChanged("Code_evremex_recette_regional")
            End If
        End Set
    End Property
    Private _date_calcul_prix As Date?
    <Column(Storage:="_date_calcul_prix", IsPrimaryKey:=False, CanBeNull:=True)> _
    Public Property Date_calcul_prix() As Date?
        Get
            Return Me._date_calcul_prix
        End Get
        Set(ByVal value As Date?)
            Me._date_calcul_prix = value
        End Set
    End Property

#End Region

    Private _EvremexRecetteX As EntityRef(Of EvremexRecette)
    ''' <summary>
    ''' A recipe is matched on Code_evremex_recette plus this row's Code_user and Code_region_user,
    ''' so a linked recipe must share the same user and region. The setter copies only the recipe
    ''' code, not those two parts.
    ''' </summary>
    <Association(Storage:="_EvremexRecetteX", ThisKey:="Code_evremex_recette, Code_user, Code_region_user")> _
    Public Property EvremexRecetteX() As EvremexRecette
        Get
            Return _EvremexRecetteX.Entity
        End Get
        Set(ByVal value As EvremexRecette)
            ' The key field is written directly, so Code_evremex_recette follows the attached
            ' recipe without raising PropertyChanged. Assigning Nothing drops the link but keeps
            ' the old code.
            _EvremexRecetteX.Entity = value
            If (IsNothing(value) = False) Then
                _Code_evremex_recette = _EvremexRecetteX.Entity.Code_evremex_recette
            End If
        End Set
    End Property
    Private _EvremexRecetteRegionalX As EntityRef(Of EvremexRecetteRegional)
    ''' <summary>
    ''' Works the same way as EvremexRecetteX against the EvremexRecetteRegional key. Assigning a
    ''' regional recipe writes its code straight into the field without PropertyChanged, and
    ''' assigning Nothing keeps the old code.
    ''' </summary>
    <Association(Storage:="_EvremexRecetteRegionalX", ThisKey:="Code_evremex_recette_regional, Code_user, Code_region_user")> _
    Public Property EvremexRecetteRegionalX() As EvremexRecetteRegional
        Get
            Return _EvremexRecetteRegionalX.Entity
        End Get
        Set(ByVal value As EvremexRecetteRegional)
            _EvremexRecetteRegionalX.Entity = value
            If (IsNothing(value) = False) Then
                _Code_evremex_recette_regional = _EvremexRecetteRegionalX.Entity.Code_evremex_recette_regional
            End If
        End Set
    End Property

    Private _Nom As String
    <Column(Storage:="_Nom", CanBeNull:=False)> _
    Public Property Nom() As String
        Get
            Return Me._Nom
        End Get
        Set(ByVal value As String)
            If (FunctionsApplication.IsEquals(Me._Nom, value) = False) Then
                Me._Nom = value
                RaiseEvent ParametresChanged()
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Private _Commentaire As String
    <Column(Storage:="_Commentaire")> _
    Public Property Commentaire() As String
        Get
            Return _Commentaire
        End Get
        Set(ByVal value As String)
            If (FunctionsApplication.IsEquals(Me._Commentaire, value) = False) Then
                Me._Commentaire = value
                RaiseEvent ParametresChanged()
                OnPropertyChanged("Commentaire")
            End If
        End Set
    End Property

    Private _Prix As Single?
    ''' <summary>
    ''' A change to Prix also changes PrixProduit, and no event announces either property.
    ''' </summary>
    <Column(Storage:="_Prix")> Public Property Prix() As Single?
        Get
            Return _Prix
        End Get
        Set(ByVal value As Single?)
            If (FunctionsApplication.IsEquals(Me._Prix, value) = False) Then
                Me._Prix = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' The value is Prix divided by 1000, then by 0.95. For example, Prix = 1900 gives 1.9 / 0.95 =
    ''' 2.0. Dividing by the Double 0.95 makes the result a Double, which is narrowed back to Single
    ''' on return. When Prix is Nothing the result is 0, the same as for a zero price.
    ''' </summary>
    Public ReadOnly Property PrixProduit As Single
        Get
            If IsNothing(_Prix) = False Then
                Return (_Prix / 1000) / 0.95
            Else
                Return 0
            End If
        End Get
    End Property

    Private _Code_eleveur As Integer
    <Column(Storage:="_Code_eleveur", IsPrimaryKey:=False, CanBeNull:=False)> _
    Public Property Code_eleveur() As Integer
        Get
            Return _Code_eleveur
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_eleveur, value) = False) Then
                Me._Code_eleveur = value
                ' The name is refreshed before both events fire, so handlers already see the
                ' cached name for the new code.
                MettreAJourNomExploitation()
                RaiseEvent ParametresChanged()

                OnPropertyChanged("Code_eleveur")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Looks up the Eleveur for the current _Code_eleveur. When the lookup returns nothing, the
    ''' cached name becomes an empty string rather than Nothing.
    ''' </summary>
    Private Sub MettreAJourNomExploitation()
        Dim eleveur As Eleveur = EleveurViewModel.GetElementByCode(_Code_eleveur, -1, -1)
        If IsNothing(eleveur) = False Then
            _nomExploitation = eleveur.Nom_exploitation
        Else
            _nomExploitation = ""
        End If
    End Sub
    ''' <summary>
    ''' Uses the same pattern for the Atelier of _Code_atelier, taking its NomTraduction. The
    ''' Code_atelier setter does not call this, so the name is recomputed only through
    ''' GetNomAtelier.
    ''' </summary>
    Private Sub MettreAJourNomAtelier()
        Dim atelier As Atelier = AtelierViewModel.GetElementByCode(_Code_atelier)
        If IsNothing(atelier) = False Then
            _nomAtelier = atelier.NomTraduction
        Else
            _nomAtelier = ""
        End If
    End Sub

    Private _nomExploitation As String
    ''' <summary>
    ''' Recomputes on every call, so the result follows the latest code even when the field was
    ''' written without the setter, as LINQ to SQL loading or Clone does.
    ''' </summary>
    Public Function GetNomExploitation() As String
        MettreAJourNomExploitation()
        Return _nomExploitation
    End Function

    Private _nomAtelier As String
    ''' <summary>
    ''' Repeats the Atelier lookup on each call rather than trusting the cached value.
    ''' </summary>
    Public Function GetNomAtelier() As String
        MettreAJourNomAtelier()
        Return _nomAtelier
    End Function

    Private _Code_atelier As Integer
    <Column(Storage:="_Code_atelier", IsPrimaryKey:=False)> _
    Public Property Code_atelier() As Integer
        Get
            Return _Code_atelier
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(Me._Code_atelier, value) = False) Then
                Me._Code_atelier = value
                RaiseEvent ParametresChanged()
                OnPropertyChanged("Code_atelier")
            End If
        End Set
    End Property

    Private _Volume As Integer?
    <Column(Storage:="_Volume", CanBeNull:=True)> _
     Public Property Volume() As Integer?
        Get
            Return _Volume
        End Get
        Set(ByVal value As Integer?)
            If (FunctionsApplication.IsEquals(Me._Volume, value) = False) Then
                Me._Volume = value
                RaiseEvent ParametresChanged()
                OnPropertyChanged("Volume")
            End If
        End Set
    End Property

    Private _code_evremex_tonnage_regional As Integer?
    <Column(Storage:="_code_evremex_tonnage_regional", CanBeNull:=True)> _
     Public Property Code_evremex_tonnage_regional() As Integer?
        Get
            Return _code_evremex_tonnage_regional
        End Get
        Set(ByVal value As Integer?)
            If (FunctionsApplication.IsEquals(Me._code_evremex_tonnage_regional, value) = False) Then
                Me._code_evremex_tonnage_regional = value
                RaiseEvent ParametresChanged()
                OnPropertyChanged("Code_evremex_tonnage_regional")
            End If
        End Set
    End Property

    Private _Code_module_regional As Integer
    <Column(Storage:="_Code_module_regional", IsPrimaryKey:=False)>
  Public Property Code_module_regional() As Integer
        Get
            Return _Code_module_regional
        End Get
        Set(ByVal value As Integer)
            If (FunctionsApplication.IsEquals(_Code_module_regional, value) = False) Then
                _Code_module_regional = value
                OnPropertyChanged("Code_module_regional")

            End If
        End Set
    End Property

    Private _Cree_depuis_eleveur As Boolean
    <Column(Storage:="_Cree_depuis_eleveur", CanBeNull:=False)> _
    Public Property Cree_depuis_eleveur() As Boolean
        Get
            Return _Cree_depuis_eleveur
        End Get
        Set(ByVal value As Boolean)
            If (FunctionsApplication.IsEquals(_Cree_depuis_eleveur, value) = False) Then
                _Cree_depuis_eleveur = value
                OnPropertyChanged("Cree_depuis_eleveur")
            End If
        End Set
    End Property

    Private _Obsolete As Boolean
    <Column(Storage:="_Obsolete", CanBeNull:=False)> _
  Public Property Obsolete() As Boolean
        Get
            Return _Obsolete
        End Get
        Set(ByVal value As Boolean)
            If (FunctionsApplication.IsEquals(_Obsolete, value) = False) Then
                _Obsolete = value
                OnPropertyChanged("Obsolete")
            End If
        End Set
    End Property

    Private _Affiche_produit As Boolean
    <Column(Storage:="_Affiche_produit", CanBeNull:=False)> _
    Public Property Affiche_produit() As Boolean
        Get
            Return _Affiche_produit
        End Get
        Set(ByVal value As Boolean)
            If (FunctionsApplication.IsEquals(_Affiche_produit, value) = False) Then
                _Affiche_produit = value
                OnPropertyChanged("Affiche_produit")
            End If
        End Set
    End Property

    ' 0 : Eleveur
    ' 1 : Conseiller
    ' 2 : adl
    ' 3 : Regional
    Private _Statut As Byte?
    <Column(Storage:="_Statut")> _
    Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            _Statut = value
        End Set
    End Property

#Region "Methods"

    ''' <summary>
    ''' Compare les parametres (ainsi que recetteX) de deux evremexrecetteparametres
    ''' </summary>
    Public Function EstEgal(ByRef obj As EvremexRecetteParametres) As Boolean
        ' Compares field by field and returns False at the first difference. Nom, Prix,
        ' NomSupplimentaire, Statut, the flags, the module, the date and the parameter, recipe and
        ' regional codes are not compared, so instances that differ only there count as equal. obj
        ' must not be Nothing, because its properties are read at once.
        If (FunctionsApplication.IsEquals(obj.Code_eleveur, Me.Code_eleveur) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Code_user, Me.Code_user) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Code_region_user, Me.Code_region_user) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Code_atelier, Me.Code_atelier) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Commentaire, Me.Commentaire) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Volume, Me.Volume) = False) Then
            Return False
        ElseIf (FunctionsApplication.IsEquals(obj.Code_evremex_tonnage_regional, Me.Code_evremex_tonnage_regional) = False) Then
            Return False
        ElseIf (IsNothing(Me.EvremexRecetteX) = False) Then
            If (Me.EvremexRecetteX.EstEgal(obj.EvremexRecetteX) = False) Then
                Return False
            End If
        ElseIf (IsNothing(obj.EvremexRecetteX) = False) Then
            Return False
        End If
        Return True
    End Function

    Friend Sub NettoyerDependance()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Drops only the recipe link. Code_evremex_recette keeps its value and no event is
        ' raised.
        _EvremexRecetteX = Nothing
    End Sub

    Public Sub CopyFrom(ByRef origin As EvremexRecetteParametres)
        If IsNothing(origin) Then
        Else
            ' Copies every writable public property through its setter, so change events fire for
            ' differing values. EvremexRecetteX ends up referring to the origin's recipe
            ' object, not a copy. The read-only PrixProduit is skipped, and a property that throws
            ' is passed over.
            Dim props() As System.Reflection.PropertyInfo = origin.GetType().GetProperties
            For Each prop As System.Reflection.PropertyInfo In props
                Try
                    If (prop.CanWrite = True) Then
                        ' The writes include the key properties and both association properties.
                        ' The Code_eleveur setter therefore repeats the Eleveur lookup for the
                        ' copied code.
                        prop.SetValue(Me, prop.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception
                    ' Ne rien faire

                End Try
            Next
        End If
    End Sub

    Public Sub New(ByVal eleveur As Integer, ByVal atelier As Integer, ByVal creeDepuisEleveur As Boolean)
        ' The setters run here rather than the fields being written directly, so Code_eleveur
        ' triggers the Eleveur lookup. A new instance has no handlers yet, so the events raised
        ' here reach no listener.
        Me.Code_eleveur = eleveur
        Me.Code_atelier = atelier
        Me.Cree_depuis_eleveur = creeDepuisEleveur
        ' An empty recipe is attached and its code copied into Code_evremex_recette.
        Me.EvremexRecetteX = New EvremexRecette()
    End Sub
    Public Sub SetCodeParametre()

        ' Draws a code for this table name and assigns it through the setter, which raises
        ' PropertyChanged when the code differs. The other key parts, Code_user and
        ' Code_region_user, keep their current values.
        Me.Code_evremex_recette_parametres = GestionDonnees.NewCode("EVREMEX_RECETTE_PARAMETRES")
    End Sub

#End Region

End Class
End Namespace
