''' <summary>
''' Translated labels that the markup reads through x:Static.
''' </summary>
Public Class Traducteur

    Public Shared ReadOnly Property CONSULTATION As String
        Get
            Return TraitementChaines.Traduire("Consultation")
        End Get
    End Property

End Class
