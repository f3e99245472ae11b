''' <summary>The calculation options of an application (standard or IdealSystem).</summary>
Public Interface IOptionCalcul
    Function IdealSystem() As Boolean?
    Function ImprimerLogo() As Boolean
    Function RenvoieEchelleComparaison() As Integer
    Function RenvoieValeurPP(ByVal listeIndicateursCalcul As IndicateursCalcul) As Single?
    Function RenvoieMethodeCalcul(ByVal quel_besoin As Integer?) As Declarations.OptionCouverture
End Interface
