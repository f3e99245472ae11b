Imports System.Windows.Media.Animation

Partial Public Class CourbeCristalSystemIcownic

End Class

''' <summary>
''' The same curve under the name the ration's Cristal System page gives it.
''' </summary>
Public Class CourbeCristalSystem
    Inherits CourbeCristalSystemIcownic
End Class
