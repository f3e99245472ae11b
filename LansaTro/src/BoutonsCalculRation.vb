''' <summary>
''' The action buttons of the ration screen. Each is a Button showing its action; the page
''' handles its Click and, through IsActiv, whether it can be pressed now.
''' </summary>
Public MustInherit Class BoutonActivable
    Inherits Button
    Public Property IsActiv As Boolean
        Get
            Return IsEnabled
        End Get
        Set(value As Boolean)
            IsEnabled = value
        End Set
    End Property
End Class

Public Class BtnParametrage
    Inherits BoutonActivable
    Public Sub New()
        Text = "Paramétrage"
    End Sub
    ''' <summary>
    ''' The caption the screen gives the button.
    ''' </summary>
    Public Property Text As String
        Get
            Return CStr(Content)
        End Get
        Set(value As String)
            Content = value
        End Set
    End Property
End Class

Public Class ucExtractionMelange
    Inherits BoutonActivable
    Public Sub New()
        Content = "Extraction mélange"
    End Sub
End Class

Public Class btnDetailRation
    Inherits BoutonActivable
    Public Sub New()
        Content = "Détail ration"
    End Sub
End Class

Public Class btnCristalSystem
    Inherits BoutonActivable
    Public Sub New()
        Content = "Cristal System"
    End Sub
End Class

Public Class btnRationAlternative
    Inherits BoutonActivable
    Public Sub New()
        Content = "Ration alternative"
    End Sub
End Class

Public Class btnModifier
    Inherits BoutonActivable
    Public Sub New()
        Content = "Modifier"
    End Sub
End Class

Public Class btnValider
    Inherits BoutonActivable
    Public Sub New()
        Content = "Valider"
    End Sub
End Class

''' <summary>
''' Adds a zootechnical effect. The page acts on MouseLeftButtonDown, which a Button would swallow,
''' so this is a plain content control; IsActiv tells whether it can be used now.
''' </summary>
Public Class btnEffetZootechnique
    Inherits ContentControl
    Public Sub New()
        Content = "Effet zootechnique"
        Cursor = Cursors.Hand
    End Sub
    Public Property IsActiv As Boolean
        Get
            Return IsEnabled
        End Get
        Set(value As Boolean)
            IsEnabled = value
        End Set
    End Property
End Class
