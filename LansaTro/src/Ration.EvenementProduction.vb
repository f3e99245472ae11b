Partial Public Class Ration
    ''' <summary>
    ''' The ration's production changed other than through the screen's production combo; the
    ''' screen answers it as a change of that combo.
    ''' </summary>
    Public Event ProductionChanged As SelectionChangedEventHandler
End Class
