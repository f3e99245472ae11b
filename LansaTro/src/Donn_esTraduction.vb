''' <summary>
''' Fills the traduction table with French rows for coded tables. ValiderDonnées runs only when
''' DEVELOPPEUR is set. It walks every table from TableDefinitionRepository, then LANGUE, MONNAIE
''' and PAYS, and hands each name to ValiderTraductionTable. That method reads each row's code and
''' nom and inserts a traduction row with langue FR and the fixed marque value only where no
''' matching one exists, so running it again adds only missing rows.
''' </summary>
Public Class DonnéesTraduction

    Public Sub New()

    End Sub

    Public Sub ValiderDonnées()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If DEVELOPPEUR Then
            Dim listeTables As List(Of TableDefinition) = TableDefinitionRepository.GetListeAllElements
            For Each tableCourante As TableDefinition In listeTables
                ValiderTraductionTable(tableCourante.Nom)
            Next

            Dim listeTablesTrad As String() = {"LANGUE", "MONNAIE", "PAYS"}
            For Each tableCouranteTrad As String In listeTablesTrad
                ValiderTraductionTable(tableCouranteTrad)
            Next
        End If

    End Sub

    Private Sub ValiderTraductionTable(Table As String)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Tables in this list are skipped entirely and get no traduction rows.
        If Table <> "CHARGE_OPERATIONNELLE" AndAlso Table <> "CHARGE_STRUCTURE" AndAlso Table <> "ILLUSTRATION" _
                AndAlso Table <> "POIDS_PORTEE" AndAlso Table <> "CORRECTION" AndAlso Table <> "PRODUIT_EOLIA" _
                AndAlso Table <> "TYPE_PRIX" AndAlso Table <> "VARIABLE_EQUATION" AndAlso Table <> "PRODUIT_MONDIAL" Then
            Try

                Dim rqs As String
                ' NUTRIMENT also reads abbreviation as a third column, so enr(2) exists only for
                ' that table.
                If Table.ToUpperInvariant = "NUTRIMENT" Then
                    rqs = "select code_" & Table & ", nom, abbreviation from " & Table
                Else
                    rqs = "select code_" & Table & ", nom from " & Table
                End If
                Dim listeEnr As List(Of System.Data.Common.DbDataRecord)
                listeEnr = myBaseConnector.GetAllLignes(rqs)
                For Each enr As System.Data.Common.DbDataRecord In listeEnr
                    ' An empty field name stands for the row's nom. For NUTRIMENT a second pass
                    ' with ABBREVIATION takes its text from enr(2), so one nutriment row can give
                    ' up to two traduction rows.
                    Dim listeChamps As String() = {""}
                    If Table.ToUpperInvariant = "NUTRIMENT" Then
                        listeChamps = {"", "ABBREVIATION"}
                    End If

                    For Each champ As String In listeChamps
                        ' Single quotes in the code are doubled to keep the SQL literal valid. The
                        ' lookup matches on code, table, language, marque and field name, so each
                        ' combination is inserted at most once.
                        Dim rqsVerif As String = "select * from traduction where code = '" & Replace(enr(0).ToString, "'", "''") & "' and nom_table = '" & Table & "' and langue = '" & _
                            "FR" & "' and marque = '" & "CYNOBEX" & "' and nom_champ = '" & champ & "'"
                        If myBaseConnector.GetAllLignes(rqsVerif).Count = 0 Then
                            Dim nom As String = enr(1).ToString
                            If champ <> "" Then
                                nom = enr(2).ToString
                            End If

                            rqsVerif = "insert into traduction (code, nom_table, nom, nom_champ, langue, marque) values ('" & Replace(enr(0).ToString, "'", "''") & "', '" & Table & "', '" & Replace(nom, "'", "''") & "','" & champ & "', '" & _
                                    "FR" & "', '" & "CYNOBEX" & "')"
                            myBaseConnector.LanceRequete(rqsVerif)
                        End If
                    Next

                Next

            Catch ex As Exception
                ' The error is logged and only this table's pass stops; ValiderDonnées goes on
                ' with the next table.
                ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
        End If
    End Sub

End Class
