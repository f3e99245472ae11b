''' <summary>
''' Protein-system strategies. Each SystemeProteiqueCalcul subclass chooses which Besoins protein
''' values go into the calculation list and which into the display list. Each also reports whether
''' the system has a single value. ICalculeApports has no members.
''' </summary>
Public Class ICalculeApports
End Class


#Region "SysteProteique"

Public Class SystemeProteiqueMAEff
    Inherits SystemeProteiqueCalcul

    Public Overrides ReadOnly Property SystemeProteiqueUnique() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' MAEff drives the calculation, but MAEffFixe is displayed, so the two can differ.
    ''' </summary>
    Public Overrides Function GetSystemeProteiqueCalcul() As Collections.Generic.List(Of Single)
        Return (New Single() {MAEff}).ToList
    End Function

    Public Overrides Function GetSystemeProteiqueAffichage() As Collections.Generic.List(Of Single)
        Return (New Single() {MAEffFixe()}).ToList
    End Function

End Class

Public Class SystemeProteiqueMAT
    Inherits SystemeProteiqueCalcul

    Public Overrides ReadOnly Property SystemeProteiqueUnique() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function GetSystemeProteiqueCalcul() As Collections.Generic.List(Of Single)
        ' MAT serves for both calculation and display.
        Return (New Single() {MAT}).ToList
    End Function

    Public Overrides Function GetSystemeProteiqueAffichage() As Collections.Generic.List(Of Single)
        Return (New Single() {MAT}).ToList
    End Function

End Class

Public Class SystemeProteiquePDINPDIE
    Inherits SystemeProteiqueCalcul

    Public Overrides ReadOnly Property SystemeProteiqueUnique() As Boolean
        Get
            ' False because both lists hold two values, PDIN first and PDIE second.
            Return False
        End Get
    End Property

    Public Overrides Function GetSystemeProteiqueCalcul() As Collections.Generic.List(Of Single)
        Return (New Single() {PDIN, PDIE}).ToList
    End Function

    Public Overrides Function GetSystemeProteiqueAffichage() As Collections.Generic.List(Of Single)
        Return (New Single() {PDIN, PDIE}).ToList
    End Function

End Class

Public Class SystemeProteiquePMS
    Inherits SystemeProteiqueCalcul

    Public Overrides ReadOnly Property SystemeProteiqueUnique() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function GetSystemeProteiqueCalcul() As Collections.Generic.List(Of Single)
        ' Calculation uses PMS, while display uses PMSFixe, which the ideal branch of
        ' CalculeBesoinsCL copies from PMS67.
        Return (New Single() {PMS}).ToList
    End Function

    Public Overrides Function GetSystemeProteiqueAffichage() As Collections.Generic.List(Of Single)
        Return (New Single() {PMSFixe}).ToList
    End Function

End Class

#End Region
