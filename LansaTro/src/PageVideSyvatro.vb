''' <summary>
''' Syvatro's own start page, a Page as its XAML declares; PageVideSyvatro.xaml.vb holds its code.
''' </summary>
Public Class PageVideSyvatro
    Inherits Page
End Class
