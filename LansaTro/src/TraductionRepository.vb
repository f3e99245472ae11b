''' <summary>
''' Saves and deletes rows of the Traduction table through the shared db context, keyed by element
''' code and table name. Saving first asks RenvoieNom whether a name already exists for the current
''' language and brand, then inserts a new row or updates the matching one. Both methods log their
''' entry, and on any exception they log the error and call GestionBase.DiscardInsertsAndDeletes
''' before returning, so a failed change is not submitted later.
''' </summary>
Public Class TraductionRepository
    ''' <summary>
    ''' Returns True once the delete is submitted, and False if anything in the query or the commit
    ''' throws.
    ''' </summary>
    Public Shared Function SupprimerTraduction(codeElement As Integer, nomTable As String, Optional nomChamp As String = "") As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try

            ' The table name is upper-cased before matching, and a Nothing name is left as it is.
            If Not IsNothing(nomTable) Then

                nomTable = UCase(nomTable)

            End If

            ' Codes are compared as numbers, so a stored code "007" matches codeElement 7, and
            ' every row for that code and table is removed.
            db.Traduction.DeleteAllOnSubmit(From ar In db.Traduction
                                            Where CDbl(ar.Code) = CDbl(codeElement) And ar.Nom_table = nomTable)

            db.SubmitChanges()
            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

            GestionBase.DiscardInsertsAndDeletes()
            Return False

        End Try

    End Function

    Public Shared Sub EnregistreDonneeTraduite(code As String, nom As String, nomTable As String, Optional nomChamp As String = "")
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim Marque As String

        ' The brand is SOCIETE cut to at most 10 characters; a 14-character value keeps its first
        ' 10. LANGUE rows use an empty brand.
        If nomTable <> "LANGUE" Then
            If SOCIETE.Length > 10 Then
                Marque = SOCIETE.Substring(0, 10)
            Else
                Marque = SOCIETE
            End If
        Else
            Marque = ""
        End If

        Try

            Dim val_nom As String = RenvoieNom(code, nomTable, "", LANGUE_ABBR, Marque, True, False, False, "")

            ' An empty name from RenvoieNom means no translation exists yet, so a new row is
            ' inserted.
            If val_nom = "" Then

                Dim l As Traduction

                l = New Traduction With {.Code = code, .Nom = nom, .Nom_table = nomTable, .Nom_champ = nomChamp, .Langue = LANGUE_ABBR, .Marque = Marque}
                db.Traduction.InsertOnSubmit(l)
                db.SubmitChanges()
            Else

                ' SingleOrDefault throws if several rows match, which the Catch handles. If none
                ' match on all five keys, including nomChamp, nothing is written.
                Dim l = (From source In db.Traduction
                         Where source.Code = code And source.Nom_table = nomTable And source.Nom_champ = nomChamp And source.Langue = LANGUE_ABBR And source.Marque = Marque
                         Select source).SingleOrDefault
                If Not IsNothing(l) Then
                    l.Nom = nom
                    db.SubmitChanges()

                End If


            End If


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)

            GestionBase.DiscardInsertsAndDeletes()
        End Try

    End Sub


End Class
