Imports System

Namespace Entities.Application
Public Class Version


    Private number As String
    Public Sub New(ByVal number As String)
        If IsValidNumber(number) Then
            Me.number = number
        Else
            Me.number = ""
        End If
    End Sub
    Public Function PrintVersion() As String
        Return Me.number
    End Function
    Public Overloads Shared Operator <(ByVal a As Version, ByVal b As Version) As Boolean
        ' Defined by swapping the operands into >, so both operators share the empty-version
        ' rules.
        Return b > a
    End Operator
    ''' <summary>
    ''' An empty version is never newer, and any valid version is newer than an empty one, so two
    ''' empty versions are neither greater nor smaller.
    ''' </summary>
    Public Overloads Shared Operator >(ByVal a As Version, ByVal b As Version) As Boolean
        If a.PrintVersion = "" Then
            Return False
        End If
        If b.PrintVersion = "" Then
            Return True
        End If
        Dim num1 As String() = a.VersionToArray
        Dim num2 As String() = b.VersionToArray
        ' The first differing part decides the result, and every non-empty stored number has
        ' exactly four integer parts.
        For i As Integer = 0 To 3
            If (Integer.Parse(num1(i)) > Integer.Parse(num2(i))) Then
                Return True
            End If
            If (Integer.Parse(num1(i)) < Integer.Parse(num2(i))) Then
                Return False
            End If
        Next
        ' Equal versions return False both ways.
        Return False
    End Operator
    Private Function VersionToArray() As String()
        Return Me.PrintVersion.Split("."c)
    End Function
    Public Shared Function IsValidNumber(ByVal number As String) As Boolean
        Dim runningNumbers As String() = number.Split("."c)

        ' Numbers with three or five parts, such as "1.2.3", fail here.
        If Not runningNumbers.Length = 4 Then
            Return False
        End If

        For i As Integer = 0 To 3
            Dim n As Integer
            If Not Integer.TryParse(runningNumbers(i), n) Then
                Return False
            End If

            ' TryParse accepts a leading minus sign, so a part like "-1" parses and must be
            ' rejected here.
            If n < 0 Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
End Namespace
