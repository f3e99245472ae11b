' Builds SQL INSERT and UPDATE text for one table from the public properties of any object,
' reading each value by reflection, then logs the statement with EcritLog and runs it through
' myBaseConnector.LanceRequete. Property names are grouped by value type in string arrays, and
' each group has a converter that turns the current value into a SQL literal followed by a
' separator. RepositoryBuilder fills those arrays through chained setters and converts implicitly
' into the Repository it wraps. Create writes every listed column, while Save splits integer
' columns into non-key ones for SET and key ones for WHERE.
Imports System.Data.OleDb
Imports System.Reflection

Public Class Repository
    ''' <summary>
    ''' Each array holds property names that double as column names. All start empty, so a group
    ''' never set through the builder adds nothing to a statement. Create reads the Int list, while
    ''' Save reads the IntKey and IntNonKey lists instead.
    ''' </summary>
    Property ListeProprietesInt As String() = New String() {}
    Property ListeProprietesByte As String() = New String() {}
    Property ListeProprietesString As String() = New String() {}
    Property ListeProprietesBool As String() = New String() {}
    Property ListeProprietesDate As String() = New String() {}
    Property ListeProprietesFloat As String() = New String() {}
    Property ListeProprietesIntKey As String() = New String() {}
    Property ListeProprietesIntNonKey As String() = New String() {}

    ''' <summary>
    ''' The builder's setters return the builder itself, and its widening conversion yields the
    ''' Repository being filled.
    ''' </summary>
    Public Shared Function CreateBuilder() As RepositoryBuilder
        Return New RepositoryBuilder
    End Function
    ''' <summary>
    ''' Columns and values are emitted group by group in the same order (Int, Byte, String, Bool,
    ''' Date, Float), which keeps each value aligned with its column. The key and non-key integer
    ''' lists are not read here, so key columns must also be in ListeProprietesInt to be inserted.
    ''' </summary>
    Public Sub Create(table As String, source As Object)

        Dim requete As String = "Insert into " & table & " ("

        For Each liste In {ListeProprietesInt,
                           ListeProprietesByte,
                           ListeProprietesString,
                           ListeProprietesBool,
                           ListeProprietesDate,
                           ListeProprietesFloat}

            For Each item In liste
                requete += item & ","
            Next

        Next

        ' Every name and every literal ends with a comma, so cutting the last character closes the
        ' list. At least one property name is assumed, since the cut removes whatever character
        ' comes last.
        requete = Left(requete, requete.Length - 1)
        requete += ")"
        requete += " values ("

        For Each item In ListeProprietesInt
            requete += IntToRequest(source, item)
        Next

        For Each item In ListeProprietesByte
            requete += ByteToRequest(source, item)
        Next

        For Each item In ListeProprietesString
            requete += StringToRequest(source, item)
        Next

        For Each item In ListeProprietesBool
            requete += BoolToRequest(source, item)
        Next

        For Each item In ListeProprietesDate
            requete += DateToRequest(source, item)
        Next

        For Each item In ListeProprietesFloat
            requete += FloatToRequest(source, item)
        Next

        ' Same trim for the values, e.g. "values (5,'Nom',1," becomes "values (5,'Nom',1" before
        ' the closing parenthesis.
        requete = Left(requete, requete.Length - 1)
        requete += ")"
        EcritLog(requete)
        myBaseConnector.LanceRequete(requete)
    End Sub
    ''' <summary>
    ''' Produces text of the form "Update t set a=1,b='x' where k1=5 and k2=2". Non-key integers
    ''' plus the other groups form the SET list, and ListeProprietesIntKey forms only the WHERE
    ''' clause, so key columns are never rewritten.
    ''' </summary>
    Public Sub Save(table As String, source As Object)

        Dim requete As String = "Update " & table & " set "
        For Each item In ListeProprietesIntNonKey
            requete += item & "="
            requete += IntToRequest(source, item)
        Next

        For Each item In ListeProprietesByte
            requete += item & "="
            requete += ByteToRequest(source, item)
        Next

        For Each item In ListeProprietesString
            requete += item & "="
            requete += StringToRequest(source, item)
        Next

        For Each item In ListeProprietesBool
            requete += item & "="
            requete += BoolToRequest(source, item)
        Next

        For Each item In ListeProprietesDate
            requete += item & "="
            requete += DateToRequest(source, item)
        Next

        For Each item In ListeProprietesFloat
            requete += item & "="
            requete += FloatToRequest(source, item)
        Next

        requete = Left(requete, requete.Length - 1)
        requete += " where "

        ' Each key literal ends with " and ". With keys Code_produit=5 and Code_user=2, the text
        ' is "Code_produit=5 and Code_user=2 and ", and cutting five characters drops the final
        ' connector. At least one key is assumed.
        For Each item In ListeProprietesIntKey
            requete += item & "="
            requete += IntToKeyRequest(source, item)
        Next

        requete = Left(requete, requete.Length - 5)
        EcritLog(requete)
        myBaseConnector.LanceRequete(requete)
    End Sub

    ''' <summary>
    ''' The name must match a public property on the runtime type of source; otherwise GetProperty
    ''' returns Nothing and GetValue throws. The boxed value is converted to Nullable(Of Integer),
    ''' so a property holding Nothing becomes null and 42 becomes "42,".
    ''' </summary>
    Private Shared Function IntToRequest(source As Object, item As String) As String
        Dim requete As String = ""
        Dim info As PropertyInfo
        Dim value As System.Nullable(Of Integer)
        info = source.GetType.GetProperty(item)
        value = info.GetValue(source, Nothing)


        If Not IsNothing(value) Then
            requete = CStr(value) & ","
        Else
            requete = "null" & ","
        End If

        Return requete

    End Function
    ''' <summary>
    ''' Same conversion as IntToRequest, but with " and " as separator for chaining the WHERE
    ''' conditions in Save. A missing value yields the text "=null" after the column name.
    ''' </summary>
    Private Shared Function IntToKeyRequest(source As Object, item As String) As String
        Dim requete As String = ""
        Dim info As PropertyInfo
        Dim value As System.Nullable(Of Integer)
        info = source.GetType.GetProperty(item)
        value = info.GetValue(source, Nothing)

        If Not IsNothing(value) Then
            requete = CStr(value) & " and "
        Else
            requete = "null and "
        End If

        Return requete

    End Function
    ''' <summary>
    ''' Wraps the text in single quotes and doubles any embedded quote, so L'orge becomes
    ''' 'L''orge',.
    ''' </summary>
    Private Shared Function StringToRequest(source As Object, item As String) As String
        Dim requete As String
        Dim info As PropertyInfo
        Dim value As String
        info = source.GetType.GetProperty(item)
        value = info.GetValue(source, Nothing)
        requete = "'" & Replace(value, "'", "''") & "',"

        Return requete
    End Function
    ''' <summary>
    ''' Booleans are written as 1 or 0, and a missing value as null.
    ''' </summary>
    Private Shared Function BoolToRequest(source As Object, item As String) As String
        Dim requete As String
        Dim info As PropertyInfo
        Dim value As System.Nullable(Of Boolean)

        info = source.GetType.GetProperty(item)
        value = info.GetValue(source, Nothing)


        If Not IsNothing(value) Then
            If value Then
                requete = "1" & ","
            Else
                requete = "0" & ","
            End If
        Else
            requete = "null" & ","
        End If

        Return requete
    End Function
    Private Shared Function ByteToRequest(source As Object, item As String) As String
        Dim requete As String
        Dim info As PropertyInfo
        Dim value As System.Nullable(Of Byte)

        info = source.GetType.GetProperty(item)
        value = info.GetValue(source, Nothing)

        If Not IsNothing(value) Then
            requete = CStr(value) & ","
        Else
            requete = "null" & ","
        End If

        Return requete

    End Function
    ''' <summary>
    ''' Keeps only year, month and day, quoted, and drops the time of day. In a .NET custom format
    ''' the slash stands for the current culture's date separator, so the separator follows the
    ''' machine's settings.
    ''' </summary>
    Private Shared Function DateToRequest(source As Object, item As String) As String
        Dim requete As String
        Dim info As PropertyInfo
        Dim value As System.Nullable(Of DateTime)

        info = source.GetType.GetProperty(item)
        value = info.GetValue(source, Nothing)

        If Not IsNothing(value) Then
            requete = "'" & Format(value, "yyyy/MM/dd") & "',"
        Else
            requete = "null" & ","
        End If

        Return requete
    End Function
    ''' <summary>
    ''' The invariant culture keeps the decimal separator a period, e.g. 2.5 rather than the 2,5 a
    ''' French culture gives, which would split into two entries of the comma-separated list.
    ''' </summary>
    Private Shared Function FloatToRequest(source As Object, item As String) As String
        Dim requete As String
        Dim info As PropertyInfo
        Dim value As System.Nullable(Of Single)

        info = source.GetType.GetProperty(item)
        value = info.GetValue(source, Nothing)

        If Not IsNothing(value) Then
            requete = value.Value.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        Else
            requete = "null" & ","
        End If

        Return requete
    End Function

