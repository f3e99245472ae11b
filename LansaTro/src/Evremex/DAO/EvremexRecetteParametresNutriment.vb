' Maps one row of EVREMEX_RECETTE_PARAMETRES_NUTRIMENT for LINQ to SQL: a value for one nutriment
' under a recipe parameter set, keyed by parameter-set code, user, user region and nutriment code.
' Mapped setters raise PropertyChanged only when IsEquals reports a change. Two entity slots,
' NutrimentX and NutrimentModuleRegionalX, can each set the nutriment code when assigned.
Imports System.ComponentModel
Imports System.Data.Linq.Mapping
Imports LansaTro.ExtentionsMethods
Imports LansaTro.BaseRepository

Namespace Evremex.DAO
    ''' <summary>
    ''' All four IsPrimaryKey columns together identify a row, so one parameter set holds at most
    ''' one value per nutriment for a given user and region.
    ''' </summary>
    <Table(Name:="EVREMEX_RECETTE_PARAMETRES_NUTRIMENT")>
    Public Class EvremexRecetteParametresNutriment
        Implements INotifyPropertyChanged
        Implements ICloneable

        Public Event PropertyChanged As PropertyChangedEventHandler _
                    Implements INotifyPropertyChanged.PropertyChanged

        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Dim _Code_evremex_recette_parametres As Integer
        <Column(Storage:="_Code_evremex_recette_parametres", IsPrimaryKey:=True)> Public Property Code_evremex_recette_parametres() As Integer
            Set(ByVal value As Integer)
                If Not _Code_evremex_recette_parametres.IsEquals(value) Then
                    _Code_evremex_recette_parametres = value
                    OnPropertyChanged("Code_evremex_recette_parametres")
                End If
            End Set
            Get
                Return _Code_evremex_recette_parametres
            End Get
        End Property

        Dim _Code_user As Integer
        <Column(Storage:="_Code_user", IsPrimaryKey:=True)> Public Property Code_user() As Integer
            Set(ByVal value As Integer)
                If Not _Code_user.IsEquals(value) Then
                    _Code_user = value
                    OnPropertyChanged("Code_user")
                End If
            End Set
            Get
                Return _Code_user
            End Get
        End Property

        Dim _Code_region_user As Integer
        <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> Public Property Code_region_user() As Integer
            Set(ByVal value As Integer)
                If Not _Code_region_user.IsEquals(value) Then
                    _Code_region_user = value
                    OnPropertyChanged("Code_region_user")
                End If
            End Set
            Get
                Return _Code_region_user
            End Get
        End Property

        ''' <summary>
        ''' Also written straight to its backing field by both entity setters, which skips the
        ''' comparison and the PropertyChanged event.
        ''' </summary>
        Dim _Code_nutriment As Integer
        <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)> Public Property Code_nutriment() As Integer
            Set(ByVal value As Integer)
                If Not _Code_nutriment.IsEquals(value) Then
                    _Code_nutriment = value
                    OnPropertyChanged("Code_nutriment")
                End If
            End Set
            Get
                Return _Code_nutriment
            End Get
        End Property

        ''' <summary>
        ''' Loaded by LINQ to SQL through the association on Code_nutriment.
        ''' </summary>
        Dim _NutrimentX As New System.Data.Linq.EntityRef(Of Nutriment)

        <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")> Public Property NutrimentX() As Nutriment
            Set(ByVal value As Nutriment)
                _NutrimentX.Entity = value
                If Not IsNothing(value) Then
                    ' Writes the field directly, so no PropertyChanged is raised for
                    ' Code_nutriment when the entity changes it.
                    _Code_nutriment = _NutrimentX.Entity.Code_nutriment
                End If
            End Set
            Get
                Return _NutrimentX.Entity
            End Get
        End Property

        ''' <summary>
        ''' Carries no Association attribute, so LINQ to SQL never fills it; only code that assigns
        ''' it sets a value. Assigning it also rewrites Code_nutriment, the same key NutrimentX
        ''' follows.
        ''' </summary>
        Dim _NutrimentModuleRegionalX As New System.Data.Linq.EntityRef(Of NutrimentModuleRegional)

        Public Property NutrimentModuleRegionalX() As NutrimentModuleRegional
            Set(ByVal value As NutrimentModuleRegional)
                _NutrimentModuleRegionalX.Entity = value
                If Not IsNothing(value) Then
                    _Code_nutriment = _NutrimentModuleRegionalX.Entity.Code_nutriment
                End If
            End Set
            Get
                Return _NutrimentModuleRegionalX.Entity
            End Get
        End Property

        ''' <summary>
        ''' Nullable so that a NULL column loads as Nothing.
        ''' </summary>
        Dim _Valeur As Single?
        <Column(Storage:="_Valeur", CanBeNull:=True)> Public Property Valeur() As Single?
            Set(ByVal value As Single?)
                If Not _Valeur.IsEquals(value) Then
                    _Valeur = value
                    OnPropertyChanged("Valeur")
                End If
            End Set
            Get
                Return _Valeur
            End Get
        End Property

        ''' <summary>
        ''' Stored without comparison or PropertyChanged.
        ''' </summary>
        Dim _Statut As Byte?
        <Column(Storage:="_Statut")> Public Property Statut() As Byte?
            Set(ByVal value As Byte?)
                _Statut = value
            End Set
            Get
                Return _Statut
            End Get
        End Property

        ''' <summary>
        ''' MemberwiseClone also copies the hidden PropertyChanged handler field, so handlers
        ''' subscribed to the original are called when the clone raises changes, with the clone as
        ''' sender.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone()
        End Function
    End Class
End Namespace
