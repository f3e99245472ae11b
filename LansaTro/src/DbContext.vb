Imports System.Data.Linq

''' <summary>
''' LINQ to SQL context over the SQL Server Compact database file.
''' </summary>
Public Class DbContext
    Inherits DataContext
    Implements IDisposable

    Public Sub New()
        ' The default database file is REPERTOIRE_BASE and NOM_BASE joined with a backslash.
        MyBase.New(REPERTOIRE_BASE & "\" & NOM_BASE)
    End Sub

    Public Sub New(ByVal database As String)
        MyBase.New(database)
    End Sub

    Private disposedValue As Boolean ' Pour détecter les appels redondants

    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then

            Dim oProperties() As Reflection.PropertyInfo

            oProperties = Me.GetType.GetProperties

            For Each oProperty As System.Reflection.PropertyInfo In oProperties
                Dim oSousProperties() As System.Reflection.PropertyInfo = oProperty.GetType.GetProperties
                For Each oSousProperty As System.Reflection.PropertyInfo In oSousProperties

                Next
            Next

            MyBase.Dispose(disposing)
        End If

        ' Set on every call, so repeated calls skip the block above.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Placez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
