''' <summary>
''' Reads and writes the links between nutrients and categories (NutrimentCategorie rows), and keeps
''' only nutrients enabled for the current application by joining each read on
''' NutrimentApplicationJALVELIO with GestionInterfaces.ApplicationJalveLio.Code_application. Most
''' methods work on the shared db context, while the two counting methods at the end open and
''' dispose their own Baseminenix context. Every method logs on entry and turns an exception into a
''' fallback result: Nothing, False, 0 or an empty list. SauvegarderCategories calls
''' SupprimerCategories inside a transaction bracketed by GestionBase.DebuterTransaction and
''' GestionBase.FinirTransaction.
''' </summary>
Public Class NutrimentCategorieRepository

#Region " Getteurs "

    ''' <summary>
    ''' Returns the links of every category, unordered, with no filter on the nutrient's Obsolete
    ''' flag.
    ''' </summary>
    Public Shared Function GetListeElements() As List(Of NutrimentCategorie)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try

            ' The join on NutrimentApplicationJALVELIO keeps only links whose nutrient is enabled
            ' for the current application. A nutrient with no row there is never returned. On any
            ' error the method logs and returns Nothing, so callers must check for it.
            Return (From source In Declarations.db.NutrimentCategorie _
                    From app In Declarations.db.NutrimentApplicationJALVELIO _
                    Where source.Code_nutriment = app.Code_nutriment And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                    Select source).ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GetListeElements = Nothing
        End Try
    End Function

    Public Shared Function GetListeElementsByCategorie(ByVal codeCategorie As Integer, Optional ByVal obsolete As Boolean = False) As List(Of NutrimentCategorie)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try

            ' With obsolete True, obsolete nutrients are kept. With the default False, only
            ' nutrients whose Obsolete is False or Nothing are kept. Both branches sort by the
            ' nutrient's Ordre_affichage.
            If obsolete Then
                Return (From source In Declarations.db.NutrimentCategorie _
                        From app In Declarations.db.NutrimentApplicationJALVELIO _
                        Where source.Code_nutriment = app.Code_nutriment And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_categorie = codeCategorie _
                        Select source).OrderBy(Function(source) source.NutrimentX.Ordre_affichage).ToList()
            Else
                ' A nutrient whose Obsolete is Nothing counts as current and is returned; one with
                ' Obsolete True is dropped.
                Return (From source In Declarations.db.NutrimentCategorie _
                        From app In Declarations.db.NutrimentApplicationJALVELIO _
                        Where source.Code_nutriment = app.Code_nutriment And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_categorie = codeCategorie _
                            And (source.NutrimentX.Obsolete = False Or Not source.NutrimentX.Obsolete.HasValue) _
                        Select source).OrderBy(Function(source) source.NutrimentX.Ordre_affichage).ToList()
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GetListeElementsByCategorie = Nothing
        End Try

    End Function

    Public Shared Function GetListeCodesElementsByCategorie(ByVal codeCategorie As Integer, Optional ByVal obsolete As Boolean = False) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' When the inner call fails it has already logged and returned Nothing, so the Select
            ' below throws, is logged a second time and this method also returns Nothing.
            Dim listeElements As List(Of NutrimentCategorie) = GetListeElementsByCategorie(codeCategorie, obsolete)
            Return listeElements.Select(Function(source) source.Code_nutriment).ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GetListeCodesElementsByCategorie = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the category codes linked to one nutrient, not the link rows. The list is empty when
    ''' the nutrient is not enabled for the current application or has no links. Obsolete is not
    ''' checked.
    ''' </summary>
    Public Shared Function GetListeElementsByNutriment(ByVal codeNutriment As Integer) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Return (From source In Declarations.db.NutrimentCategorie _
                    From app In Declarations.db.NutrimentApplicationJALVELIO _
                    Where source.Code_nutriment = app.Code_nutriment And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                        And source.Code_nutriment = codeNutriment _
                    Select source.Code_categorie).ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GetListeElementsByNutriment = Nothing
        End Try
    End Function

#End Region

#Region " Méthodes publiques "

    Public Shared Sub SauvegarderCategories(ByVal codeNutriment As Integer, ByVal listeCategories As List(Of Categorie))

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim connexionOuverteIci As Boolean = False
        Try
            ' The returned flag is passed to FinirTransaction in Finally. Finally runs on every
            ' exit, including the early Exit Sub and any exception.
            connexionOuverteIci = GestionBase.DebuterTransaction()
            ' The links are replaced as a whole. Existing links are deleted and the new ones
            ' inserted inside one transaction, committed only when both steps succeed; nothing is
            ' inserted when the deletion fails.
            If Not SupprimerCategories(codeNutriment) Then Exit Sub

            ' Only selected categories become links, each with Statut 1. Example: of three
            ' categories with two selected, all old links are deleted and two rows are inserted.
            ' An empty list, or one with nothing selected, leaves the nutrient with no links once
            ' committed.
            For Each elt As Categorie In listeCategories
                If elt.Etat.EstSelectionne = True Then
                    db.NutrimentCategorie.InsertOnSubmit(New NutrimentCategorie With {.Code_nutriment = codeNutriment, .Code_categorie = elt.Code_categorie, .Statut = 1})
                End If
            Next

            ' The inserts are sent inside the same transaction as the deletion, so the Commit
            ' makes both durable together.
            db.SubmitChanges()
            db.Transaction.Commit()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            ' Rollback is attempted only when a transaction exists. Queued changes are then handed
            ' to GestionBase.DiscardInsertsAndDeletes.
            If db.Transaction IsNot Nothing Then db.Transaction.Rollback()
            GestionBase.DiscardInsertsAndDeletes()
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every link of the nutrient, whatever the application, because no join is applied
    ''' here. It returns True even when no row existed and False after a logged failure.
    ''' </summary>
    Public Shared Function SupprimerCategories(ByVal codeNutriment As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            db.NutrimentCategorie.DeleteAllOnSubmit(Declarations.db.NutrimentCategorie.Where(Function(crit) crit.Code_nutriment = codeNutriment))

            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Contains on the category list becomes an IN test in the query. Distinct makes a nutrient
    ''' linked to several of the given categories appear once: codes {1, 2} with nutrient 5 in both
    ''' give 5 once. Here the test is Obsolete = False only, so a nutrient whose Obsolete is Nothing
    ''' does not match and is left out.
    ''' </summary>
    Public Shared Function GetListeCodesElementsByCategories(ByVal listeCodesCategories As List(Of Integer)) As List(Of Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Return (From source In Declarations.db.NutrimentCategorie _
                    From app In Declarations.db.NutrimentApplicationJALVELIO _
                    Where listeCodesCategories.Contains(source.Code_categorie) And source.Code_nutriment = app.Code_nutriment And app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application _
                        AndAlso source.NutrimentX.Obsolete = False _
                    Select source.Code_nutriment Distinct).ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GetListeCodesElementsByCategories = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one link with Statut 1 and submits at once, without checking for an existing
    ''' identical pair. Any failure is logged and the queued changes are discarded, and the caller
    ''' gets no signal.
    ''' </summary>
    Public Shared Sub AjouterElement(ByVal codeNutriment As Integer, ByVal codeCategorie As Integer)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            Dim nutrimentCategorie As New NutrimentCategorie With {.Code_nutriment = codeNutriment, .Code_categorie = codeCategorie, .Statut = 1}
            Declarations.db.NutrimentCategorie.InsertOnSubmit(nutrimentCategorie)

            db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    Public Shared Function GetQuantiteNutrimentsByCodeCategorie(ByVal codeCategorie As Integer) As Integer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try

            ' Count runs inside the Using, before the private context is disposed.
            Using db As New Baseminenix()

                ' Counts links in the category whose nutrient is enabled for the application, not
                ' obsolete (False or Nothing) and has Impose set. A failure also yields 0, the
                ' same as an empty category.
                Return (From qte In db.NutrimentCategorie _
                        From app In db.NutrimentApplicationJALVELIO _
                        Where qte.Code_categorie = codeCategorie And _
                            app.Code_nutriment = qte.Code_nutriment And _
                            app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And _
                            (qte.NutrimentX.Obsolete = False Or Not qte.NutrimentX.Obsolete.HasValue) And _
                            qte.NutrimentX.Impose).Count()

            End Using

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GetQuantiteNutrimentsByCodeCategorie = 0
        End Try
    End Function

    Public Shared Function GetQuantiteNutriments() As List(Of NutrimentCategorie)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try

            Using db As New Baseminenix()

                ' Applies the same Impose and non-obsolete filter across all categories. ToList
                ' materializes the rows before the Using disposes the context.
                Return (From source In db.NutrimentCategorie _
                        From app In db.NutrimentApplicationJALVELIO _
                        Where app.Code_nutriment = source.Code_nutriment And _
                            app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And _
                            (source.NutrimentX.Obsolete = False Or Not source.NutrimentX.Obsolete.HasValue) And _
                            source.NutrimentX.Impose _
                        Select source).ToList()

            End Using

        Catch ex As Exception
            ' Unlike the other getters, a failure here returns an empty list rather than Nothing.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            GetQuantiteNutriments = New List(Of NutrimentCategorie)
        End Try
    End Function

#End Region

End Class
