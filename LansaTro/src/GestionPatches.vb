''' <summary>
''' Runs a fixed sequence of patch objects, grouped into subs by number range. For each patch, the
''' code creates a fresh instance with New and calls its VerifierPatch once. ApplicationPatches is
''' the entry point: it logs its own method, then calls the six group subs in order, and passes
''' apresMAJ only to AppliquerPatches3039. This module passes no state between patches; only the
''' call order links them. There is no error handling, so an exception from any VerifierPatch stops
''' every patch after it. Patch34 runs only when apresMAJ is True, and Patch62 runs only when
''' VERSION_TEST is set.
''' </summary>
Module GestionPatches

    ''' <summary>
    ''' Public members of a Module are shared across the project, so this flag is visible
    ''' everywhere; it starts False, and nothing in this module changes it.
    ''' </summary>
    Public FOREIGN_KEY_FAILTURE As Boolean = False

#Region "Application des patches"

    ''' <summary>
    ''' The groups run in ascending range order, and the first call always applies every group. Only
    ''' Patch34 depends on apresMAJ.
    ''' </summary>
    Public Sub ApplicationPatches(Optional ByVal apresMAJ As Boolean = False)

        ' Passes the reflected MethodBase of this sub to Logger, so the entry is recorded before
        ' any patch runs.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Each group call returns only after all of its patches have finished, so a later group
        ' always starts after the earlier ones complete.
        AppliquerPatches2029()

        ' apresMAJ is forwarded only here; the other groups behave the same whatever its value.
        AppliquerPatches3039(apresMAJ)

        AppliquerPatches4049()

        AppliquerPatches5059()

        AppliquerPatches6069()

        AppliquerPatches7083()

    End Sub

#End Region

#Region "Application des patches parties"

    ''' <summary>
    ''' The order inside this group is not numeric: 26 and 24 run before 21, and 23 runs near the
    ''' end. Keep the sequence when adding or moving a patch.
    ''' </summary>
    Public Sub AppliquerPatches2029()
        ' Every patch follows one pattern: a new instance, a single VerifierPatch call, then the
        ' instance is dropped with no return value checked.
        Dim patch26 As New Patch26
        patch26.VerifierPatch()

        Dim patch24 As New Patch24
        patch24.VerifierPatch()

        Dim patch21 As New Patch21
        patch21.VerifierPatch()

        Dim patch22 As New Patch22
        patch22.VerifierPatch()

        Dim patch25 As New Patch25
        patch25.VerifierPatch()

        Dim patch27 As New Patch27
        patch27.VerifierPatch()

        Dim patch28 As New Patch28
        patch28.VerifierPatch()

        Dim patch23 As New Patch23
        patch23.VerifierPatch()

        Dim patch29 As New Patch29
        patch29.VerifierPatch()
    End Sub

    ''' <summary>
    ''' Traced with the default False: 30, 31, 32, 33, 35, 36, 37, 43, 38, 39 run, ten patches in
    ''' all; with True, Patch34 runs between 33 and 35, making eleven.
    ''' </summary>
    Public Sub AppliquerPatches3039(ByVal apresMAJ As Boolean)
        Dim patch30 As New Patch30
        patch30.VerifierPatch()

        Dim patch31 As New Patch31
        patch31.VerifierPatch()

        Dim patch32 As New Patch32
        patch32.VerifierPatch()

        Dim patch33 As New Patch33
        patch33.VerifierPatch()

        'exécution par defaut (parametre à false)
        'seulement s'il y a eu une maj soft
        If apresMAJ Then
            ' Patch34 only runs when apresMAJ is True, so the default call skips it.
            Dim patch34 As New Patch34
            patch34.VerifierPatch()
        End If

        Dim patch35 As New Patch35
        patch35.VerifierPatch()

        Dim patch36 As New Patch36
        patch36.VerifierPatch()

        Dim patch37 As New Patch37
        patch37.VerifierPatch()

        ' Patch43 belongs to this group. It runs before 38 and 39, and before everything in
        ' AppliquerPatches4049.
        Dim patch43 As New Patch43
        patch43.VerifierPatch()

        Dim patch38 As New Patch38
        patch38.VerifierPatch()

        Dim patch39 As New Patch39
        patch39.VerifierPatch()
    End Sub

    ''' <summary>
    ''' Patch43 has already run inside AppliquerPatches3039, so here 42 is followed directly by 44.
    ''' </summary>
    Public Sub AppliquerPatches4049()
        Dim patch40 As New Patch40
        patch40.VerifierPatch()

        Dim patch41 As New Patch41
        patch41.VerifierPatch()

        Dim patch42 As New Patch42
        patch42.VerifierPatch()

        Dim patch44 As New Patch44
        patch44.VerifierPatch()

        Dim patch45 As New Patch45
        patch45.VerifierPatch()

        Dim patch46 As New Patch46
        patch46.VerifierPatch()

        Dim patch47 As New Patch47
        patch47.VerifierPatch()

        Dim patch48 As New Patch48
        patch48.VerifierPatch()

        Dim patch49 As New Patch49
        patch49.VerifierPatch()
    End Sub

    ''' <summary>
    ''' Runs 50 through 59 in strict numeric order, with no conditions.
    ''' </summary>
    Public Sub AppliquerPatches5059()
        Dim patch50 As New Patch50
        patch50.VerifierPatch()

        Dim patch51 As New Patch51
        patch51.VerifierPatch()

        Dim patch52 As New Patch52
        patch52.VerifierPatch()

        Dim patch53 As New Patch53
        patch53.VerifierPatch()

        Dim patch54 As New Patch54
        patch54.VerifierPatch()

        Dim patch55 As New Patch55
        patch55.VerifierPatch()

        Dim patch56 As New Patch56
        patch56.VerifierPatch()

        Dim patch57 As New Patch57
        patch57.VerifierPatch()

        Dim patch58 As New Patch58
        patch58.VerifierPatch()

        Dim patch59 As New Patch59
        patch59.VerifierPatch()
    End Sub

    ''' <summary>
    ''' With VERSION_TEST off, the order is 60, 61, then 63 to 69; with it on, Patch62 runs between
    ''' 61 and 63.
    ''' </summary>
    Public Sub AppliquerPatches6069()
        Dim patch60 As New Patch60
        patch60.VerifierPatch()

        Dim patch61 As New Patch61
        patch61.VerifierPatch()

        If VERSION_TEST Then
            ' Patch62 only runs when VERSION_TEST is set. The patches after it run either way.
            Dim patch62 As New Patch62
            patch62.VerifierPatch()
        End If

        Dim patch63 As New Patch63
        patch63.VerifierPatch()

        Dim patch64 As New Patch64
        patch64.VerifierPatch()

        Dim patch65 As New Patch65
        patch65.VerifierPatch()

        Dim patch66 As New Patch66
        patch66.VerifierPatch()

        Dim patch67 As New Patch67
        patch67.VerifierPatch()

        Dim patch68 As New Patch68
        patch68.VerifierPatch()

        Dim patch69 As New Patch69
        patch69.VerifierPatch()
    End Sub

    ''' <summary>
    ''' This is the last group ApplicationPatches calls, so its patches start only after every
    ''' earlier group has returned.
    ''' </summary>
    Public Sub AppliquerPatches7083()
        Dim patch70 As New Patch70
        patch70.VerifierPatch()

        Dim patch71 As New Patch71
        patch71.VerifierPatch()

        Dim patch72 As New Patch72
        patch72.VerifierPatch()

        Dim patch73 As New Patch73
        patch73.VerifierPatch()

        Dim patch74 As New Patch74
        patch74.VerifierPatch()

        Dim patch75 As New Patch75
        patch75.VerifierPatch()

        Dim patch76 As New Patch76
        patch76.VerifierPatch()

        Dim patch77 As New Patch77
        patch77.VerifierPatch()

        Dim patch80 As New Patch80
        patch80.VerifierPatch()

        Dim patch81 As New Patch81
        patch81.VerifierPatch()

        Dim patch82 As New Patch82
        patch82.VerifierPatch()

        Dim patch83 As New Patch83
        patch83.VerifierPatch()
    End Sub

#End Region

End Module
