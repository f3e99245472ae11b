''' <summary>
''' The main-menu module groups of the Caltalin start pages: the Sandifeed menu under the name
''' those pages give it, with its own single instance.
''' </summary>
Public Class MenuCaltalinView
    Inherits MenuSandifeedView

    Private Shared ReadOnly _instanceCaltalin As New System.Lazy(Of MenuCaltalinView)(Function() New MenuCaltalinView(), System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)

    Public Shared Shadows ReadOnly Property Instance() As MenuCaltalinView
        Get
            Return _instanceCaltalin.Value
        End Get
    End Property
End Class
