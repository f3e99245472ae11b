' Checks at startup whether the database schema must be reapplied, then prunes surplus user rows.
' VerifierSchema forces a full AppliqueSchema when PARAM_BASE is missing, when the BASE table
' lacks DATE_MAJ_TXT or when the configuration asks for it. Otherwise it compares file timestamps
' with the stored schema date. NettoyageUtilisateurs removes non-unique Param rows only once a
' unique one exists, then commits through the shared db context.
Imports System.Linq
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports System.Data.SqlServerCe
Imports System.Math
Imports System.IO
Partial Module GestionBase
#Region "Insertion dans la base"

    Sub VerifierSchema(Optional ByVal forceSchema As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim ConfigApp As ConfigApplication = ConfigApplication.Instance
        GestionApplication.EcritLog("AppliqueSchema")
        GestionApplication.EcritLog(NOM_SCHEMA)
        GestionApplication.EcritLog(Now.ToLongTimeString())


        If File.Exists(NOM_SCHEMA) Then
            GestionApplication.EcritLog("Data schema : " & FileDateTime(NOM_SCHEMA).ToString)
            If Not IsNothing(PARAM_BASE) Then
                GestionApplication.EcritLog("Date maj : " & PARAM_BASE.Date_schema)
            Else
                forceSchema = True
            End If
            If Not ExisteChampDansTable("BASE", "DATE_MAJ_TXT") Then forceSchema = True
            If ConfigApp.ForcerSchema Then forceSchema = True
            ' OrElse keeps PARAM_BASE from being read when it is Nothing, since that case has
            ' already set forceSchema. Because of the one-second margin, a stored date of 10:00:00
            ' and a file stamped 10:00:01 trigger nothing.
            If forceSchema OrElse FileDateTime(NOM_SCHEMA) > PARAM_BASE.Date_schema.Value.AddSeconds(1) Then
                AppliqueSchema()
            ElseIf FileDateTime(REP_APPLI & "\" & VersionApplication.GetNomScriptCreation) > PARAM_BASE.Date_schema.Value.AddSeconds(1) Then
                SupprimerForeignKeys("", False)
                AjouterForeignKeys("")
                If Not BaseViewModel.SetParamBase() Then
                    BaseViewModel.AjouterParamBase()
                End If
                BaseViewModel.MettreAJourDateSchema()
            End If
            ' Cleared after every check, so a configured force applies to one run only.
            ConfigApp.ForcerSchema = False
        Else
            GestionApplication.EcritLog("Schema n'existe pas")
        End If
    End Sub

    Sub NettoyageUtilisateurs()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim query = From par In db.Param Select par
            Dim Users As List(Of Param) = query.ToList

            If Users.Count > 1 Then
                Dim l_maitre_en As Boolean = False
                Dim l_users_sup As New List(Of Param)
                For Each u In Users
                    If u.Utilisateur_unique Then
                        l_maitre_en = True
                    Else
                        l_users_sup.Add(u)
                    End If
                Next
                If l_maitre_en Then
                    If Not IsNothing(l_users_sup) AndAlso l_users_sup.Count > 0 Then
                        For Each u In l_users_sup
                            Dim CodeT As Integer = u.Code_technicien
                            Dim CodeR As Integer = u.Code_region
                            ' Rows that match both base codes are kept; a difference in either
                            ' code deletes the row.
                            If CodeT <> CODE_TECHNICIEN_BASE Or CodeR <> CODE_REGION_BASE Then
                                SupprimerCodeUserBase(CodeT, CodeR)
                            End If
                        Next
                    End If
                End If
            End If
            ' Commits even when nothing was removed.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub
#End Region

End Module
