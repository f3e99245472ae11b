''' <summary>
''' Abstract base for every ration type shown. GetBuilder first asks the subclass for its concrete
''' builder, then lets it apply ration-specific parameters. The default parameter step changes
''' nothing, and criteria are modifiable unless a subclass overrides that.
''' </summary>
Public MustInherit Class RationProduction
   ''' <summary>
   ''' SetRation and the RationEnCours setter both write this field, but GetBuilder reads its
   ''' argument rather than the field.
   ''' </summary>
   Private _rationEnCours As Ration

   Public Sub SetRation(ration As Ration)
       _rationEnCours = ration
   End Sub

   Public Property RationEnCours As Ration
       Get
           Return _rationEnCours
       End Get
       Set(value As Ration)
           _rationEnCours = value
       End Set
   End Property

   Public MustOverride Function InitBuilder() As CalculBesoinsBuilder

   Public Overridable Function CriteresModifiables() As Boolean
       Return True
   End Function

   ''' <summary>
   ''' The order matters: parameters are applied to the freshly created builder, so InitBuilder must
   ''' run first.
   ''' </summary>
   Public Function GetBuilder(rationEnCours As Ration) As CalculBesoinsBuilder
       Dim builder As CalculBesoinsBuilder
       builder = InitBuilder()
       builder = InitParametresBuilder(builder, rationEnCours)
       Return builder
   End Function

   Public Overridable Function InitParametresBuilder(builder As CalculBesoinsBuilder, rationEnCours As Ration) As CalculBesoinsBuilder
       Return builder
   End Function


End Class
