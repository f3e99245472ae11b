''' <summary>
''' WPF controls, panels and DataGrid columns are subclassed so that each also carries the
''' CodeSolution property required by IElementTraduction. All ten classes repeat the same pattern: a
''' backing field defaulting to Generique and a property that stores and returns it. They add no
''' behaviour of their own, so code written against IElementTraduction can read or set the solution
''' code on any of these elements in the same way.
''' </summary>
Public Class ButtonTraduction
    Inherits System.Windows.Controls.Button
    Implements IElementTraduction
    ''' <summary>
    ''' Elements left unset in markup or code report Generique.
    ''' </summary>
    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique
    ''' <summary>
    ''' This is a plain CLR property, not a dependency property, so markup can give it a literal
    ''' value but it cannot be a binding target, and setting it raises no change notification.
    ''' </summary>
    Public Property CodeSolution() As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            _codeSolution = value
        End Set
    End Property
End Class
''' <summary>
''' Same pattern as ButtonTraduction, on a CheckBox; checked state and content behave exactly as in
''' the base control.
''' </summary>
Public Class CheckBoxTraduction
    Inherits System.Windows.Controls.CheckBox
    Implements IElementTraduction
    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique
    Public Property CodeSolution() As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            _codeSolution = value
        End Set
    End Property
End Class
''' <summary>
''' On a Grid the code belongs to the panel itself; the children inside it keep their own
''' CodeSolution values if they implement the interface.
''' </summary>
Public Class GridTraduction
    Inherits System.Windows.Controls.Grid
    Implements IElementTraduction
    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique
    Public Property CodeSolution() As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            _codeSolution = value
        End Set
    End Property
End Class
''' <summary>
''' Same pattern on a GroupBox, whose header and content are inherited unchanged from the base
''' class.
''' </summary>
Public Class GroupBoxTraduction
    Inherits System.Windows.Controls.GroupBox
    Implements IElementTraduction
    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique
    Public Property CodeSolution() As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            _codeSolution = value
        End Set
    End Property
End Class
''' <summary>
''' The DataGrid column classes derive from DataGridColumn rather than from a control, so the code
''' is held by the column definition and not by the generated cells.
''' </summary>
Public Class DataGridTextColumnTraduction
    Inherits System.Windows.Controls.DataGridTextColumn
    Implements IElementTraduction
    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique
    Public Property CodeSolution() As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            _codeSolution = value
        End Set
    End Property
End Class
''' <summary>
''' Template column variant; the cell templates themselves carry no CodeSolution unless their
''' elements are also of these types.
''' </summary>
Public Class DataGridTemplateColumnTraduction
    Inherits System.Windows.Controls.DataGridTemplateColumn
    Implements IElementTraduction
    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique
    Public Property CodeSolution() As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            _codeSolution = value
        End Set
    End Property
End Class
''' <summary>
''' Check box column variant of the same pattern, default Generique.
''' </summary>
Public Class DataGridCheckBoxColumnTraduction
    Inherits System.Windows.Controls.DataGridCheckBoxColumn
    Implements IElementTraduction
    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique
    Public Property CodeSolution() As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            _codeSolution = value
        End Set
    End Property
End Class
''' <summary>
''' Combo box column variant; item sources and selection bindings are inherited unchanged.
''' </summary>
Public Class DataGridComboBoxColumnTraduction
    Inherits System.Windows.Controls.DataGridComboBoxColumn
    Implements IElementTraduction
    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique
    Public Property CodeSolution() As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            _codeSolution = value
        End Set
    End Property
End Class
''' <summary>
''' Image variant; the image source is untouched, only the solution code is added.
''' </summary>
Public Class ImageTraduction
    Inherits System.Windows.Controls.Image
    Implements IElementTraduction
    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique
    Public Property CodeSolution() As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            _codeSolution = value
        End Set
    End Property
End Class
''' <summary>
''' Label variant, the last of the ten classes, following the identical field-and-property pattern.
''' </summary>
Public Class LabelTraduction
    Inherits System.Windows.Controls.Label
    Implements IElementTraduction
    Private _codeSolution As EnumsApplication.CodesApplicationJalvelio = EnumsApplication.CodesApplicationJalvelio.Generique
    Public Property CodeSolution() As EnumsApplication.CodesApplicationJalvelio Implements IElementTraduction.CodeSolution
        Get
            Return _codeSolution
        End Get
        Set(ByVal value As EnumsApplication.CodesApplicationJalvelio)
            _codeSolution = value
        End Set
    End Property
End Class
