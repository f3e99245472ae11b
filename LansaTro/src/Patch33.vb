''' <summary>
''' Patch 33 removes all rows tied to button code 13 from the base, national and regional
''' characteristic-link and model-button tables, then deletes indicator 26 from IndicateurCalcul,
''' and returns True on success or False after logging any exception.
''' </summary>
Public Class Patch33
    Inherits PatchCommun

    Public Sub New()
    End Sub

    Public Overrides Function GetNumeroPatch() As Integer
        Return 33
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Suppression de l'indice de structure"
    End Function

    ''' <summary>
    ''' If a query finds no rows, nothing is marked for deletion and SubmitChanges has nothing to
    ''' send, so a second run still returns True.
    ''' </summary>
    Public Overrides Function AppliquerPatch() As Boolean
        Try
            ' Each group is submitted on its own: characteristic links to button 13 go first, then
            ' the model buttons, then indicator 26. A failure in a later group leaves the earlier
            ' deletions applied.
            db.CaracteristiqueModeleBouton.DeleteAllOnSubmit((From source In db.CaracteristiqueModeleBouton Where source.Code_bouton = 13 Select source).ToList)
            db.CaracteristiqueModeleNationalBouton.DeleteAllOnSubmit((From source In db.CaracteristiqueModeleNationalBouton Where source.Code_bouton = 13 Select source).ToList)
            db.CaracteristiqueModeleRegionalBouton.DeleteAllOnSubmit((From source In db.CaracteristiqueModeleRegionalBouton Where source.Code_bouton = 13 Select source).ToList)
            db.SubmitChanges()

            db.ModeleBouton.DeleteAllOnSubmit((From source In db.ModeleBouton Where source.Code_bouton = 13 Select source).ToList)
            db.ModeleNationalBouton.DeleteAllOnSubmit((From source In db.ModeleNationalBouton Where source.Code_bouton = 13 Select source).ToList)
            db.ModeleRegionalBouton.DeleteAllOnSubmit((From source In db.ModeleRegionalBouton Where source.Code_bouton = 13 Select source).ToList)
            db.SubmitChanges()

            db.IndicateurCalcul.DeleteAllOnSubmit((From source In db.IndicateurCalcul Where source.Code_indicateur = 26 Select source).ToList)
            db.SubmitChanges()

            Return True
        Catch ex As Exception
            ' The exception is logged and not rethrown, so False is the caller's only sign of
            ' failure.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try
    End Function

End Class
