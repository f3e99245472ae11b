' Collapses duplicate rows in INDICATEUR_CALCUL and NUTRIMENT_CALCUL. Rows count as duplicates
' when they share calculation, user, region, indicator or nutrient, step, level and robot flag.
' Each table is grouped on those columns, and every group with more than one value is replaced by
' a single row holding the largest value with STATUT 1. All of this runs as SQL text sent to
' myBaseConnector, one table after the other. AppliqueSchema runs at the end only if some group
' was rewritten.
Imports System.Data.SqlClient

Public Class Patch44
    Inherits PatchCommun

    Public Overrides Function GetNumeroPatch() As Integer

        Return 44

    End Function

    Public Overrides Function GetNomPatch() As String

        Return "Suppression des doublons dans les tables INDICATEUR_CALCUL et NUTRIMENT_CALCUL"

    End Function


    Public Overrides Function AppliquerPatch() As Boolean

        ' The patch proceeds only when patch 34 is recorded, and otherwise reports failure. This
        ' lookup sits outside the Try, so an exception here is not passed to ErrorMessage and
        ' propagates to the caller.
        Dim pat As Patch = (From pt In db.Patch Where pt.Code_patch = 34 Select pt).SingleOrDefault
        If IsNothing(pat) Then Return False

        Try
            Dim Correction As Boolean
            Correction = False
            Dim SQL As String
            ' count(valeur) skips nulls, so two rows where one value is null give QUANTITE 1 and
            ' are left alone, and max(valeur) also ignores nulls. Example: values 1.5, 2 and 2
            ' under one key give QUANTITE 3 and valeurMax 2, so three rows become one row holding
            ' 2.
            SQL = "SELECT CODE_CALCUL,CODE_USER,CODE_REGION_USER,CODE_INDICATEUR,Code_etape_calcul,Niveau,Robot, count(valeur) as QUANTITE, max(valeur) as valeurMax "
            SQL = SQL & "FROM INDICATEUR_CALCUL group by code_calcul, code_user, code_region_user, code_indicateur, code_etape_calcul, niveau, robot"
            Dim maCol As IList = myBaseConnector.GetAllLignes(SQL)
            For Each maLigne In maCol
                ' Each group has its own Try: a failing group is logged, the loop continues, and
                ' the method still returns True. If the delete succeeds but the insert throws,
                ' that group's rows stay deleted.
                Try
                    If maLigne.Item("QUANTITE") > 1 Then
                        Correction = True
                        Dim robot As String = ""
                        ' Robot is read as a Boolean but must appear in the SQL text as 1 or 0.
                        ' The same literal is used in both the WHERE clause and the VALUES list.
                        If maLigne.Item("Robot") = True Then robot = "1" Else robot = "0"
                        ' The delete removes every row of the group, including the one holding the
                        ' maximum, which is why the maximum is inserted again just after.
                        Dim SQLint As String = "delete from INDICATEUR_CALCUL where Code_calcul = " & maLigne.Item("CODE_CALCUL")
                        SQLint = SQLint & " and Code_user = " & maLigne.Item("CODE_USER")
                        SQLint = SQLint & " and Code_region_user = " & maLigne.Item("CODE_REGION_USER")
                        SQLint = SQLint & " and Code_indicateur = " & maLigne.Item("CODE_INDICATEUR")
                        SQLint = SQLint & " and Code_etape_calcul = " & maLigne.Item("Code_etape_calcul")
                        SQLint = SQLint & " and Niveau = " & maLigne.Item("Niveau")
                        SQLint = SQLint & " and Robot = " & robot
                        myBaseConnector.LanceRequete(SQLint)
                        Dim SQLins As String = "INSERT INTO INDICATEUR_CALCUL (CODE_CALCUL, CODE_USER, CODE_REGION_USER, CODE_INDICATEUR,"
                        SQLins = SQLins & "CODE_ETAPE_CALCUL, NIVEAU, ROBOT, VALEUR, STATUT) values ("
                        SQLins = SQLins & maLigne.Item("CODE_CALCUL") & ","
                        SQLins = SQLins & maLigne.Item("CODE_USER") & ","
                        SQLins = SQLins & maLigne.Item("CODE_REGION_USER")
                        SQLins = SQLins & "," & maLigne.Item("CODE_INDICATEUR") & ","
                        SQLins = SQLins & maLigne.Item("Code_etape_calcul") & ","
                        SQLins = SQLins & maLigne.Item("Niveau")
                        ' Invariant culture keeps a dot as the decimal separator, so 2.5 is not
                        ' written as 2,5, which would split into two items of the VALUES list.
                        SQLins = SQLins & "," & robot & "," & Convert.ToString(maLigne.Item("valeurMax"), Globalization.CultureInfo.InvariantCulture) & ",1)"
                        myBaseConnector.LanceRequete(SQLins)
                    End If
                Catch ex As Exception
                    ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
                End Try

            Next
            ' Same grouping and rewrite as above, keyed on CODE_NUTRIMENT instead of
            ' CODE_INDICATEUR.
            SQL = "SELECT CODE_CALCUL,CODE_USER,CODE_REGION_USER,CODE_NUTRIMENT,Code_etape_calcul,Niveau,Robot, count(valeur) as QUANTITE, max(valeur) as valeurMax "
            SQL = SQL & "FROM NUTRIMENT_CALCUL group by code_calcul, code_user, code_region_user, code_nutriment, code_etape_calcul, niveau, robot"
            Dim maCol2 As IList = myBaseConnector.GetAllLignes(SQL)
            For Each maLigne In maCol2
                Try
                    If maLigne.Item("QUANTITE") > 1 Then
                        Correction = True
                        Dim robot As String = ""
                        If maLigne.Item("Robot") = True Then robot = "1" Else robot = "0"
                        Dim SQLint As String = "delete from NUTRIMENT_CALCUL where Code_calcul = " & maLigne.Item("CODE_CALCUL")
                        SQLint = SQLint & " and Code_user = " & maLigne.Item("CODE_USER")
                        SQLint = SQLint & " and Code_region_user = " & maLigne.Item("CODE_REGION_USER")
                        SQLint = SQLint & " and code_nutriment = " & maLigne.Item("CODE_NUTRIMENT")
                        SQLint = SQLint & " and Code_etape_calcul = " & maLigne.Item("Code_etape_calcul")
                        SQLint = SQLint & " and Niveau = " & maLigne.Item("Niveau")
                        SQLint = SQLint & " and Robot = " & robot
                        myBaseConnector.LanceRequete(SQLint)
                        Dim SQLins As String = "INSERT INTO NUTRIMENT_CALCUL (CODE_CALCUL, CODE_USER, CODE_REGION_USER, CODE_NUTRIMENT,"
                        SQLins = SQLins & "CODE_ETAPE_CALCUL, NIVEAU, ROBOT, VALEUR, STATUT) values ("
                        SQLins = SQLins & maLigne.Item("CODE_CALCUL") & ","
                        SQLins = SQLins & maLigne.Item("CODE_USER") & ","
                        SQLins = SQLins & maLigne.Item("CODE_REGION_USER")
                        SQLins = SQLins & "," & maLigne.Item("CODE_NUTRIMENT") & ","
                        SQLins = SQLins & maLigne.Item("Code_etape_calcul") & ","
                        SQLins = SQLins & maLigne.Item("Niveau")
                        SQLins = SQLins & "," & robot & "," & Convert.ToString(maLigne.Item("valeurMax"), Globalization.CultureInfo.InvariantCulture) & ",1)"
                        myBaseConnector.LanceRequete(SQLins)
                    End If
                Catch ex As Exception
                    ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
                End Try

            Next
            ' Correction is set only where a group was rewritten, so this step is skipped when
            ' neither table had duplicates.
            If Correction = True Then AppliqueSchema()
            Return True
        Catch ex As Exception
            ErrorMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function
End Class
