' Ensures the nutrient with code 157, named 3-NOP, exists across the nutrient reference tables and
' has a zero-valued row for every base product at product, regional and national level.
' VerificationTables first seeds the Nutriment, Traduction, NutrimentCategorie,
' NutrimentApplicationJALVELIO and PaveNutriment rows through LINQ to SQL contexts, but only when
' DEVELOPPEUR is set, and skips each step when its row already exists. It then calls the three
' Cree methods, which compare row counts through myBaseConnector with raw SQL and insert only the
' missing links. Failures are logged rather than rethrown, so a partial run keeps whatever was
' already committed.
Imports System.Reflection

Public Class CDC3NOP
    Implements IGestionCDC


#Region "Interface"

    ''' <summary>
    ''' Reports the change as available in every case, so VerificationTables never skips its work on
    ''' this check.
    ''' </summary>
    Public Function Disponible() As Boolean Implements IGestionCDC.Disponible
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Return True
    End Function

    Public Sub VerificationTables() Implements IGestionCDC.VerificationTables
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try

            ' Disponible returns True unconditionally, so the Cree calls below run on every call;
            ' the DEVELOPPEUR flag decides only whether the reference rows are seeded.
            If (Disponible) Then

                If (DEVELOPPEUR) Then

                    Using db = New Basesandeasy

                        ' SingleOrDefault yields Nothing when no nutriment has code 157 and throws
                        ' if more than one does; the outer Catch logs that, and every later step,
                        ' including the Cree calls, is then skipped.
                        Dim n As Nutriment = (From o In db.Nutriment
                                Where o.Code_nutriment = 157
                                ).SingleOrDefault


                        If (IsNothing(n)) Then

                            ' Code 157 doubles as the display order; the row is created visible,
                            ' imposed, not obsolete and with standard status.
                            n = New Nutriment With {.Abbreviation = "3-NOP",
                                    .Affiche = True,
                                    .Code_application_jalvelio = 0,
                                    .Code_nutriment = 157,
                                    .Code_unite_mesure = 13,
                                    .Nom = "3-NOP",
                                    .Impose = True,
                                    .Ordre_affichage = 157,
                                    .Etiquette = False,
                                    .Melange_kg = False,
                                    .Obsolete = False,
                                    .Oligo_element = False,
                                    .Statut = STATUT_STANDARD}

                            db.Nutriment.InsertOnSubmit(n)
                            ' The nutriment is committed on its own before the translation is
                            ' queued, so if the translation insert fails the nutriment stays saved
                            ' and, on the next run, the IsNothing test skips both inserts.
                            db.SubmitChanges()

                            ' The translation is keyed by the nutriment code as text and targets
                            ' the NUTRIMENT table with an empty field name.
                            Dim t As New Traduction With {.Code = "157",
                                            .Langue = "FR",
                                            .Marque = "CYNOBEX",
                                            .Nom = "3-NOP",
                                            .Nom_champ = "",
                                            .Nom_table = "NUTRIMENT"}

                            db.Traduction.InsertOnSubmit(t)
                            db.SubmitChanges()

                        End If

                    End Using

                    ' A fresh context is opened, so the queries below see the rows committed by
                    ' the previous block.
                    Using dbx = New Basesandeasy

                        ' All categories are loaded and their codes projected in memory; with five
                        ' categories, five links to nutriment 157 are queued below.
                        Dim lstCategoriesCode = (From c In dbx.Categorie).ToList.Select(Function(x) x.Code_categorie).ToList

                        ' Not applies to the whole IsNot test, so the links are created only when
                        ' no category is yet linked to 157; an existing partial set of links is
                        ' left as it is.
                        If Not (From cn In dbx.NutrimentCategorie
                                Where cn.Code_nutriment = 157
                               Select cn
                               ).FirstOrDefault IsNot Nothing Then

                            For Each code_cat In lstCategoriesCode

                                Dim ncc As NutrimentCategorie = New NutrimentCategorie With {
                                    .Code_categorie = code_cat,
                                    .Code_nutriment = 157,
                                    .Statut = STATUT_STANDARD}

                                dbx.NutrimentCategorie.InsertOnSubmit(ncc)
                            Next

                            ' A single SubmitChanges commits every queued link together; with no
                            ' categories nothing is queued.
                            dbx.SubmitChanges()

                        End If

                    End Using

                    Using db = New Basesandeasy

                        ' Same guard as above: only the absence of any application link for 157
                        ' triggers this block, and the pave entry depends on that same check.
                        If Not (From na In db.NutrimentApplicationJALVELIO
                                Where na.Code_nutriment = 157
                                Select na
                               ).FirstOrDefault IsNot Nothing Then

                            ' One link per application code, 1 and 2, both left off the mineral
                            ' card and ordered by the nutriment code.
                            Dim na As NutrimentApplicationJALVELIO = New NutrimentApplicationJALVELIO With {
                                .Code_application_jalvelio = 1,
                                .Code_nutriment = 157,
                                .Mineral_carte = False,
                                .Ordre_affichage = 157,
                                .Statut = STATUT_STANDARD}

                            db.NutrimentApplicationJALVELIO.InsertOnSubmit(na)

                            na = New NutrimentApplicationJALVELIO With {
                                .Code_application_jalvelio = 2,
                                .Code_nutriment = 157,
                                .Mineral_carte = False,
                                .Ordre_affichage = 157,
                                .Statut = STATUT_STANDARD}

                            db.NutrimentApplicationJALVELIO.InsertOnSubmit(na)

                            ' Places the nutriment in pave 2 at display position 4.
                            Dim pave_nutriment As PaveNutriment = New PaveNutriment With {
                                .Code_nutriment = 157,
                                .Code_pave = 2,
                                .Ordre_affichage = 4,
                                .Statut = STATUT_STANDARD}

                            db.PaveNutriment.InsertOnSubmit(pave_nutriment)
                            ' Both application links and the pave entry are committed in one call.
                            db.SubmitChanges()
                        End If

                    End Using


                End If

                ' These run whether or not DEVELOPPEUR is set, in this order; each catches its own
                ' errors, so one failing does not stop the next.
                CreeNutrimentProduit()
                CreeNutrimentProduitRegional()
                CreeNutrimentProduitNational()
            End If

        Catch ex As Exception
            ' Logged without rethrowing, so callers of VerificationTables see no failure.
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Gives every product of the base technician and region a nutriment_produit row for 157 with
    ''' ms and valeur at zero.
    ''' </summary>
    Private Sub CreeNutrimentProduit()

        Try

            Dim sel_null As String = "select count(code_produit) from nutriment_produit where code_nutriment = " & 157 & " and code_user = " & CODE_TECHNICIEN_BASE & " and code_region_user = " & CODE_REGION_BASE
            Dim sel_produit As String = "select count(code_produit) from produit where code_user = " & CODE_TECHNICIEN_BASE & " and code_region_user = " & CODE_REGION_BASE

            ' Each count query returns one row; the loops keep its first column, and a result with
            ' no rows leaves the count at 0.
            Dim lignes_null As List(Of System.Data.Common.DbDataRecord) = myBaseConnector.GetAllLignes(sel_null)
            Dim lignes_produit As List(Of System.Data.Common.DbDataRecord) = myBaseConnector.GetAllLignes(sel_produit)
            Dim nb_null As Integer = 0
            Dim nb_produit As Integer = 0
            For Each lig As Data.Common.DbDataRecord In lignes_null
                nb_null = lig(0)
            Next
            For Each lig As Data.Common.DbDataRecord In lignes_produit
                nb_produit = lig(0)
            Next

            ' When the counts match, the NOT IN query is not run at all; with 120 products and 118
            ' rows for 157, the query below returns the 2 products lacking one and each gets a
            ' row.
            If (nb_null <> nb_produit) Then
                sel_produit = "select * from produit where code_user = " & CODE_TECHNICIEN_BASE & " and code_region_user = " & CODE_REGION_BASE & " and code_produit not in (select code_produit from nutriment_produit where code_user = " & CODE_TECHNICIEN_BASE & " and code_region_user = " & CODE_REGION_BASE & " and code_nutriment = " & 157 & ")"
                lignes_produit = myBaseConnector.GetAllLignes(sel_produit)
                For Each p As Data.Common.DbDataRecord In lignes_produit

                    ' Each insert has its own Try, so a product whose insert fails is logged and
                    ' the loop goes on with the next one.
                    Try

                        sel_null = "select count(code_nutriment) from nutriment_produit where code_nutriment = " & 157
                        sel_null = "insert into nutriment_produit (code_produit,code_nutriment,ms,valeur"
                        sel_null &= ",code_user,code_region_user"
                        ' Values are concatenated into the SQL text; code_user and
                        ' code_region_user are copied from the product row rather than from the
                        ' base constants.
                        sel_null &= ") values (" & p("code_produit").ToString & "," & 157 & ",0,0"
                        sel_null &= "," & p("code_user").ToString & "," & p("code_region_user").ToString
                        sel_null &= ")"
                        myBaseConnector.LanceRequete(sel_null)

                    Catch ex As Exception
                        Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)

                    End Try

                Next
            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Same process as CreeNutrimentProduit for regional products, filtered only by
    ''' CODE_REGION_BASE.
    ''' </summary>
    Private Sub CreeNutrimentProduitRegional()

        Try

            Dim sel_null As String = "select count(code_produit_regional) from nutriment_produit_regional where code_nutriment = " & 157 & " and code_region = " & CODE_REGION_BASE
            Dim sel_produit As String = "select count(code_produit_regional) from produit_regional where  code_region = " & CODE_REGION_BASE

            Dim lignes_null As List(Of System.Data.Common.DbDataRecord) = myBaseConnector.GetAllLignes(sel_null)
            Dim lignes_produit As List(Of System.Data.Common.DbDataRecord) = myBaseConnector.GetAllLignes(sel_produit)
            Dim nb_null As Integer = 0
            Dim nb_produit As Integer = 0
            For Each lig As Data.Common.DbDataRecord In lignes_null
                nb_null = lig(0)
            Next
            For Each lig As Data.Common.DbDataRecord In lignes_produit
                nb_produit = lig(0)
            Next

            If (nb_null <> nb_produit) Then
                ' Selects regional products of the base region that have no row for 157; each gets
                ' ms and valeur 0 and its own code_region.
                sel_produit = "select * from produit_regional where code_region = " & CODE_REGION_BASE & " and code_produit_regional not in (select code_produit_regional from nutriment_produit_regional where  code_region = " & CODE_REGION_BASE & " and code_nutriment = " & 157 & ")"
                lignes_produit = myBaseConnector.GetAllLignes(sel_produit)
                For Each p As Data.Common.DbDataRecord In lignes_produit

                    Try

                        sel_null = "select count(code_nutriment) from nutriment_produit_regional where code_nutriment = " & 157
                        sel_null = "insert into nutriment_produit_regional (code_produit_regional,code_nutriment,ms,valeur"
                        sel_null &= ",code_region"
                        sel_null &= ") values (" & p("code_produit_regional").ToString & "," & 157 & ",0,0"
                        sel_null &= "," & p("code_region").ToString
                        sel_null &= ")"
                        myBaseConnector.LanceRequete(sel_null)

                    Catch ex As Exception
                        Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)

                    End Try

                Next
            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Same process for national products, scoped by CODE_PAYS_BASE instead of user and region.
    ''' </summary>
    Private Sub CreeNutrimentProduitNational()

        Try

            Dim sel_null As String = "select count(code_produit_national) from nutriment_produit_national where code_nutriment = " & 157 & " and code_pays = " & CODE_PAYS_BASE
            Dim sel_produit As String = "select count(code_produit_national) from produit_national where code_pays = " & CODE_PAYS_BASE

            Dim lignes_null As List(Of System.Data.Common.DbDataRecord) = myBaseConnector.GetAllLignes(sel_null)
            Dim lignes_produit As List(Of System.Data.Common.DbDataRecord) = myBaseConnector.GetAllLignes(sel_produit)
            Dim nb_null As Integer = 0
            Dim nb_produit As Integer = 0
            For Each lig As Data.Common.DbDataRecord In lignes_null
                nb_null = lig(0)
            Next
            For Each lig As Data.Common.DbDataRecord In lignes_produit
                nb_produit = lig(0)
            Next

            If (nb_null <> nb_produit) Then
                ' Each national product of the base country lacking a row for 157 receives one,
                ' carrying its own code_pays.
                sel_produit = "select * from produit_national where code_pays = " & CODE_PAYS_BASE & " and code_produit_national not in (select code_produit_national from nutriment_produit_national where  code_pays = " & CODE_PAYS_BASE & " and code_nutriment = " & 157 & ")"
                lignes_produit = myBaseConnector.GetAllLignes(sel_produit)
                For Each p As Data.Common.DbDataRecord In lignes_produit

                    Try

                        sel_null = "select count(code_nutriment) from nutriment_produit_national where code_nutriment = " & 157
                        sel_null = "insert into nutriment_produit_national (code_produit_national,code_nutriment,ms,valeur"
                        sel_null &= ",code_pays"
                        sel_null &= ") values (" & p("code_produit_national").ToString & "," & 157 & ",0,0"
                        sel_null &= "," & p("code_pays").ToString
                        sel_null &= ")"
                        myBaseConnector.LanceRequete(sel_null)

                    Catch ex As Exception
                        Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)

                    End Try

                Next
            End If

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub

End Class
