''' <summary>
''' Sandifeed's own start page, a Page as its XAML declares; PageVideSandifeed.xaml.vb holds its code.
''' </summary>
Public Class PageVideSandifeed
    Inherits Page
End Class
