' Decides when the local database needs backing up. It applies a seven-day threshold to two dates
' in PARAM_BASE: the last local backup and the last internet backup. SauvegardeBaseAutomatique
' compacts the database once, then runs whichever backups are overdue, the internet one only while
' CONNEXION_ADSL_OUVERTE is set. When POSTE_DEVELOPPEUR is true, nothing runs.
Imports System.Data.Linq.SqlClient
Imports System.Reflection

Public Class GestionBaseSDF

    Public Shared Function IsSauvegardeNecessaire() As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' DateDiff with "d" counts calendar day boundaries crossed, so a backup eight days old
        ' returns True while one exactly seven days old does not.
        If DateDiff("d", PARAM_BASE.Date_derniere_sauvegarde, DateTime.Now) > 7 Or DateDiff("d", PARAM_BASE.Date_derniere_sauvegarde_internet, DateTime.Now) > 7 Then
            Return True
        End If
        Return False

    End Function



    Public Shared Sub SauvegardeBaseAutomatique()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If Not POSTE_DEVELOPPEUR Then
            If DateDiff("d", PARAM_BASE.Date_derniere_sauvegarde, DateTime.Now) > 7 Or DateDiff("d", PARAM_BASE.Date_derniere_sauvegarde_internet, DateTime.Now) > 7 Then
                ' Compaction runs once, before either backup, whichever one is overdue.
                GestionBase.CompacterBase(False)
                If DateDiff("d", PARAM_BASE.Date_derniere_sauvegarde, DateTime.Now) > 7 Then
                    GestionBase.SauvegardeAutomatiqueBase(False)
                End If
                If DateDiff("d", PARAM_BASE.Date_derniere_sauvegarde_internet, DateTime.Now) > 7 And CONNEXION_ADSL_OUVERTE Then
                    GestionBase.SauvegardeAutomatiqueBase(True)
                End If
            End If
        End If

    End Sub

End Class
