''' <summary>
''' Technician-data variant of the update check. It supplies the technician archive names, date-file
''' names and preparation object, and it reads or stores the last technician update date.
''' </summary>
Public Class VerifierMAJTechnicien
    Inherits IVerifierMAJDonnees

    Public Overrides Property DateMajASauvegarder As Date?

    Public Overrides Sub ForcerMaj()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try

            Dim prepareMajTech As New PrepareMajTechnicien

            ' Deletes the EtatMAJ rows of each table listed by the technician preparation, submits
            ' them all in one call, then resets the technician update date.
            For Each tbl In prepareMajTech.RenvoieListeTables()
                Dim lstEtatMajTable = (From source In Declarations.db.EtatMAJ Where source.Nom_table = tbl.Nom Select source).ToList
                If Not IsNothing(lstEtatMajTable) Then
                    Declarations.db.EtatMAJ.DeleteAllOnSubmit(Of EtatMAJ)(lstEtatMajTable)
                End If
            Next

            Declarations.db.SubmitChanges()
            ReinitialiserAJourDateMAJTech()
        Catch ex As Exception
            ' Errors are logged without a message and swallowed, so callers cannot tell whether
            ' the rows were removed.
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Exit Sub
        End Try


    End Sub

    Public Overrides Sub SauvegarderEtatMAJ()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Stores whatever DateMajASauvegarder holds, which may be Nothing.
        MettreAJourDateMAJTech(DateMajASauvegarder)

    End Sub

    Public Overrides Function RenvoieDateMajBase() As Date?
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim base As Base = GetElement()

        Return base.Date_maj_tech_txt

    End Function

    Public Overrides Function GetNomFichierDate(typeMaj As ITypeMAJ)
        Return typeMaj.RenvoieNomFichierDateTech
    End Function

    Public Overrides Function GetNomArchive(typeMaj As ITypeMAJ)
        Return typeMaj.RenvoieNomFichierMAJTech
    End Function

    Public Overrides Function GetPrepareMAJ() As PreparationMaj
        Return New PrepareMajTechnicien
    End Function
End Class
