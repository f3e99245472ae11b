Imports System.Dynamic

''' <summary>
''' An object the markup binds by member name (Path=...) through an x:Static of Declarations
''' (REP_PP, REP_TRADUC...): each member read gives what the object's rule makes of the name.
''' </summary>
Public Class RepertoireParNom
    Inherits DynamicObject

    Private ReadOnly regle As Func(Of String, Object)

    Public Sub New(ByVal regle As Func(Of String, Object))
        Me.regle = regle
    End Sub

    Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
        result = regle(binder.Name)
        Return True
    End Function
End Class
