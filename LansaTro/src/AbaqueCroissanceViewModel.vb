''' <summary>
''' Manages monthly growth charts, one weight per month for each level code, stored in the
''' AbaqueCroissance table of the shared Declarations.db context. GetListeElements reads a level's
''' rows, OpenAbaque keeps the caller's list in _abaqueSource and puts editable copies in
''' AbaqueEnCours, and SauvegarderAbaques replaces all rows of a level inside a transaction.
''' ReinitialiserValeurs rebuilds levels 22 and 23 from fixed tables. RenvoiePoidsGenisseMois turns
''' a month into a weight, and RenvoieMoisGenissePoids turns a weight back into the nearest month by
''' calling it twice.
''' </summary>
Public Class AbaqueCroissanceViewModel
    'Permet de récupérer la liste des abaques mensuels de croissance du niveau voulu.
    Public Shared ReadOnly Property GetListeElements(ByVal codeNiveau As Integer) As List(Of AbaqueCroissance)
        Get
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                ' This query is deferred, so nothing is read here; the filter and sort below are
                ' added to it and the whole query runs once, at ToList.
                Dim applicabaques = From ab In db.AbaqueCroissance
                    Select ab

                ' The rows come back in ascending month order, and a level with no rows gives an
                ' empty list rather than Nothing.
                Dim listeAbaques = (From ab In applicabaques
                                    Where ab.Code_niveau = codeNiveau
                                    Order By ab.Mois).ToList

                Return listeAbaques
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' Nothing means only that the read failed, so callers must tell it apart from an
                ' empty list.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Holds the editable copies built by OpenAbaque; a new list replaces it on every call.
    ''' </summary>
    Private _abaqueEnCours As List(Of AbaqueCroissance)

    Public Property AbaqueEnCours() As List(Of AbaqueCroissance)
        Get
            Return _abaqueEnCours
        End Get
        Set(ByVal value As List(Of AbaqueCroissance))
            _abaqueEnCours = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps a reference to the list passed to OpenAbaque, not a copy of it.
    ''' </summary>
    Private _abaqueSource As List(Of AbaqueCroissance)

    'Le paramétre abaque est copié dans une liste privée
    'Cette liste privée n'est plus impactée directement suite à une épuration
    'et ceci jusqu'à un enregistrement
    Public Sub OpenAbaque(ByVal listeAbaque As List(Of AbaqueCroissance))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' A fresh list is made on every call, so copies from an earlier open are dropped rather
        ' than added to.
        _abaqueEnCours = New List(Of AbaqueCroissance)

        _abaqueSource = listeAbaque

        For Each _Abaque In listeAbaque
            Dim NewAbaque = New AbaqueCroissance()
            ' Each entry is copied into a new AbaqueCroissance, so AbaqueEnCours holds different
            ' instances from the caller's list.
            NewAbaque.CopyFrom(_Abaque)
            _abaqueEnCours.Add(NewAbaque)
        Next
    End Sub

    'Permet d'enregistrer les abaques saisis avec niveau et production.
    Public Function SauvegarderAbaques(ByVal listeASauveragder As List(Of AbaqueCroissance), ByVal codeNiveau As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' The returned flag goes to FinirTransaction in the Finally block, which runs after either
        ' Return.
        Dim connexionOuverteIci As Boolean = GestionBase.DebuterTransaction()
        Try
            Dim listeAbaque = listeASauveragder

            '''''''''''' INITIALISE LA TABLE AVEC LES DONNEES DES ABAQUES ''''''''''''''''''''''
            Declarations.db.AbaqueCroissance.DeleteAllOnSubmit((From ac In Declarations.db.AbaqueCroissance
                  Where ac.Code_niveau = codeNiveau))
            ' The old rows of this level are removed in their own submit, before any insert is
            ' queued, in the same transaction, so a failed save keeps the old rows.
            Declarations.db.SubmitChanges()

            ' Every row, whatever its previous status, is set to STATUT_CREATION and queued as a
            ' new insert of the caller's own instance.
            For Each ab In listeAbaque
                ab.Statut = STATUT_CREATION
                Declarations.db.AbaqueCroissance.InsertOnSubmit(ab)
            Next
            Declarations.db.SubmitChanges()
            ' The commit is reached only after both SubmitChanges calls succeed; an exception in
            ' either one skips it and the method returns False.
            Declarations.db.Transaction.Commit()
            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Errors are logged and the caller is told that the save failed.
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        Finally
            GestionBase.FinirTransaction(connexionOuverteIci)
        End Try


    End Function


    'Permet de vider la table AbaqueCroissance et d'initialiser les valeurs par défaut.
    Public Sub ReinitialiserValeurs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Only levels 22 and 23 are deleted and rebuilt, with no transaction of their own. The
        ' deletes and every insert stay queued until the single SubmitChanges at the end.
        Try

            'on supprime tous les abques
            Declarations.db.AbaqueCroissance.DeleteAllOnSubmit((From ac In Declarations.db.AbaqueCroissance
                                                     Where ac.Code_niveau = 22 Or ac.Code_niveau = 23))

            ''''''''''ajoute l'abaque niveau 22 ( cycle 24 mois)'''''''''
            Dim moisNiv22 = 0
            Dim poids As Single = 15
            ' Runs for months 0 to 24 inclusive, which makes 25 rows, each taking its weight from
            ' the case for that month; for example, month 12 stores 369.
            While moisNiv22 <= 24
                Select Case moisNiv22
                    Case 0
                        poids = 45
                    Case 1
                        poids = 69
                    Case 2
                        poids = 97
                    Case 3
                        poids = 127
                    Case 4
                        poids = 157
                    Case 5
                        poids = 190
                    Case 6
                        poids = 224
                    Case 7
                        poids = 248
                    Case 8
                        poids = 272
                    Case 9
                        poids = 296
                    Case 10
                        poids = 321
                    Case 11
                        poids = 345
                    Case 12
                        poids = 369
                    Case 13
                        poids = 393
                    Case 14
                        poids = 418
                    Case 15
                        poids = 442
                    Case 16
                        poids = 468
                    Case 17
                        poids = 493
                    Case 18
                        poids = 519
                    Case 19
                        poids = 545
                    Case 20
                        poids = 571
                    Case 21
                        poids = 596
                    Case 22
                        poids = 622
                    Case 23
                        poids = 648
                    Case 24
                        poids = 674
                End Select
                ' Every generated row has race code 0, the chair production type and
                ' STATUT_CREATION. Only the level, month and weight differ between rows.
                Dim abaque As New AbaqueCroissance()
                abaque.Code_niveau = 22
                abaque.Mois = moisNiv22
                abaque.Poids = poids
                abaque.Code_race = 0
                abaque.Code_production = TypeProduction.PRODUCTION_CHAIR
                abaque.Statut = STATUT_CREATION
                Declarations.db.AbaqueCroissance.InsertOnSubmit(abaque)
                moisNiv22 = moisNiv22 + 1
            End While

            ''''''''''ajoute l'abaque niveau 23''''''''
            Dim moisNiv23 = 0
            Dim pds As Single = 21
            ' Runs for months 0 to 36 inclusive, which makes 37 rows; for example, month 36 stores
            ' 699.
            While moisNiv23 <= 36
                Select Case moisNiv23
                    Case 0
                        pds = 45
                    Case 1
                        pds = 63
                    Case 2
                        pds = 84
                    Case 3
                        pds = 109
                    Case 4
                        pds = 136
                    Case 5
                        pds = 163
                    Case 6
                        pds = 190
                    Case 7
                        pds = 206
                    Case 8
                        pds = 221
                    Case 9
                        pds = 236
                    Case 10
                        pds = 251
                    Case 11
                        pds = 266
                    Case 12
                        pds = 281
                    Case 13
                        pds = 296
                    Case 14
                        pds = 312
                    Case 15
                        pds = 327
                    Case 16
                        pds = 342
                    Case 17
                        pds = 357
                    Case 18
                        pds = 372
                    Case 19
                        pds = 387
                    Case 20
                        pds = 403
                    Case 21
                        pds = 418
                    Case 22
                        pds = 433
                    Case 23
                        pds = 448
                    Case 24
                        pds = 463
                    Case 25
                        pds = 478
                    Case 26
                        pds = 493
                    Case 27
                        pds = 509
                    Case 28
                        pds = 530
                    Case 29
                        pds = 551
                    Case 30
                        pds = 572
                    Case 31
                        pds = 593
                    Case 32
                        pds = 615
                    Case 33
                        pds = 636
                    Case 34
                        pds = 657
                    Case 35
                        pds = 678
                    Case 36
                        pds = 699

                End Select

                Dim abaque As New AbaqueCroissance()
                abaque.Code_niveau = 23
                abaque.Mois = moisNiv23
                abaque.Poids = pds
                abaque.Code_race = 0
                abaque.Code_production = TypeProduction.PRODUCTION_CHAIR
                abaque.Statut = STATUT_CREATION
                Declarations.db.AbaqueCroissance.InsertOnSubmit(abaque)
                moisNiv23 = moisNiv23 + 1
            End While

            ' The queued deletes and the 62 inserts are sent in this one call. If it throws, the
            ' error is logged and not passed on to the caller.
            Declarations.db.SubmitChanges()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Drops the queued changes so a later SubmitChanges on the shared context does not
            ' resend them.
            GestionBase.DiscardInsertsAndDeletes()
        End Try

    End Sub

    'Fonction qui renvoie le poids d'une genisse à un mois donné.
    Public Shared Function RenvoiePoidsGenisseMois(ByVal codeNiveau As Integer, ByVal mois As Integer) As Single
        'La fonction prend deux paramétres : le code du niveau et le mois.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Reads the single row for this level and month; with no match, SingleOrDefault gives the
        ' default, so 0 is returned. There is no Try here, so a failure, including SingleOrDefault
        ' meeting two matching rows, reaches the caller.
        Dim poids As Single = Val((From ab In db.AbaqueCroissance
                Where ab.Code_niveau = codeNiveau And ab.Mois = mois
                Select p = ab.Poids).SingleOrDefault)
        Return poids
    End Function

    'Fonction qui renvoie le mois d'une genisse atteignant un poids donné.
    Public Shared Function RenvoieMoisGenissePoids(ByVal codeNiveau As Integer, ByVal poids As Single) As Integer
        'La fonction prend deux paramétres : le code du niveau et le poids.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Finds the latest month whose weight is strictly below the given weight.
        Dim mois As Integer = Val(Aggregate ab In db.AbaqueCroissance
                  Where ab.Poids < poids And ab.Code_niveau = codeNiveau Into Max(ab.Mois))
        ' A result of 0 covers two cases, no lighter month and only month 0 lighter, and both
        ' return 0.
        If mois <> 0 Then

            Dim estimationInf = RenvoiePoidsGenisseMois(codeNiveau, mois)
            Dim estimattionSup = RenvoiePoidsGenisseMois(codeNiveau, mois + 1)

            ' Returns whichever of the two months has the closer weight, and a tie goes to the
            ' lower month. For example, level 22 with weight 380 gives mois 12, with 369 below and
            ' 393 above; 11 is not greater than 13, so 12 is returned.
            If (poids - estimationInf > estimattionSup - poids) Then
                Return mois + 1
            Else
                Return mois
            End If
        Else
            Return 0
        End If
    End Function

End Class
