' Rebuilds the control's display on each refresh: a new NDFindigView is filled from a ration,
' bound as data context, and gives the arrow panel its top offset.
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Public Class NDFindig
    Inherits UserControl
    Private rationEnCours As Ration

    Public Sub New()
        InitializeComponent()
        TraduireForm(Me)
    End Sub
    Public Function Rafraichit(newRation As Ration) As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim newNDFIndigView = New NDFindigView
        Rafraichit = newNDFIndigView.Rafraichit(newRation, Nothing)
        ' Bound even when the view's refresh returned False.
        Me.DataContext = newNDFIndigView
        Canvas.SetTop(stkArrow, newNDFIndigView.TopArrow)
    End Function
End Class
