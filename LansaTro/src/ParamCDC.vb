''' <summary>
''' ArchivageProduitsAutomatique and BlocageProduitMAC both always return False, reading no state.
''' </summary>
Public Class ParamCDC

    Public Shared Function ArchivageProduitsAutomatique() As Boolean
        Return False
    End Function

    Public Shared Function BlocageProduitMAC() As Boolean
        Return False
    End Function
End Class
