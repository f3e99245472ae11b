' Maps one nutrient value of a regional formula for LINQ to SQL. The key has five columns, and
' Valeur holds an optional amount. All key setters and Valeur raise PropertyChanged only on a
' change reported by FunctionsApplication.IsEquals. Statut is assigned silently. Code_nutriment
' links the row to a Nutriment through the LINQ association NutrimentX, and is also overwritten
' whenever a non-Nothing NutrimentModuleRegionalX is assigned. That reference is held only in
' memory.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
Imports LansaTro.Evremex.DAO

Namespace Evremex.DAO
    ''' <summary>
    ''' One row per nutrient of a regional formula. The key is the four key columns of
    ''' EvremexFormuleRegional plus Code_nutriment. Columns with no Name take the property name.
    ''' </summary>
    <Table(Name:="EVREMEX_FORMULE_REGIONAL_NUTRIMENT")> _
    Public Class EvremexFormuleRegionalNutriment
        Implements INotifyPropertyChanged, ICloneable
        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' The name argument must match a property exactly, since callers pass literals.
        ''' </summary>
        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _Code_evremex_base_regional As Integer
        ''' <summary>
        ''' Key column. LINQ to SQL refuses key changes on rows it already tracks, so set every key
        ''' before attaching or inserting.
        ''' </summary>
        <Column(Storage:="_Code_evremex_base_regional", isprimarykey:=True)> _
        Public Property Code_evremex_base_regional() As Integer
            Get
                Return Me._Code_evremex_base_regional
            End Get
            Set(ByVal value As Integer)
                ' A repeated equal value, for example 3 over 3, is neither stored again nor
                ' announced.
                If Not FunctionsApplication.IsEquals(Me._Code_evremex_base_regional, value) Then
                    Me._Code_evremex_base_regional = value
                    OnPropertyChanged("Code_evremex_base_regional")
                End If
            End Set
        End Property

        Private _Code_region As Integer
        <Column(Storage:="_Code_region", isprimarykey:=True)> _
        Public Property Code_region() As Integer
            Get
                Return Me._Code_region
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_region, value) Then
                    Me._Code_region = value
                    OnPropertyChanged("Code_region")
                End If
            End Set
        End Property

        Private _Code_evremex_formule_regional As Integer
        <Column(Storage:="_Code_evremex_formule_regional", isprimarykey:=True)> _
        Public Property Code_evremex_formule_regional() As Integer
            Get
                Return Me._Code_evremex_formule_regional
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_evremex_formule_regional, value) Then
                    Me._Code_evremex_formule_regional = value
                    OnPropertyChanged("Code_evremex_formule_regional")
                End If
            End Set
        End Property

        Private _Code_application_jalvelio As Integer
        <Column(Storage:="_Code_application_jalvelio", isprimarykey:=True)> _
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
        ''' <summary>
        ''' Last key column and the foreign key for NutrimentX. NutrimentModuleRegionalX can also
        ''' change it without going through this setter.
        ''' </summary>
        <Column(Storage:="_Code_nutriment", isprimarykey:=True)> _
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

        Private _Valeur As System.Nullable(Of Single)
        ''' <summary>
        ''' Nothing maps to NULL, keeping "no amount" separate from an amount of 0.
        ''' </summary>
        <Column(Storage:="_Valeur", canbenull:=True)> _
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
        ''' Set without comparison and without PropertyChanged, so bound views do not see Statut
        ''' changes.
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
        ''' Field-by-field copy. The clone keeps the same NutrimentModuleRegionalX object and the
        ''' same event subscribers as the original.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone()
        End Function
        Private _NutrimentX As EntityRef(Of Nutriment)
        ''' <summary>
        ''' With only ThisKey set, LINQ to SQL matches Code_nutriment against the primary key of
        ''' Nutriment and loads the referenced row through the DataContext.
        ''' </summary>
        <Association(Storage:="_NutrimentX", ThisKey:="Code_nutriment")> _
        Public Property NutrimentX() As Nutriment
            Get
                Return Me._NutrimentX.Entity
            End Get
            Set(ByVal value As Nutriment)
                ' Setting this does not update Code_nutriment.
                Me._NutrimentX.Entity = value
            End Set
        End Property


        ''' <summary>
        ''' Not mapped, so it is never loaded or saved. It must be set by code after the row is
        ''' read.
        ''' </summary>
        Private _NutrimentModuleRegionalX As NutrimentModuleRegional
        Public Property NutrimentModuleRegionalX() As NutrimentModuleRegional
            Get
                Return Me._NutrimentModuleRegionalX
            End Get
            Set(ByVal value As NutrimentModuleRegional)
                ' After storing the reference, copies its Code_nutriment into the backing field
                ' directly. Because the public setter is bypassed, the key changes without a
                ' PropertyChanged. Example: a module nutrient with code 8 turns this row's
                ' Code_nutriment into 8.
                Me._NutrimentModuleRegionalX = value
                ' With Nothing, only the reference is cleared and the earlier Code_nutriment is
                ' kept.
                If Not IsNothing(value) Then
                    Me._Code_nutriment = Me._NutrimentModuleRegionalX.Code_nutriment
                End If
            End Set
        End Property
    End Class

End Namespace
