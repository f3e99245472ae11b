' Converters that resolve a displayed name against a lookup table named by the binding parameter,
' plus one that colors empty text. TraductionConverter queries the table directly for the code
' whose Nom matches, then asks GestionDonnees.RenvoieNom for the name stored for that code. It
' falls back to the original text when no code or no name is found.
' TraductionSansInconnueConverter does the same through GestionDonnees.RenvoieCode and turns
' "INCONNUE" into an empty string. Both pass values back unchanged and return an empty string
' after logging any exception.
Imports System.Globalization
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Windows.Data
Imports System.Windows.Media

Public Class TraductionConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim codeTable As String = ""
        Dim traduction As String
        Dim codeOrigine As String
        Dim nomTable As String

        If Not IsNothing(value) Then
            Try
                traduction = value.ToString
                ' The parameter supplies the table name and is required: a Nothing parameter
                ' throws, the exception is logged, and the result is "".
                nomTable = parameter.ToString
                Dim codeTableColumn As String = "Code_" & nomTable
                ' Single quotes in the name are doubled. For parameter Pays and value O'Neil the
                ' query is Select Code_Pays from Pays where Nom = 'O''Neil'.
                Dim sql As String = "Select " & codeTableColumn & " from " & nomTable & " where Nom = '" & Replace(traduction, "'", "''") & "'"
                Dim ListeLignes As IList = Declarations.myBaseConnector.getAllLignes(sql)
                ' When several rows share the name, the last row's code is kept; no rows leaves
                ' codeTable empty.
                For Each _l In ListeLignes
                    codeTable = _l.Item(0)
                Next

                ' No matching code means the bound value is returned as it came in.
                If codeTable = "" Then
                    'aller chercher le nom inconnue
                    codeOrigine = value
                Else
                    codeOrigine = GestionDonnees.RenvoieNom(codeTable, nomTable, "", "", "", False, True, False, "")
                End If

                ' RenvoieNom returning Nothing falls back to the original text.
                If IsNothing(codeOrigine) Then
                    'aller chercher le nom inconnue
                    codeOrigine = traduction
                End If
                Return codeOrigine

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If

        ' Reached for a Nothing value or after a logged exception.
        Return ""
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Returns the edited text unchanged; it is not turned back into a code.
        Return value
    End Function
End Class

Public Class NothingToBackgroundConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Implicit conversion to String. Nothing also equals "" in Visual Basic, so null and empty
        ' text both get ColorLightRed.
        Dim text As String = value
        Dim color As SolidColorBrush

        If text = "" Then
            color = CType(Declarations.MyMainWindow.FindResource("ColorLightRed"), SolidColorBrush)
        Else
            color = CType(Declarations.MyMainWindow.FindResource("BackgroundTextApplication"), SolidColorBrush)
        End If

        Return color
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Public Class TraductionSansInconnueConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim codeTable As String
        Dim traduction As String
        Dim codeOrigine As String
        Dim nomTable As String

        If Not IsNothing(value) Then
            Try
                traduction = value.ToString
                ' The comparison ignores case, so "Inconnue" and "inconnue" also map to an empty
                ' string.
                If traduction.ToUpper = "INCONNUE" Then
                    codeOrigine = ""
                Else
                    nomTable = parameter.ToString
                    ' RenvoieCode replaces the direct query used by TraductionConverter; an empty
                    ' result keeps the original value.
                    codeTable = GestionDonnees.RenvoieCode(traduction, nomTable, "", "", False, True)
                    If codeTable = "" Then
                        'aller chercher le nom inconnue
                        codeOrigine = value
                    Else
                        codeOrigine = GestionDonnees.RenvoieNom(codeTable, nomTable, "", "", "", False, True, False, "")
                    End If
                    ' Same fallback as TraductionConverter when no name is stored for the code.
                    If IsNothing(codeOrigine) Then
                        'aller chercher le nom inconnue
                        codeOrigine = traduction
                    End If
                End If
                Return codeOrigine

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If

        Return ""
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Passes the value through unchanged, like TraductionConverter.
        Return value
    End Function
End Class
