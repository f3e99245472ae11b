''' <summary>
''' Elvevan's own start page, a Page as its XAML declares; PageVideElvevan.xaml.vb holds its code.
''' </summary>
Public Class PageVideElvevan
    Inherits Page

End Class
