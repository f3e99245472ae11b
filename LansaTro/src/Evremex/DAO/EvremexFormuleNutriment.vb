' Maps one nutrient value of a formula in EVREMEX_FORMULE_NUTRIMENT for LINQ to SQL. The key has
' four columns: base, formula, application and nutrient. Valeur holds an optional amount.
' Code_nutriment also drives two navigation properties. NutrimentX is a LINQ association that LINQ
' to SQL resolves from Code_nutriment. NutrimentModuleRegionalX is a plain in-memory reference
' whose setter copies its nutrient code into this row. Loading writes the Storage fields directly,
' so only later assignments through the setters raise PropertyChanged.
Imports System.Data.Linq.Mapping
Imports System.Data.Linq
Imports System.ComponentModel
Imports LansaTro.Evremex.DAO

Namespace Evremex.DAO
    <Table(Name:="EVREMEX_FORMULE_NUTRIMENT")> _
    Public Class EvremexFormuleNutriment
        Implements INotifyPropertyChanged, ICloneable

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Takes the property name as a literal string, so it must match the property name exactly
        ''' for bindings to refresh.
        ''' </summary>
        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _Code_evremex_base As Integer
        ''' <summary>
        ''' One of four key columns. A tracked row's key cannot change under LINQ to SQL, so fill it
        ''' before attaching.
        ''' </summary>
        <Column(Storage:="_Code_evremex_base", IsPrimaryKey:=True)> _
        Public Property Code_evremex_base() As Integer
            Get
                Return Me._Code_evremex_base
            End Get
            Set(ByVal value As Integer)
                ' Assigning an equal value, as judged by FunctionsApplication.IsEquals, raises
                ' nothing.
                If Not FunctionsApplication.IsEquals(Me._Code_evremex_base, value) Then
                    Me._Code_evremex_base = value
                    OnPropertyChanged("Code_evremex_base")
                End If
            End Set
        End Property

        Private _Code_evremex_formule As Integer
        <Column(Storage:="_Code_evremex_formule", IsPrimaryKey:=True)> _
        Public Property Code_evremex_formule() As Integer
            Get
                Return Me._Code_evremex_formule
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_evremex_formule, value) Then
                    Me._Code_evremex_formule = value
                    OnPropertyChanged("Code_evremex_formule")
                End If
            End Set
        End Property

        Private _Code_application_jalvelio As Integer
        <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
        Public Property Code_application_jalvelio() As Integer
            Get
                Return Me._Code_application_jalvelio
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_application_jalvelio, value) Then
                    Me._Code_application_jalvelio = value
                    OnPropertyChanged("Code_application_jalvelio")
                End If
            End Set
        End Property

        Private _Code_nutriment As Integer
        <Column(Storage:="_Code_nutriment", IsPrimaryKey:=True)> _
        Public Property Code_nutriment() As Integer
            Get
                Return Me._Code_nutriment
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_nutriment, value) Then
                    Me._Code_nutriment = value
                    OnPropertyChanged("Code_nutriment")
                End If
            End Set
        End Property

        ''' <summary>
        ''' CanBeNull is stated explicitly. Nothing here stores NULL rather than zero, so a missing
        ''' amount stays distinct from 0.
        ''' </summary>
        Private _Valeur As System.Nullable(Of Single)
        <Column(Storage:="_Valeur", CanBeNull:=True)> _
        Public Property Valeur() As System.Nullable(Of Single)
            Get
                Return Me._Valeur
            End Get
            Set(ByVal value As System.Nullable(Of Single))
                If Not FunctionsApplication.IsEquals(Me._Valeur, value) Then
                    Me._Valeur = value
                    OnPropertyChanged("Valeur")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other columns, this setter skips the comparison and never raises
        ''' PropertyChanged.
        ''' </summary>
        Private _Statut As System.Nullable(Of Byte)
        <Column(Storage:="_Statut")> _
        Public Property Statut() As System.Nullable(Of Byte)
            Get
                Return Me._Statut
            End Get
            Set(ByVal value As System.Nullable(Of Byte))
                Me._Statut = value
            End Set
        End Property

        ''' <summary>
        ''' Shallow copy. The clone shares the NutrimentModuleRegionalX reference and the
        ''' PropertyChanged subscribers with the original.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone()
        End Function

        Private _NutrimentX As EntityRef(Of Nutriment)
        ''' <summary>
        ''' Only ThisKey is given, so LINQ to SQL matches Code_nutriment against the primary key of
        ''' Nutriment. The reference is looked up through the DataContext that loaded this row.
        ''' </summary>
        <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")> _
        Public Property NutrimentX() As Nutriment
            Get
                Return Me._NutrimentX.Entity
            End Get
            Set(ByVal value As Nutriment)
                ' Setting the entity does not copy its code into Code_nutriment; only
                ' NutrimentModuleRegionalX does that.
                Me._NutrimentX.Entity = value
            End Set
        End Property


        ''' <summary>
        ''' Has no Column or Association attribute, so LINQ to SQL neither loads nor saves this
        ''' reference. It lives only in memory.
        ''' </summary>
        Private _NutrimentModuleRegionalX As NutrimentModuleRegional
        Public Property NutrimentModuleRegionalX() As NutrimentModuleRegional
            Get
                Return Me._NutrimentModuleRegionalX
            End Get
            Set(ByVal value As NutrimentModuleRegional)
                ' The value is stored first, then its Code_nutriment is written straight into the
                ' backing field, bypassing the setter. No PropertyChanged is raised for
                ' Code_nutriment. Example: assigning an object whose Code_nutriment is 12 makes
                ' this row's key 12 silently.
                Me._NutrimentModuleRegionalX = value
                ' Assigning Nothing clears the reference but keeps the previous Code_nutriment.
                If Not IsNothing(value) Then
                    Me._Code_nutriment = Me._NutrimentModuleRegionalX.Code_nutriment
                End If
            End Set
        End Property

    End Class
End Namespace
