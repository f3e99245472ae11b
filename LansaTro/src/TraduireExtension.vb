Imports System.Windows.Markup

''' <summary>
''' {Traduire texte} or {Traduire Texte='texte'} in XAML: the text translated by TraitementChaines.
''' </summary>
Public Class TraduireExtension
    Inherits MarkupExtension

    Public Property Texte As String

    ''' <summary>
    ''' Set by the check boxes of the parametrage screens; their caption is translated the same way.
    ''' </summary>
    Public Property SansSoleil As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal texte As String)
        Me.Texte = texte
    End Sub

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Return TraitementChaines.Traduire(Texte)
    End Function

End Class

''' <summary>
''' {Loc Key=CLE} in XAML: the key translated by TraitementChaines, like Traduire.
''' </summary>
Public Class LocExtension
    Inherits MarkupExtension

    Public Property Key As String

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Return TraitementChaines.Traduire(Key)
    End Function

End Class

''' <summary>
''' {Traduction texte} in XAML: the text translated by TraitementChaines, like Traduire.
''' </summary>
Public Class TraductionExtension
    Inherits MarkupExtension

    Public Property Texte As String

    Public Sub New(ByVal texte As String)
        Me.Texte = texte
    End Sub

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Return TraitementChaines.Traduire(Texte)
    End Function

End Class

Namespace Resources
    ''' <summary>
    ''' {TraduireJalveLio texte} in XAML: the text translated for the running application through
    ''' GestionTraduction.
    ''' </summary>
    Public Class TraduireJalveLioExtension
        Inherits MarkupExtension

        Public Property Texte As String

        Public Sub New(ByVal texte As String)
            Me.Texte = texte
        End Sub

        Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
            Return GestionTraduction.Traduire(Texte)
        End Function

    End Class
End Namespace
