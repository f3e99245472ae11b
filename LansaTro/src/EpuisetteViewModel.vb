Partial Public Class EpuisetteViewModel

    ''' <summary>
    ''' Starts CodePoidsCalcule at -1 instead of the Integer default 0. Nothing else is set, so
    ''' EpuisetteEnCours, EpuisetteSource and CalculEnCours stay Nothing until a create or open
    ''' call.
    ''' </summary>
    Sub New()
        CodePoidsCalcule = -1
    End Sub

    ''' <summary>
    ''' Working copy that the save and list methods key on through Code_epuisette.
    ''' CreateNewEpuisette and OpenEpuisette assign this field directly, and the property setter
    ''' raises no change notice either.
    ''' </summary>
    Private _epuisetteEnCours As Epuisette
    Public Property EpuisetteEnCours() As Epuisette
        Get
            Return _epuisetteEnCours
        End Get
        Set(value As Epuisette)
            _epuisetteEnCours = value

        End Set
    End Property

    ''' <summary>
    ''' Record the working copy was filled from: a newly built object after CreateNewEpuisette, or
    ''' the caller's own object after OpenEpuisette.
    ''' </summary>
    Private _epuisetteSource As Epuisette
    Public Property EpuisetteSource() As Epuisette
        Get
            Return _epuisetteSource
        End Get
        Set(value As Epuisette)
            _epuisetteSource = value
        End Set
    End Property

    ''' <summary>
    ''' SauvegarderNutriments reads Code_calcul from this before it queues anything. If it is still
    ''' Nothing, the error is caught and logged, and nothing is deleted or written.
    ''' </summary>
    Public CalculEnCours As Calcul
    Public CodePoidsCalcule As Integer

    Public Shared ReadOnly Property GetListeElements As IList
        Get

            Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
            Try
                Dim ListeComplete = From source In db.Epuisette _
                                Where source.Code_user = CODE_TECHNICIEN_BASE _
                                And source.Code_region_user = CODE_REGION_BASE _
                                Select source _
                                Order By source.Date_releve Descending

                ' ToList runs the deferred query here, inside the Try, so a database failure is
                ' logged and returns Nothing rather than surfacing later where the list is
                ' enumerated.
                Return ListeComplete.ToList()
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Has no Try, so a failing breeder or type lookup goes to the caller. SingleOrDefault gives a
    ''' Nothing TypeEpuisettes for an unknown type code and throws if the code matches two rows. The
    ''' dates pass through ToShortDateString, so the time of day is dropped. Code_epuisette is not
    ''' set here.
    ''' </summary>
    Public Function CreateNewEpuisette(ByVal codeEleveur As Integer, ByVal codeTypeEpuisette As Integer) As Epuisette
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        _epuisetteEnCours = New Epuisette
        _epuisetteSource = New Epuisette With {
                                           .Code_user = CODE_TECHNICIEN_BASE,
                                           .Code_region_user = CODE_REGION_BASE,
                                           .Date_releve = DateTime.Now.ToShortDateString,
                                           .Date_saisie = DateTime.Now.ToShortDateString,
                                           .Code_eleveur = codeEleveur,
                                           .EleveurX = EleveurViewModel.GetElementByCode(codeEleveur, -1, -1),
                                           .Code_type_epuisette = codeTypeEpuisette,
                                           .TypeEpuisettes = (From source In db.TypeEpuisette Where source.Code_type_epuisette = codeTypeEpuisette Select source).SingleOrDefault
                                           }
        ' The working record and the source are distinct objects, so edits land on the working
        ' record only.
        _epuisetteEnCours.CopyFrom(_epuisetteSource)
        Return _epuisetteEnCours

    End Function

    ''' <summary>
    ''' Has no Try and no check on its argument. Because the source is the caller's object, a later
    ''' change made through EpuisetteSource also shows in the caller's record, while edits through
    ''' EpuisetteEnCours go to the new copy.
    ''' </summary>
    Public Function OpenEpuisette(ByVal epuisetteChoisi As Epuisette) As Epuisette
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        _epuisetteEnCours = New Epuisette
        ' Here the source is the chosen record itself, not a new object.
        _epuisetteSource = epuisetteChoisi
        _epuisetteEnCours.CopyFrom(_epuisetteSource)
        Return _epuisetteEnCours
    End Function

    ''' <summary>
    ''' Builds one ParametreEpuisette for each parameter row of the current Epuisette type, in
    ''' Ordre_saisie order, and stores the list on EpuisetteEnCours as well as returning it.
    ''' Example: a type whose rows hold codes 5, 22 and 27 gives three entries, and only 5 is
    ''' enabled.
    ''' </summary>
    Public Function GetListeParametres() As List(Of ParametreEpuisette)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim retour As ParametreEpuisette
        Try
            ' Needs EpuisetteEnCours set by CreateNewEpuisette or OpenEpuisette first; otherwise
            ' the failure is caught and Nothing is returned.
            Dim liste = (From par In db.ParametreTypeEpuisette Where par.Code_type_epuisette = EpuisetteEnCours.Code_type_epuisette Select par Order By par.Ordre_saisie).ToList
            ' Each call replaces the list, discarding any earlier parameter entries.
            EpuisetteEnCours.ListeParametres = New List(Of ParametreEpuisette)

            For Each ligne As ParametreTypeEpuisette In liste

                Dim par As New ParametreEpuisette With {.Code_parametre = ligne.Code_parametre}

                par.ParametreX = ParametreViewModel.GetElementByCode(par.Code_parametre)

                ' Code 27 is the only code the loop disables; code 22 is disabled after the loop.
                If Not par.Code_parametre = 27 Then
                    par.EstEnabled = True
                Else
                    par.EstEnabled = False
                End If

                ' Keeps the type-level row on the entry, next to the parameter looked up into
                ' ParametreX.
                par.ParametreTypeEpuisettes = ligne

                EpuisetteEnCours.ListeParametres.Add(par)

            Next

            ' Runs after the loop so parameter 22 ends up disabled; two rows with code 22 make
            ' SingleOrDefault throw.
            retour = (From par In EpuisetteEnCours.ListeParametres Where par.Code_parametre = 22 Select par).SingleOrDefault
            If Not IsNothing(retour) Then retour.EstEnabled = False

            Return EpuisetteEnCours.ListeParametres
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' Callers must handle Nothing, and ListeParametres may already be partly filled.
            Return Nothing
        End Try
    End Function

    ''' <summary>The foods saved with the current unit for this technician and region.</summary>
    Public Function RenvoieListeAlimentsSauvegardes() As List(Of AlimentEpuisette)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Has no Try, so if EpuisetteEnCours is Nothing the exception reaches the caller. An
        ' Epuisette with no saved food gives an empty list, not Nothing.
        Return (From al In db.AlimentEpuisette
                Where al.Code_epuisette = EpuisetteEnCours.Code_epuisette _
                   AndAlso al.Code_user = CODE_TECHNICIEN_BASE AndAlso al.Code_region_user = CODE_REGION_BASE).ToList
    End Function

    ''' <summary>Captions of the four food slots (Ordre_affichage 1 to 4); no caption text is stored, so they are numbered.</summary>
    Public Function RenvoieListeAliments() As List(Of String)
        ' Gives four captions: the result of Traduire("Aliment"), a space, and then 1, 2, 3 or 4.
        ' It reads no data and needs no open Epuisette.
        Return Enumerable.Range(1, 4).Select(Function(i) Traduire("Aliment") & " " & i).ToList
    End Function

    ''' <summary>The calculations of the unit's breeder.</summary>
    Public Function RenvoieListeCalculs() As List(Of Calcul)
        ' Reads Code_eleveur from EpuisetteEnCours, so a create or open call must come first.
        ' Nothing here catches a failure.
        Return CalculRepository.GetListeCalculByEleveur(EpuisetteEnCours.Code_eleveur)
    End Function

    ''' <summary>Deletes a sieve and the rows it owns, all keyed on its code, user and user region.</summary>
    Public Shared Sub SupprimerEpuisette(ByVal epuisette As Epuisette)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' The key values are read once from the argument and shared by all nine queries. They
            ' come from the record itself, not from CODE_TECHNICIEN_BASE and CODE_REGION_BASE, so
            ' the rows removed are those of the record's own user and region.
            Dim codeEpuisette = epuisette.Code_epuisette, codeUser = epuisette.Code_user, codeRegionUser = epuisette.Code_region_user
            ' The dependent tables are queued first and the Epuisette row last. Nothing reaches
            ' the database until the single SubmitChanges.
            db.AlimentEpuisette.DeleteAllOnSubmit(db.AlimentEpuisette.Where(Function(x) x.Code_epuisette = codeEpuisette AndAlso x.Code_user = codeUser AndAlso x.Code_region_user = codeRegionUser))
            db.ParametreEpuisette.DeleteAllOnSubmit(db.ParametreEpuisette.Where(Function(x) x.Code_epuisette = codeEpuisette AndAlso x.Code_user = codeUser AndAlso x.Code_region_user = codeRegionUser))
            db.DonneeAnimalEpuisette.DeleteAllOnSubmit(db.DonneeAnimalEpuisette.Where(Function(x) x.Code_epuisette = codeEpuisette AndAlso x.Code_user = codeUser AndAlso x.Code_region_user = codeRegionUser))
            db.QuantiteProduitEpuisette.DeleteAllOnSubmit(db.QuantiteProduitEpuisette.Where(Function(x) x.Code_epuisette = codeEpuisette AndAlso x.Code_user = codeUser AndAlso x.Code_region_user = codeRegionUser))
            db.NutrimentProduitEpuisette.DeleteAllOnSubmit(db.NutrimentProduitEpuisette.Where(Function(x) x.Code_epuisette = codeEpuisette AndAlso x.Code_user = codeUser AndAlso x.Code_region_user = codeRegionUser))
            db.NutrimentEpuisette.DeleteAllOnSubmit(db.NutrimentEpuisette.Where(Function(x) x.Code_epuisette = codeEpuisette AndAlso x.Code_user = codeUser AndAlso x.Code_region_user = codeRegionUser))
            db.IndicateurEpuisette.DeleteAllOnSubmit(db.IndicateurEpuisette.Where(Function(x) x.Code_epuisette = codeEpuisette AndAlso x.Code_user = codeUser AndAlso x.Code_region_user = codeRegionUser))
            db.ActionCalculEpuisette.DeleteAllOnSubmit(db.ActionCalculEpuisette.Where(Function(x) x.Code_epuisette = codeEpuisette AndAlso x.Code_user = codeUser AndAlso x.Code_region_user = codeRegionUser))
            db.Epuisette.DeleteAllOnSubmit(db.Epuisette.Where(Function(x) x.Code_epuisette = codeEpuisette AndAlso x.Code_user = codeUser AndAlso x.Code_region_user = codeRegionUser))
            ' This one call sends all nine delete sets. LINQ to SQL runs them in one transaction
            ' when none is open, so a failure leaves every table as it was.
            db.SubmitChanges()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            ' Without this, the deletes would stay queued in db and run with the next submit from
            ' any other method.
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

End Class
