''' <summary>
''' Velvatra's own start page, a Page as its XAML declares; PageVideVelvatra.xaml.vb holds its code.
''' </summary>
Partial Public Class PageVideVelvatra
    Inherits Page
End Class
