''' <summary>
''' Maps the BOUTON table.
''' </summary>
<Table(Name:="BOUTON")>
Public Class Bouton
    Inherits SelectableItem

    Private _Code_bouton As Integer

    <Column(Storage:="_Code_bouton", IsPrimaryKey:=True)>
    Public Property Code_bouton() As Integer
        Get
            Return _Code_bouton
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_bouton, value) Then
                _Code_bouton = value
                OnPropertyChanged("Code_bouton")
            End If
        End Set
    End Property

    Public Property ListeProductions As List(Of Production)

    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_bouton
        End Get
    End Property

    Public Sub CopyFrom(ByRef origin As Bouton)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

End Class
