' Passes the bound value's text through GestionPwd.Krypt in both directions, so the displayed and
' stored forms come from the same function. A Nothing value, or an exception (which is logged),
' yields an empty string.
Imports System.Globalization
Imports System
Imports System.Text
Imports System.Windows.Data

Public Class KryptConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If Not IsNothing(value) Then
            Try
                Return GestionPwd.Krypt(value.ToString)
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Uses the same Krypt call as Convert rather than a separate inverse.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If Not IsNothing(value) Then
            Try
                Return GestionPwd.Krypt(value.ToString)
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If

        Return ""
    End Function
End Class
