' Reads and inserts rows of a model and its child records (buttons, productions, button
' characteristics) through a ModeleDbContext, and each read filters by codes carried in an IdUser.
' Each method opens and disposes its own context, so calls share no state or transaction, and
' saving a model with its children takes several independent SubmitChanges calls. Every method
' catches exceptions, logs them with its own method info and shows failure only through its return
' value: Nothing for reads, False for AjouterModele, and no result at all for the three list
' inserts.
Imports LansaTro.Rations.Database

Namespace Rations.Repository
    Public Class ModeleImpressionRepository

#Region "GET"
        ''' <summary>
        ''' Looks up one model by its full key: element code, user code and region code must all
        ''' match.
        ''' </summary>
        Friend Function GetModeleByID(ByVal idModele As IdUser) As Modele
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New ModeleDbContext
                    ' SingleOrDefault yields Nothing when no row matches; if two rows match it
                    ' throws, and the Catch below turns that into a logged error and a Nothing
                    ' return, so callers cannot tell a duplicate from a missing row.
                    Return dbContext.Modele.
                        Where(Function(source) _
                                   source.Code_modele = idModele.CodeElement And
                                   source.Code_user = idModele.CodeUser And
                                   source.Code_region_user = idModele.CodeRegion).
                        Select(Function(source) source).SingleOrDefault()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Matches on name within the user and region only and ignores idModele.CodeElement, so it
        ''' can find a model with that name under any element code.
        ''' </summary>
        Friend Function GetModeleByNom(ByVal idModele As IdUser, ByVal nom As String) As Modele
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New ModeleDbContext
                    ' As in GetModeleByID, more than one row with this name for the user and
                    ' region raises an exception that ends in a Nothing return.
                    Return dbContext.Modele.
                        Where(Function(source) _
                                  source.Nom = nom And
                                   source.Code_user = idModele.CodeUser And
                                   source.Code_region_user = idModele.CodeRegion).
                        Select(Function(source) source).SingleOrDefault()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns every button row for the model's full key; an empty list means none exist, while
        ''' Nothing means the query failed.
        ''' </summary>
        Friend Function GetBoutons(ByVal idModele As IdUser) As List(Of ModeleBouton)
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New ModeleDbContext
                    ' ToList runs the query before the Using block disposes the context; returning
                    ' the deferred query instead would fail once the caller enumerated it.
                    Return dbContext.ModeleBouton.
                        Where(Function(source) _
                                   source.Code_modele = idModele.CodeElement And
                                   source.Code_user = idModele.CodeUser And
                                   source.Code_region_user = idModele.CodeRegion).
                        Select(Function(source) source).ToList()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Same key filter and Nothing-on-failure rule as GetBoutons, applied to production rows.
        ''' </summary>
        Friend Function GetProductions(ByVal idModele As IdUser) As List(Of ModeleProduction)
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New ModeleDbContext
                    Return dbContext.ModeleProduction.
                        Where(Function(source) _
                                  source.Code_modele = idModele.CodeElement And
                                   source.Code_user = idModele.CodeUser And
                                   source.Code_region_user = idModele.CodeRegion).
                        Select(Function(source) source).ToList()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Same pattern again for button characteristic rows, which also carry the model's three
        ''' codes.
        ''' </summary>
        Friend Function GetCaracteristiques(ByVal idModele As IdUser) As List(Of CaracteristiqueModeleBouton)
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New ModeleDbContext
                    Return dbContext.CaracteristiqueModeleBouton.
                        Where(Function(source) _
                                  source.Code_modele = idModele.CodeElement And
                                   source.Code_user = idModele.CodeUser And
                                   source.Code_region_user = idModele.CodeRegion).
                        Select(Function(source) source).ToList()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            End Try
            Return Nothing
        End Function

#End Region

#Region "ADD"

        ''' <summary>
        ''' Inserts a single model row and reports success as True; any exception during insert or
        ''' submit is logged and gives False.
        ''' </summary>
        Friend Function AjouterModele(ByVal objetModele As Modele) As Boolean
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New ModeleDbContext
                    dbContext.Modele.InsertOnSubmit(objetModele)
                    ' LINQ to SQL sends the pending insert only here; InsertOnSubmit alone writes
                    ' nothing to the database.
                    dbContext.SubmitChanges()
                    Return True
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Inserts all given production rows in one SubmitChanges, which LINQ to SQL applies as one
        ''' transaction, so either every row is written or none; the Sub returns nothing, so a
        ''' failure shows only in the log.
        ''' </summary>
        Friend Sub AjouterProductions(ByVal objetProductions As List(Of ModeleProduction))
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New ModeleDbContext
                    dbContext.ModeleProduction.InsertAllOnSubmit(objetProductions)
                    dbContext.SubmitChanges()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            End Try
        End Sub

        Friend Sub AjouterCaracteristiques(ByVal objetCaracteristiques As List(Of CaracteristiqueModeleBouton))
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New ModeleDbContext
                    dbContext.CaracteristiqueModeleBouton.InsertAllOnSubmit(objetCaracteristiques)
                    dbContext.SubmitChanges()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            End Try
        End Sub

        ''' <summary>
        ''' Same all-or-nothing batch as AjouterProductions; because it uses its own context, a
        ''' failure here does not undo a model or other children already saved by earlier calls.
        ''' </summary>
        Friend Sub AjouterBoutons(ByVal objetBoutons As List(Of ModeleBouton))
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())
            Try
                Using dbContext As New ModeleDbContext
                    dbContext.ModeleBouton.InsertAllOnSubmit(objetBoutons)
                    dbContext.SubmitChanges()
                End Using
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, Reflection.MethodBase.GetCurrentMethod())
            End Try
        End Sub

#End Region

    End Class
End Namespace
