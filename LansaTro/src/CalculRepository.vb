' Reads and saves Calcul records through the shared LINQ to SQL context db, and every member is
' Shared, so the class keeps no instance state. Many queries keep only rows of
' CODE_TECHNICIEN_BASE and CODE_REGION_BASE. Several also drop calculations that another row
' points to as its Code_calcul_fin or Code_calcul_prec. Those exclusion lists are first loaded
' into memory by RenvoieListeCalculsEnfant or RenvoieListeCalculsPrecedaux, then passed into the
' query through Contains, which becomes a SQL IN list. Read failures come back as an empty list or
' as Nothing, depending on the method, while SauvegarderRation reports success as a Boolean.
Imports System.Data.Linq

Public Class CalculRepository

    ''' <summary>
    ''' Renvoie la liste des calculs maîtres correspondant à un éleveur donnée (et à un atelier donnée, car ils sont liés aux production)
    ''' </summary>
    Public Shared Function GetListeCalculByEleveurAtelier(ByVal codeEleveur As Integer, ByVal codeAtelier As Integer, archive As Boolean) As List(Of Calcul)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' RenvoieListeCalculsEnfant has no Try of its own, so a database error while building
            ' the exclusion list lands in this method's Catch and yields an empty list.
            Dim listeCalculParent As List(Of Nullable(Of Integer)) = RenvoieListeCalculsEnfant()
            ' The atelier is matched indirectly: only calculations whose Code_production belongs
            ' to one of this atelier's productions pass the filter below, so an atelier with no
            ' productions gives an empty result.
            Dim listeProduction As List(Of Production) = ProductionViewModel.GetListeElementsByAtelier(codeAtelier)
            Dim listCodeProduction As List(Of Integer) = listeProduction.Select(Function(source) source.Code_production).ToList()

            ' GetValueOrDefault makes a null Archive count as False, so asking for archive = False
            ' also returns rows that were never flagged. Only calculation method 1 is kept, and
            ' the newest Date_creation comes first.
            Dim Query = From calc In db.Calcul
                        Where calc.Code_eleveur = codeEleveur And
                            listCodeProduction.Contains(calc.Code_production) And
                            calc.Code_user = CODE_TECHNICIEN_BASE And
                            calc.Code_region_user = CODE_REGION_BASE And
                            calc.Code_methode_calcul = 1 And
                            Not listeCalculParent.Contains(calc.Code_calcul) And
                            calc.Archive.GetValueOrDefault() = archive
                        Order By calc.Date_creation Descending
                        Select calc

            Return Query.ToList

        Catch ex As Exception
            ' This Catch neither logs nor returns Nothing, so callers of this method always get a
            ' list.
            Return New List(Of Calcul)
        End Try

    End Function

    Public Shared Function GetListeCalculByEleveur(ByVal codeEleveur As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer, archive As Boolean) As List(Of Calcul)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            Dim listeCalculParent As List(Of Nullable(Of Integer)) = RenvoieListeCalculsEnfant()
            ' Same filters as GetListeCalculByEleveurAtelier, but for the user and region passed
            ' in, with no production filter and no ordering, so row order is whatever the database
            ' returns.
            Dim Query = From cal In db.Calcul
                        Where cal.Code_eleveur = codeEleveur And
                            cal.Code_user = codeUser And
                            cal.Code_region_user = codeRegionUser And
                            cal.Archive.GetValueOrDefault() = archive And
                            cal.Code_methode_calcul = 1 And
                            Not listeCalculParent.Contains(cal.Code_calcul)
                        Select cal

            Return Query.ToList
        Catch ex As Exception
            Return New List(Of Calcul)
        End Try

    End Function

    Public Shared Function GetListeAllCalculsByEleveur(ByVal codeEleveur As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer) As List(Of Calcul)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' There is no archive, method or parent filter here: every calculation of the breeder
            ' for this user and region comes back, including ones that other calculations
            ' reference.
            Dim Query = From cal In db.Calcul
                        Where cal.Code_eleveur = codeEleveur And
                            cal.Code_user = codeUser And
                            cal.Code_region_user = codeRegionUser
                        Select cal

            Return Query.ToList()
        Catch ex As Exception
            Return New List(Of Calcul)
        End Try

    End Function


    ''' <summary>
    ''' Renvoie la liste des calculs correspondant à un niveau donné
    ''' </summary>
    Public Shared Function GetListeCalculsByNiveau(ByVal codeNiveau As Integer) As List(Of Calcul)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' Not restricted by breeder, archive flag or calculation method; only the level and
            ' the base technician and region are tested.
            Dim query = From cal In db.Calcul
                        Where (cal.Code_niveau = codeNiveau And cal.Code_user = Declarations.CODE_TECHNICIEN_BASE And cal.Code_region_user = Declarations.CODE_REGION_BASE)
                        Select cal


            Return query.ToList()
        Catch ex As Exception
            Return New List(Of Calcul)
        End Try

    End Function

    Public Shared Function GetListeCalculsByModele(ByVal codeModele As Integer) As List(Of Calcul)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' Works like GetListeCalculsByNiveau, but is keyed on Code_modele.
            Dim Query = From cal In db.Calcul
                        Where cal.Code_modele = codeModele And cal.Code_user = Declarations.CODE_TECHNICIEN_BASE And cal.Code_region_user = Declarations.CODE_REGION_BASE
                        Select cal

            Return Query.ToList()
        Catch ex As Exception
            Return New List(Of Calcul)
        End Try

    End Function

    Public Shared Function GetListeCalcul(ByVal archive As Boolean) As List(Of Calcul)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            Dim listeCalculParent As List(Of Nullable(Of Integer)) = RenvoieListeCalculsEnfant()
            ' Spans all breeders, and unlike the queries above it orders by
            ' Date_derniere_utilisation, most recently used first.
            Dim Query = From cal In db.Calcul
                        Where cal.Code_user = CODE_TECHNICIEN_BASE And
                            cal.Code_region_user = CODE_REGION_BASE And
                            Not listeCalculParent.Contains(cal.Code_calcul) And
                            cal.Archive.GetValueOrDefault() = archive
                        Select cal Order By cal.Date_derniere_utilisation Descending

            Return Query.ToList
        Catch ex As Exception
            Return New List(Of Calcul)
        End Try

    End Function

    Public Shared Function GetListeCalculByEleveur(ByVal codeEleveur As Integer) As List(Of Calcul)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' Unlike the other breeder queries, archived and referenced calculations are kept
            ' here; only method 1 and the base technician and region filter the rows.
            Dim Query = From calc In db.Calcul
                        Where calc.Code_eleveur = codeEleveur And calc.Code_user = Declarations.CODE_TECHNICIEN_BASE And calc.Code_region_user = Declarations.CODE_REGION_BASE And calc.Code_methode_calcul = 1
                        Order By calc.Date_creation Descending
                        Select calc

            Return Query.ToList
        Catch ex As Exception
            Return New List(Of Calcul)
        End Try
    End Function

    ''' <summary>
    ''' Renvoie un calcul par son code. Dans le cas où il s'agirait d'un calcul d'un utilisateur distant, le code utilisateur et le code de région d'origine doivent être renseigné en paramètre
    ''' </summary>
    Public Shared Function GetElementByCode(ByVal codeCalcul As Integer, Optional ByVal codeUser As Integer = -1, Optional ByVal codeRegionUser As Integer = -1) As Calcul

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' A negative code means the value was not given. For example, GetElementByCode(42)
            ' searches calculation 42 under CODE_TECHNICIEN_BASE and CODE_REGION_BASE, while
            ' GetElementByCode(42, 3, 5) searches it under user 3 in region 5.
            If codeUser < 0 Then
                codeUser = CODE_TECHNICIEN_BASE
            End If
            If codeRegionUser < 0 Then
                codeRegionUser = CODE_REGION_BASE
            End If

            Dim Requete = From source In db.Calcul
                          Where source.Code_calcul = codeCalcul And source.Code_user = codeUser And source.Code_region_user = codeRegionUser
                          Select source
            ' SingleOrDefault gives Nothing when no row matches and throws when more than one
            ' does; that exception is caught below, so a duplicate key also ends as Nothing.
            Dim Resultat = Requete.SingleOrDefault
            Return Resultat
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function GetListeCalculByCodes(ByVal listeCodes As List(Of Integer)) As List(Of Calcul)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' An empty listeCodes gives an empty list. On error the method logs and returns
            ' Nothing rather than an empty list, so callers must test for Nothing.
            Return (From source In db.Calcul
                    Where source.Code_user = Declarations.CODE_TECHNICIEN_BASE And
                            source.Code_region_user = Declarations.CODE_REGION_BASE And
                            listeCodes.Contains(source.Code_calcul)
                    Select source).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the distinct Code_calcul_prec values, Nothing left out because a NOT IN against
    ''' Nothing matches no row. Exceptions are not caught here.
    ''' </summary>
    Public Shared Function RenvoieListeCalculsPrecedaux() As List(Of Nullable(Of Integer))
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim listeResultat As List(Of Nullable(Of Integer)) = (From cal In db.Calcul Select cal.Code_calcul_prec).ToList()
        Dim listeIntermediaire As List(Of Nullable(Of Integer)) = listeResultat.Where(Function(code) code.HasValue).Distinct.ToList()

        Return listeIntermediaire
    End Function

    Public Shared Function GetListeCalculsEleveurProduction(ByVal codeEleveur As Integer, ByVal listeCodesProduction As List(Of Integer), Optional avecPrecedaux As Boolean = False, Optional archive As Boolean = False) As List(Of Calcul)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' By default, calculations that serve as another's Code_calcul_prec are hidden;
            ' avecPrecedaux = True swaps in an empty exclusion list so they appear too. Only
            ' Code_calcul_prec is used here, so calculations referenced as Code_calcul_fin are not
            ' removed.
            Dim listeCodesPrecedauxVirtuels As List(Of Nullable(Of Integer)) = RenvoieListeCalculsPrecedaux()
            If avecPrecedaux Then
                listeCodesPrecedauxVirtuels = New List(Of Nullable(Of Integer))
            End If

            ' Results are sorted by Nom; an error while building the exclusion list or running
            ' this query is logged and returns Nothing.
            Return (From cal In db.Calcul
                    Where cal.Code_eleveur = codeEleveur And
                            cal.Code_user = CODE_TECHNICIEN_BASE And
                            cal.Code_region_user = CODE_REGION_BASE And
                            listeCodesProduction.Contains(cal.Code_production) And
                            cal.Code_methode_calcul = 1 And
                            Not listeCodesPrecedauxVirtuels.Contains(cal.Code_calcul) And
                            cal.Archive.GetValueOrDefault() = archive
                    Select cal
                   Order By cal.Nom).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    Public Shared Function GetListeCalculsITK(ByVal codeEleveur As Integer, ByVal listeCodesProduction As List(Of Integer), ByVal codeRace As Integer, ByVal codeNiveauMin As Integer, ByVal codeNiveauMax As Integer) As List(Of Calcul)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            Dim listeCodesPrecedauxVirtuels As List(Of Nullable(Of Integer)) = RenvoieListeCalculsPrecedaux()

            ' Level bounds are inclusive: codeNiveauMin 2 and codeNiveauMax 4 keep levels 2, 3 and
            ' 4, and a minimum above the maximum keeps nothing. Archive <> True keeps both
            ' unarchived and null-flagged rows, which is why no archive parameter is taken.
            Return (From cal In db.Calcul
                    Where cal.Code_eleveur = codeEleveur And
                                cal.Code_user = CODE_TECHNICIEN_BASE And
                                cal.Code_region_user = CODE_REGION_BASE And
                                listeCodesProduction.Contains(cal.Code_production) And
                                cal.Code_methode_calcul = 1 And
                                Not listeCodesPrecedauxVirtuels.Contains(cal.Code_calcul) And
                                cal.Code_race = codeRace And
                                cal.Code_niveau >= codeNiveauMin And
                                cal.Code_niveau <= codeNiveauMax And
                                cal.Archive.GetValueOrDefault() <> True
                    Select cal
                   Order By cal.Nom).ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Collects every Code_calcul_fin and Code_calcul_prec referenced by any calculation, so
    ''' callers can drop calculations that another one points to. Nothing values are left out,
    ''' because a NOT IN against Nothing matches no row. No Try here: a database error reaches the caller.
    ''' </summary>
    Public Shared Function RenvoieListeCalculsEnfant() As List(Of Nullable(Of Integer))
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim listeResultat As List(Of Nullable(Of Integer)) = (From cal In db.Calcul Select cal.Code_calcul_fin).ToList()
        Dim listeIntermediaire As List(Of Nullable(Of Integer)) = listeResultat.Distinct.ToList()
        Dim listeResultatPrec As List(Of Nullable(Of Integer)) = (From cal In db.Calcul Select cal.Code_calcul_prec).ToList()

        listeIntermediaire.AddRange(listeResultatPrec)


        ' Example: Code_calcul_fin values {5, Nothing, 5} and Code_calcul_prec values {7, 5}
        ' become {5, 7}, because this final Distinct removes duplicates that appear across both
        ' lists.
        Return listeIntermediaire.Where(Function(code) code.HasValue).Distinct.ToList()
    End Function

    ''' <summary>
    ''' Renvoie la liste des calculs correspondant à un éleveur, un atelier et une race donnés
    ''' </summary>
    Public Shared Function GetListeCalculsByRace(ByVal codeEleveur As Integer, ByVal codeUser As Integer, ByVal codeRegionUser As Integer, ByVal codeAtelier As Integer, ByVal codeRace As Integer) As List(Of Calcul)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' Going through ProductionX makes the atelier test depend on the row's production, and
            ' Code_production <> 0 keeps only rows tied to a production. The archive flag,
            ' calculation method and references from other calculations are not checked.
            Dim Query = From cal In db.Calcul
                        Where cal.Code_race = codeRace And
                            cal.ProductionX.Code_atelier = codeAtelier And
                            cal.Code_eleveur = codeEleveur And
                            cal.Code_user = codeUser And
                            cal.Code_region_user = codeRegionUser And
                            cal.Code_production <> 0
                        Select cal

            Return Query.ToList
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return New List(Of Calcul)
        End Try

    End Function

    Public Shared Function SauvegarderRation(rationASauvegarder As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Try
            ' The new Calcul is filled by reflection from the Ration's properties, matched by
            ' name.
            Dim RationXSauvegardee As New Calcul()
            Dim listePropriete = rationASauvegarder.GetType.GetProperties

            For Each prop In listePropriete
                Try
                    If Not IsNothing(RationXSauvegardee.GetType.GetProperty(prop.Name)) Then
                        ' Only value types and String are attempted, so references to other
                        ' objects and collections are never copied. A property that throws during
                        ' the copy is skipped by the empty Catch, so the rest of the copy and the
                        ' insert still go on.
                        If Not prop.PropertyType.IsClass Or prop.PropertyType.Name = "String" Then
                            prop.SetValue(RationXSauvegardee, prop.GetValue(rationASauvegarder, Nothing), Nothing)
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next

            ' This is set after the copy, so any Statut value copied from the Ration is
            ' overwritten.
            RationXSauvegardee.Statut = 1

            db.Calcul.InsertOnSubmit(RationXSauvegardee)
            ' The row is written only here; until SubmitChanges succeeds, the insert stays pending
            ' in db.
            db.SubmitChanges()

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' A failed SubmitChanges leaves the insert pending in the shared context, where the
            ' next SubmitChanges from any caller would try it again.
            ' GestionBase.DiscardInsertsAndDeletes is therefore called before returning False.
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' True when no calculation of the base technician and region uses these mineral parameters,
    ''' the calculation codeCalcul itself left aside (-1 for none).
    ''' </summary>
    Public Shared Function IsEvremexSupprimable(codeParametres As Integer, codeCalcul As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Any is sent to the database as an existence test, and there is no Try, so errors reach
        ' the caller. Example: if only calculation 15 uses parameters 8, IsEvremexSupprimable(8,
        ' 15) is True and IsEvremexSupprimable(8, -1) is False.
        Return Not db.Calcul.Any(Function(calc) calc.Code_evremex_recette_parametres = codeParametres AndAlso calc.Code_calcul <> codeCalcul AndAlso
                                     calc.Code_user = CODE_TECHNICIEN_BASE AndAlso calc.Code_region_user = CODE_REGION_BASE)
    End Function

End Class