End Class

''' <summary>
''' Fluent builder around a single Repository created with it. Each setter replaces one name array
''' and returns the same builder so calls can be chained.
''' </summary>
Public Class RepositoryBuilder
    Private monRepository As New Repository

    Public Function SetListeInt(liste As String()) As RepositoryBuilder
        monRepository.ListeProprietesInt = liste
        Return Me
    End Function
    Public Function SetListeByte(liste As String()) As RepositoryBuilder
        monRepository.ListeProprietesByte = liste
        Return Me
    End Function
    Public Function SetListeString(liste As String()) As RepositoryBuilder
        monRepository.ListeProprietesString = liste
        Return Me
    End Function
    Public Function SetListeBool(liste As String()) As RepositoryBuilder
        monRepository.ListeProprietesBool = liste
        Return Me
    End Function
    Public Function SetListeDate(liste As String()) As RepositoryBuilder
        monRepository.ListeProprietesDate = liste
        Return Me
    End Function
    Public Function SetListeFloat(liste As String()) As RepositoryBuilder
        monRepository.ListeProprietesFloat = liste
        Return Me
    End Function
    Public Function SetListeIntKey(liste As String()) As RepositoryBuilder
        monRepository.ListeProprietesIntKey = liste
        Return Me
    End Function
    Public Function SetListeIntNonKey(liste As String()) As RepositoryBuilder
        monRepository.ListeProprietesIntNonKey = liste
        Return Me
    End Function

    ''' <summary>
    ''' Lets a builder chain be assigned straight to a Repository variable. It hands back the
    ''' wrapped instance itself, so later setter calls on the same builder still change that
    ''' Repository.
    ''' </summary>
    Public Shared Widening Operator CType(rep As RepositoryBuilder) As Repository
        Return rep.monRepository
    End Operator

End Class
