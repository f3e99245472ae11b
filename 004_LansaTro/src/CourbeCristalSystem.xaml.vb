Imports System.Windows.Media.Animation

Partial Public Class CourbeCristalSystemIcownic

End Class
