''' <summary>
''' How an application (or a region of it) handles a nutrient for its laboratory and formulation
''' files: the codes it goes by there, the coefficients applied and its display order. The mapped
''' classes NutrimentApplicationJALVELIO and NutrimentApplicationJALVELIORegion carry the columns.
''' </summary>
Public MustInherit Class ParametresNutriment
    Implements INotifyPropertyChanged
    Implements ICloneable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public MustOverride Property Code_application_jalvelio() As Integer
    Public MustOverride Property Code_nutriment() As Integer
    Public MustOverride Property NutrimentX() As Nutriment
    Public MustOverride Property Statut() As Nullable(Of Byte)
    Public MustOverride Property Ordre_affichage() As Nullable(Of Integer)
    Public MustOverride Property Code_labo() As String
    Public MustOverride Property Coeff_labo() As Nullable(Of Single)
    Public MustOverride Property Code_formulation() As String
    Public MustOverride Property Coeff_formulation() As Nullable(Of Single)

    ''' <summary>The nutrient's name, as the laboratory and formulation files give it.</summary>
    Public ReadOnly Property Nom_affichage() As String
        Get
            If IsNothing(NutrimentX) Then Return ""
            Return NutrimentX.Nom
        End Get
    End Property

    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
