''' <summary>
''' Keeps one parameter row for the base country and one per region, each holding last-update dates,
''' and reads those dates, stamps them with the current time or resets them to a fixed older date.
''' GetParamPays and GetParamRegion look up the row for a code through the shared db context,
''' inserting a row with a default date when none exists and then querying again. If either lookup
''' fails, it logs the error and returns Nothing. Each update or reset method calls
''' OpenBaseSandifeed(False), fetches the row through a getter, changes one date and submits. On
''' failure it calls OpenBaseSandifeed(False) again and logs the error.
''' </summary>
Public Class ParamViewModel

    Shared ReadOnly Property GetParamPays As ParamPays
        Get
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try


                ' SingleOrDefault gives Nothing when no row has this code, and throws when several
                ' do, which lands in the Catch below.
                Dim paramPays = (From source In db.ParamPays Where source.Code_pays = CODE_PAYS_BASE).SingleOrDefault


                If IsNothing(paramPays) Then
                    Dim param As New ParamPays
                    param.Code_pays = CODE_PAYS_BASE
                    ' New rows start with this fixed date, which is later than the date the reset
                    ' methods write.
                    param.Date_maj_pays_txt = New DateTime(2011, 8, 15)

                    db.ParamPays.InsertOnSubmit(param)
                    db.SubmitChanges()

                    ' Querying again after SubmitChanges returns the row now stored for the base
                    ' country code.
                    paramPays = (From source In db.ParamPays Where source.Code_pays = CODE_PAYS_BASE).SingleOrDefault

                End If

                Return paramPays

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                ' Callers receive Nothing on any error, so the Renvoie functions turn it into a
                ' null date.
                Return Nothing
            End Try
        End Get
    End Property

    Shared Sub MettreAJourDateMAJPays()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' This runs before the getter, so both the lookup and the SubmitChanges below happen after
        ' it.
        OpenBaseSandifeed(False)

        Dim paramPays = GetParamPays
        Try


            ' If the getter returned Nothing, this assignment throws inside the Try and goes to
            ' the Catch, so nothing is submitted.
            paramPays.Date_maj_pays_txt = DateTime.Now
            db.SubmitChanges()


        Catch ex As Exception
            ' The Catch calls OpenBaseSandifeed(False) again before logging, so later calls start
            ' from that state rather than from the failed one.
            OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub


    Friend Shared Function RenvoieDateMajPays() As DateTime?
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())


        Dim paramPays = GetParamPays

        If paramPays Is Nothing Then Return Nothing
        Return paramPays.Date_maj_pays_txt

    End Function

    Friend Shared Function RenvoieDateMajRegion(codeRegion As Integer) As DateTime?
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim paramRegion = GetParamRegion(codeRegion)

        If paramRegion Is Nothing Then Return Nothing
        Return paramRegion.Date_maj_region_txt
    End Function

    Shared Sub ReinitialiserAJourDateMAJPays()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        OpenBaseSandifeed(False)

        Dim paramPays = GetParamPays
        Try


            ' This resets the date to a fixed value earlier than the default given to new rows.
            paramPays.Date_maj_pays_txt = New DateTime(2010, 1, 1)
            db.SubmitChanges()


        Catch ex As Exception
            OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Shared ReadOnly Property GetParamRegion(Optional ByVal codeRegion As Integer = -1) As ParamRegion
        Get
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Try
                ' Any negative code, including the default -1, selects CODE_REGION_BASE.
                ' GetParamRegion() reads the base region, while GetParamRegion(0) reads region 0
                ' itself.
                If codeRegion < 0 Then
                    codeRegion = CODE_REGION_BASE
                End If

                Dim paramRegion = (From source In db.ParamRegion Where source.Code_region = codeRegion).SingleOrDefault


                If IsNothing(paramRegion) Then
                    Dim param As New ParamRegion
                    param.Code_region = codeRegion
                    ' A newly inserted region row sets only this date; the tech and image dates
                    ' keep whatever value the new entity has.
                    param.Date_maj_region_txt = New DateTime(2011, 8, 15)

                    db.ParamRegion.InsertOnSubmit(param)
                    db.SubmitChanges()

                    paramRegion = (From source In db.ParamRegion Where source.Code_region = codeRegion).SingleOrDefault

                End If

                Return paramRegion

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                Return Nothing
            End Try
        End Get
    End Property

    Shared Sub MettreAJourDateMAJRegion()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        OpenBaseSandifeed(False)

        ' Called without an argument, the getter falls back to CODE_REGION_BASE, so only the base
        ' region is stamped.
        Dim param = GetParamRegion
        Try


            param.Date_maj_region_txt = DateTime.Now
            db.SubmitChanges()


        Catch ex As Exception
            OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Shared Sub MettreAJourDateMAJRegionTech()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        OpenBaseSandifeed(False)

        Dim param = GetParamRegion
        Try


            ' This column is separate from Date_maj_region_txt, so neither the region update nor
            ' the region reset changes it.
            param.Date_maj_region_tech_txt = DateTime.Now
            db.SubmitChanges()


        Catch ex As Exception
            OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Shared Sub ReinitialiserAJourDateMAJRegion()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        OpenBaseSandifeed(False)

        Dim param = GetParamRegion
        Try

            param.Date_maj_region_txt = New DateTime(2010, 1, 1)
            db.SubmitChanges()

        Catch ex As Exception
            OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Friend Shared Function RenvoieDateMajImageRegion(codeRegion As Integer) As DateTime?
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The getter's result is used without a Nothing check here, unlike RenvoieDateMajRegion,
        ' so a failed lookup raises an exception to the caller instead of returning a null date.
        Return GetParamRegion(codeRegion).Date_maj_region_img
    End Function

    ''' <summary>The image date of the base region goes back as the region date does in ReinitialiserAJourDateMAJRegion.</summary>
    Shared Sub ReinitialiserAJourDateMAJImageRegion()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        OpenBaseSandifeed(False)

        Dim param = GetParamRegion
        Try
            param.Date_maj_region_img = New DateTime(2010, 1, 1)
            db.SubmitChanges()
        Catch ex As Exception
            OpenBaseSandifeed(False)
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

End Class
