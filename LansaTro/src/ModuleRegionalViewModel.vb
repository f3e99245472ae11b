' Decides whether each regional module is enabled for the current user, and passes list and
' element queries straight through to ModuleRegionalRepository. Most module checks go through
' EstModuleActive. It combines role shortcuts with a regional row and an optional technician row
' for the module code. Evremex has its own chain: the publication flag, then the regional row, the
' technician row, the workshop and finally LISTE_MODULES. Two builders turn the flat module list
' into IModuleRegionalElement lists; the region version nests child modules under their parents.
' In the Evremex checks, an exception is logged and reported and the result becomes False.
Imports System.Reflection

Public Class ModuleRegionalViewModel

    Shared Function GetListeElements() As List(Of ModuleRegional)
        Return ModuleRegionalRepository.GetListeElements()
    End Function


    ''' <summary>
    ''' Logs its own name, then returns the repository's rows for the given region unchanged.
    ''' </summary>
    Shared Function GetListeElementsByCodeRegion(ByVal codeRegion As Integer) As List(Of ModuleRegionalRegion)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Return ModuleRegionalRepository.GetListeElementsByCodeRegion(codeRegion)
    End Function

    ''' <summary>
    ''' Vérifie si le module Evremex doit être disponible
    ''' - global
    ''' - régional
    ''' - technicien (ux)
    ''' </summary>
    ''' <param name="atelier"></param>
    ''' <returns></returns>
    Shared Function EstEvreMexActive(Optional ByVal atelier As Atelier = Nothing) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' The publication flag is tested before the try block, so with it off no repository read
        ' or inner logging happens.
        If PUBLICATION_CDC_EVREMEX = False Then
            Return False
        End If

        ' Any exception raised by the nested checks is caught below and turned into False, so a
        ' failing read hides Evremex instead of reaching the caller.
        Try
            If EstEvreMexRegionalActive() = False Then
                Return False
            End If

            If EstEvreMexTechnicienActive() = False Then
                Return False
            End If

            ' A call without a workshop applies no workshop filter. A workshop that has Evremex
            ' off always gives False, whatever the regional and technician settings say.
            If IsNothing(atelier) OrElse atelier.Evremex Then
                ' Even with every setting on, True still needs LISTE_MODULES to be loaded and to
                ' contain code 1; a Nothing list gives False.
                If IsNothing(LISTE_MODULES) = False AndAlso LISTE_MODULES.Contains(1) Then
                    Return True
                Else
                    Return False
                End If
            Else Return False
            End If

        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Le test porte sur la date de l'application 
    ''' -- date d'application 'vide'
    ''' -- 'Activé'
    ''' -- date d'application &lt; date système
    ''' </summary>
    ''' <returns></returns>
    Shared Function EstEvreMexRegionalActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            ' A missing regional row for code 1 means no regional restriction, so Evremex counts
            ' as active; EstModuleActive treats a missing row the opposite way.
            Dim regional = ModuleRegionalRepository.GetListeElementByCode(1)
            If IsNothing(regional) Then
                Return True
            Else
                ' Unlike EstModuleActive, this compares the full timestamp with the current time,
                ' not just the day. Example: an application date of today 12:00, checked at 10:00,
                ' gives False here, while EstModuleActive accepts it because both sides reduce to
                ' today.
                If regional.Inactif = False AndAlso
                     (IsNothing(regional.Date_application) OrElse regional.Date_application < DateTime.Now) Then

                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Le test porte sur la date de l'application 
    ''' -- date d'application 'vide'
    ''' -- 'Activé'
    ''' -- date d'application &lt; date système
    ''' </summary>
    ''' <returns></returns>
    Shared Function EstEvreMexTechnicienActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            Dim technicien = ModuleRegionalRepository.GetListeElementTechnicienByCode(1)
            ' Inactif can be Nothing on a technician row; both a missing row and an unset flag
            ' leave the module enabled.
            If IsNothing(technicien) OrElse IsNothing(technicien.Inactif) Then
                Return True
            Else
                ' Same timestamp comparison as the regional check, so a date later today still
                ' disables the module until that time passes.
                If technicien.Inactif = False AndAlso
                     (IsNothing(technicien.Date_application) OrElse technicien.Date_application < DateTime.Now) Then

                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)

            Return False
        End Try
    End Function

    Shared Function EstGestionProduitsActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Return EstModuleActive(3)
    End Function

    Shared Function EstGestionRationsActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Return EstModuleActive(4)
    End Function

    Shared Function EstGestionMineralCarteActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Code 5 is checked only when the optimisation publication flag is on; otherwise the
        ' repository is never queried.
        If PUBLICATION_CDC_OPTIMISATION.Disponible = False Then
            Return False
        Else
            Return EstModuleActive(5)
        End If
    End Function

    Shared Function EstGestionMineralCarteOptimisationActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Return PUBLICATION_CDC_OPTIMISATION.Disponible AndAlso
             EstModuleActive(7)
    End Function

    Shared Function EstGestionMineralCarteEmpilementActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Return PUBLICATION_CDC_OPTIMISATION.Disponible AndAlso
             EstModuleActive(8)
    End Function

    Shared Function EstGestionMineralCarteOptimisationParRationActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Together with the next function, this splits code 7 by code 4. When the flag is on and 7
        ' is active, exactly one of the two returns True, depending on whether 4 is active.
        Return PUBLICATION_CDC_OPTIMISATION.Disponible AndAlso
             EstModuleActive(4) AndAlso EstModuleActive(7)
    End Function

    Shared Function EstGestionMineralCarteOptimisationHorsRationActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Return PUBLICATION_CDC_OPTIMISATION.Disponible AndAlso
             EstModuleActive(7) AndAlso Not EstModuleActive(4)
    End Function

    Shared Function EstGestionEleveursActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Return EstModuleActive(2)
    End Function

    Shared Function EstGestionEvremexActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Unlike EstEvreMexActive, this only runs the generic check for code 1, without the
        ' publication flag, workshop or LISTE_MODULES tests.
        Return EstModuleActive(1)
    End Function

    ''' <summary>
    ''' The order matters: role shortcuts come first, then the regional row decides, and the
    ''' technician row can only narrow a module the regional row already allows.
    ''' </summary>
    Private Shared Function EstModuleActive(ByVal codeModule As Integer) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        'la classe des actions réservées aux commerciaux n'a pas de code de module régional, donc cette fonction retournera True
        If GestionInterfaces.ApplicationJalveLio.Icownic = False Then
            Return True

            '*************************
            ' Modules global
            '*************************
        ElseIf DEVELOPPEUR = False And GestionInterfaces.AdministrateurAppli Then
            ' Application administrators get every module, unless DEVELOPPEUR is set; then they go
            ' through the same regional and technician checks as everyone else.
            Return True
        End If

        '*************************
        ' Modules technicien
        '*************************

        Dim technicien = ModuleRegionalRepository.GetListeElementTechnicienByCode(codeModule)
        ' The technician row is read above, before the regional checks, even when those checks
        ' then return early.
        Dim dateApplicationRegionalPassee As Boolean = False

        '*************************
        ' Modules régional
        '*************************

        Dim element = ModuleRegionalRepository.GetListeElementByCode(codeModule)

        ' A module with no regional row is disabled here, whatever the technician row says.
        If IsNothing(element) Then Return False
        If element.Inactif = True Then Return False

        ' The regional date is compared by calendar day. Example: an application date of tomorrow
        ' returns False, while today at any hour lets the check continue.
        If IsNothing(element.Date_application) Then : dateApplicationRegionalPassee = True
        ElseIf element.Date_application.Value.Date <= DateTime.Now.Date Then : dateApplicationRegionalPassee = True
        Else : Return False
        End If

        If dateApplicationRegionalPassee Then

            ' The technician row is optional. When present, Inactif True disables the module, and
            ' a future Date_application, compared with the time of day, also disables it.
            If IsNothing(technicien) = False Then
                If technicien.Inactif = True Then Return False

                If IsNothing(technicien.Date_application) OrElse technicien.Date_application < DateTime.Now Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Keeps only top-level modules, those with no parent code, each wrapped with a fresh Etat;
    ''' child modules are dropped. GetElementByCode is called once per kept module.
    ''' </summary>
    Friend Shared Function GetListeElementsToTechnicien() As List(Of IModuleRegionalElement)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Dim listeElementsRegionalCascade = ModuleRegionalRepository.GetListeElements()
        Dim listeElementsRegionalCascadeGeneric As New List(Of IModuleRegionalElement)

        For Each element In listeElementsRegionalCascade

            If IsNothing(element.Code_module_regional_parent) Then
                Dim elementTechnicien As New ModuleRegionalTechnicien With {
                                    .Code_module_regional = element.Code_module_regional,
                                    .ModuleRegionalX = ModuleRegionalRepository.GetElementByCode(element.Code_module_regional),
                                    .Etat = New Etat}

            listeElementsRegionalCascadeGeneric.Add(elementTechnicien)
            End If
        Next

        Return listeElementsRegionalCascadeGeneric
    End Function

    ''' <summary>
    ''' Works in two passes over the same repository list. The first collects top-level modules. The
    ''' second attaches each child to every top-level element with a matching code, but only while
    ''' the optimisation publication flag is on.
    ''' </summary>
    Friend Shared Function GetListeElementsToRegion() As List(Of IModuleRegionalElement)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Dim listeElementsRegionalCascade = ModuleRegionalRepository.GetListeElements()
        Dim listeElementsRegionalCascadeGeneric As New List(Of IModuleRegionalElement)

        For Each element In listeElementsRegionalCascade

            If IsNothing(element.Code_module_regional_parent) Then
                Dim elementRegional As New ModuleRegionalRegion With {
                                    .Code_module_regional = element.Code_module_regional,
                                    .ModuleRegionalX = ModuleRegionalRepository.GetElementByCode(element.Code_module_regional),
                                    .Etat = New Etat}

                listeElementsRegionalCascadeGeneric.Add(elementRegional)
            End If
        Next


        For Each element In listeElementsRegionalCascade

            If IsNothing(element.Code_module_regional_parent) = False AndAlso PUBLICATION_CDC_OPTIMISATION.Disponible Then
                Dim elementRegional As New ModuleRegionalRegion With {
                                    .Code_module_regional = element.Code_module_regional,
                                    .ModuleRegionalX = ModuleRegionalRepository.GetElementByCode(element.Code_module_regional),
                                    .Etat = New Etat}

                ' Only top-level elements are searched, so a child whose parent is itself a child
                ' matches nothing and is left out; the tree is one level deep.
                For Each elementGeneric In listeElementsRegionalCascadeGeneric
                    If elementGeneric.Code_module_regional = element.Code_module_regional_parent Then
                        ' Children is created only when a first child arrives, so parents without
                        ' children keep Children as Nothing.
                        If IsNothing(elementGeneric.Children) Then elementGeneric.Children = New List(Of IModuleRegionalElement)
                        elementGeneric.Children.Add(elementRegional)
                    End If
                Next
            End If
        Next

        Return listeElementsRegionalCascadeGeneric
    End Function

    Friend Shared Function GetListeElementsByCodeTechnicien(codeTechnicien As Integer,
                                                            Optional technicienOnly As Boolean = False _
                                                            ) As List(Of ModuleRegionalTechnicien)
        ' technicienOnly is forwarded unchanged; its filtering happens in the repository.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        '/!\ ne pas mettre de annule sur cette requete !
        Return ModuleRegionalRepository.GetListeElementsByTechnicien(codeTechnicien, technicienOnly)
    End Function

    Friend Shared Function GetElementByCode(code_module_regional As Integer) As ModuleRegional
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Return ModuleRegionalRepository.GetElementByCode(code_module_regional)
    End Function

    ''' <summary>
    ''' Returns the module codes the repository finds for the given presentation codes, without
    ''' further filtering here.
    ''' </summary>
    Friend Shared Function GetListeModulesDispoByPresentations(listePresentations As List(Of Integer)) As List(Of Integer)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Return ModuleRegionalRepository.GetListeModulesByListePresentation(listePresentations)
    End Function
    Shared Function EstCarbonometreActive() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Uses the enum member as the module code, and the same role, regional and technician
        ' checks as the other module functions.
        Return EstModuleActive(EnumsApplication.CodesModulesRegionaux.Carbonometre)
    End Function

End Class
