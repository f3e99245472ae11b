Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports System.Windows.Navigation
Imports System.Windows.Shapes

Partial Public Class Param_Produit
    Inherits System.Windows.Controls.Page
    Implements IDisposable


    Private ParentPage As Object
    Private rationEnCours As Ration
    Private _ecranEnCours As EtatEcran
    Private _visualisation As Boolean



    Private _nomFichierRecuperation As String

    '22/04/2021

    Private ViewModel As ProduitCommunViewModel

    '08/10/2018
    '16/10/2018

    Private disposedValue As Boolean

    ''' <summary>
    ''' Follows the usual dispose pattern: disposedValue turns every call after the first into a
    ''' no-op, and the Navigation and Win references are cleared only when disposing is True.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Detaches the navigation and window handlers.
                Navigation = Nothing
                Win = Nothing
            End If
            ' Set outside the disposing branch, so a call with disposing False also marks the page
            ' as disposed.
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Called after cleanup so the runtime does not finalize an instance that is already
        ' disposed.
        GC.SuppressFinalize(Me)
    End Sub

End Class
