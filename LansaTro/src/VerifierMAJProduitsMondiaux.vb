' Handles update checking for world product data. ForcerMaj clears the base user's update states
' for the world product tables and resets the stored product update date, which RenvoieDateMajBase
' then returns. SauvegarderEtatMAJ stores DateMajASauvegarder as the new date. The archive and
' date file names come from the given ITypeMAJ.
Imports System.Reflection

Public Class VerifierMAJProduitsMondiaux
    Inherits IVerifierMAJDonnees
    ''' <summary>
    ''' SauvegarderEtatMAJ passes this value to MettreAJourDateMAJProd, and nothing in this class
    ''' sets it.
    ''' </summary>
    Public Overrides Property DateMajASauvegarder As DateTime?

    Public Overrides Sub ForcerMaj()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try
            ' Only tables typed ProduitsMondiaux are cleared, and only their rows for the base
            ' technician and base region. Any failure is logged and swallowed, so the caller is
            ' not told.
            Dim listeTableDef As List(Of String) = (From ta In db.TableDefinition Where ta.Type_table = CodesTypesTables.ProduitsMondiaux Select ta.Nom).ToList()

            For Each nomTable In listeTableDef
                db.EtatMAJ.DeleteAllOnSubmit((From ar In db.EtatMAJ Where ar.Nom_table = nomTable And ar.Code_user = CODE_TECHNICIEN_BASE And ar.Code_region_user = CODE_REGION_BASE))
            Next
            db.SubmitChanges()

            ' The deletions are committed before the stored product update date is reset.
            Dim baseObtenu As Base = BaseViewModel.GetElement
            ' This fixed value is what RenvoieDateMajBase returns until SauvegarderEtatMAJ stores
            ' a new date.
            baseObtenu.Date_maj_prod_txt = New DateTime(2010, 1, 1)
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Public Overrides Sub SauvegarderEtatMAJ()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        BaseViewModel.MettreAJourDateMAJProd(Me.DateMajASauvegarder)
    End Sub

    Public Overrides Function RenvoieDateMajBase() As Date?
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim baseObtenu As Base = BaseViewModel.GetElement
        Return baseObtenu.Date_maj_prod_txt
    End Function

    Public Overrides Function GetPrepareMAJ() As PreparationMaj
        Return New PrepareMAJProduitsMondiaux
    End Function

    ''' <summary>
    ''' No return type is declared, so the name comes back as Object.
    ''' </summary>
    Public Overrides Function GetNomArchive(ByVal typeMaj As ITypeMAJ)
        Dim nomFichier As String = typeMaj.RenvoieNomFichierMAJProd()

        Return nomFichier
    End Function

    Public Overrides Function GetNomFichierDate(ByVal typeMaj As ITypeMAJ)
        Dim nomFichier As String = typeMaj.RenvoieNomFichierDate()
        ' Replace swaps every ".TXT" for a suffix chosen by the application flag, so "MAJ.TXT"
        ' becomes "MAJ_ICOWNIC.TXT". With the default binary compare, a lowercase ".txt" is left
        ' unchanged.
        If (GestionInterfaces.ApplicationJalveLio.Icownic) Then
            nomFichier = Replace(nomFichier, ".TXT", "_ICOWNIC.TXT")
        Else
            nomFichier = Replace(nomFichier, ".TXT", "_SANDIFEED.TXT")
        End If

        Return nomFichier
    End Function
End Class
