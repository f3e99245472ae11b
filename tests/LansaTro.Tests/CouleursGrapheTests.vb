Imports Xunit

Namespace Tests
    ''' <summary>The values a ration's graph colour compares, as RenvoieCouleurSimple reads them.</summary>
    Public Class CouleursGrapheTests

        <Fact>
        Public Sub LesGraphesPDINEtPDIEComparentLesValeursDuSystemeProteique()
            ' RenvoieValeurArrondi must round to the nearest whole number, so 1234.4 gives 1234
            ' and 987.6 gives 988, with each graph type reading its own field of the PDIN/PDIE
            ' protein system.
            Dim besoins As New BesoinsCalcul With {.SystemeProteique = New SystemeProteiquePDINPDIE With {.PDIN = 1234.4F, .PDIE = 987.6F}}
            Assert.Equal(1234.0, CDbl(CouleursGraphe.RenvoieValeurArrondi(besoins, GraphType.PDIN)))
            Assert.Equal(988.0, CDbl(CouleursGraphe.RenvoieValeurArrondi(besoins, GraphType.PDIE)))
        End Sub
    End Class
End Namespace
