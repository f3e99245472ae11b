' Declares part of a WPF page class; this portion holds only two private fields and no methods.
Imports System.Data.SqlServerCe
Imports System.Drawing

Partial Public Class CalculRation
    Inherits System.Windows.Controls.Page

#Region "Variables et propriétés"

    Private ViewModel As RationnementViewModel

#End Region


#Region "Fonctions"
#Region "Fonction d'actions sur la page"
    Private windowVide As WindowVide

#End Region

#End Region

End Class
