''' <summary>
''' Sandifeed's own start page, a Page as its XAML declares; PageVideSandifeed.xaml.vb holds its code.
''' </summary>
Partial Public Class PageVideSandifeed
    Inherits Page
End Class
