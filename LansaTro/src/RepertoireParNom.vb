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

    ''' <summary>
    ''' The words a member name stands for: underscores read as spaces, a capital after a
    ''' lower-case letter starts a new word in lower case ("CumulerProduits_CI" gives
    ''' "Cumuler produits CI").
    ''' </summary>
    Public Shared Function Libelle(ByVal nom As String) As String
        Return Text.RegularExpressions.Regex.Replace(nom.Replace("_", " "), "(?<=[a-z])[A-Z]", Function(m) " " & LCase(m.Value))
    End Function
End Class
