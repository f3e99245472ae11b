' Defines WPF menu item, radio button, tab item, text block and text box subclasses that each
' implement IElementTraduction by adding a CodeSolution property. Each class stores the code in a
' private field that starts at CodesApplicationJalvelio.Generique, so a control declared without a
' code falls back to that value. The property is a plain CLR property, so it can be set as a XAML
' attribute but cannot be the target of a data binding or a style setter.
Imports System.Windows
Imports System.Windows.Controls


Imports LansaTro.EnumsApplication

Public Class MenuItemTraduction
    Inherits MenuItem
    Implements IElementTraduction

    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique

    ''' <summary>
    ''' The getter and setter use the field directly with no change notification, so nothing is told
    ''' when the code changes after load.
    ''' </summary>
    Public Property CodeSolution As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return Me._codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            Me._codeSolution = value
        End Set
    End Property

End Class

Public Class RadioButtonTraduction
    Inherits RadioButton
    Implements IElementTraduction

    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique

    Public Property CodeSolution As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return Me._codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            Me._codeSolution = value
        End Set
    End Property

End Class

Public Class TabItemTraduction
    Inherits TabItem
    Implements IElementTraduction

    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique

    Public Property CodeSolution As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return Me._codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            Me._codeSolution = value
        End Set
    End Property

End Class

Public Class TextBlockTraduction
    Inherits TextBlock
    Implements IElementTraduction

    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique

    Public Property CodeSolution As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return Me._codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            Me._codeSolution = value
        End Set
    End Property

End Class

''' <summary>
''' Repeats the same field and property as the classes above, because each class derives from a
''' different WPF base type and Visual Basic classes cannot inherit from more than one.
''' </summary>
Public Class TextBoxTraduction
    Inherits TextBox
    Implements IElementTraduction

    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique

    Public Property CodeSolution As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return Me._codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            Me._codeSolution = value
        End Set
    End Property

End Class
