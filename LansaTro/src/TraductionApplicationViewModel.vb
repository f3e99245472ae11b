' Builds, once at construction, the list of ApplicationJALVELIO entries the current user may
' choose from, then preselects the entry matching GestionInterfaces.ApplicationJalveLio. The list
' comes from the technician's own application code, from presentation codes, or from the whole
' repository, depending on the DEVELOPPEUR and ADMINISTRATEUR flags. Setters notify the base class
' only when IsEquals reports a new value.
Imports System.Reflection

Public Class TraductionApplicationViewModel
    Inherits MyBaseViewModel

#Region "Variables"
    Private _listeSolutions As List(Of ApplicationJALVELIO)
    Private _solutionSelectionne As ApplicationJALVELIO
    Private _ChoixSolutionDisponible As Boolean
#End Region

#Region "Propriétés"
    Public Property ListeSolutions As List(Of ApplicationJALVELIO)
        Get
            Return _listeSolutions
        End Get
        Set(value As List(Of ApplicationJALVELIO))
            ' The IsEquals guard stops a repeated assignment of the same list from raising a
            ' change notification.
            If Not IsEquals(_listeSolutions, value) Then
                _listeSolutions = value
                OnPropertyChanged(MethodBase.GetCurrentMethod)
            End If
        End Set
    End Property

    Public Property SolutionSelectionne As ApplicationJALVELIO
        Get
            Return _solutionSelectionne
        End Get
        Set(value As ApplicationJALVELIO)
            If Not IsEquals(_solutionSelectionne, value) Then
                _solutionSelectionne = value
                OnPropertyChanged(MethodBase.GetCurrentMethod)
            End If
        End Set
    End Property

    Public ReadOnly Property ChoixSolutionDisponible As Boolean
        Get
            ' True only with two or more solutions, because a single entry leaves nothing to
            ' choose; it reads the field, which the constructor fills.
            If _listeSolutions.Count > 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

#End Region

    Public Sub New()
        ChargerListeSolutions()


    End Sub
#Region "Fonctions privées"

    Private Sub ChargerListeSolutions()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        'le chargement de la liste se fait en fonction du header, ou alors de la région de base
        If Not DEVELOPPEUR And Not ADMINISTRATEUR Then
            Dim lTechnicien As Technicien
            Dim lListeCodesPresentations As List(Of Integer)
            Dim lListeCodesApplicationsJALVELIO As List(Of Integer)
            lTechnicien = TechnicienRepository.GetElementByCode(CStr(CODE_TECHNICIEN_INI))
            ' A technician with a non-zero Code_application_jalvelio is limited to exactly that
            ' application; zero or an unknown technician falls back to presentation codes.
            If Not IsNothing(lTechnicien) AndAlso lTechnicien.Code_application_jalvelio <> 0 Then
                lListeCodesApplicationsJALVELIO = New List(Of Integer)
                lListeCodesApplicationsJALVELIO.Add(lTechnicien.Code_application_jalvelio)
            Else
                lListeCodesPresentations = (From source In TechnicienRepository.GetListePresentationsByTechnicien(CODE_TECHNICIEN_INI) Select source.Code_presentation).ToList
                ' If no presentations are linked to the technician, the base region's
                ' presentations are used instead.
                If lListeCodesPresentations.Count = 0 Then
                    lListeCodesPresentations = (From source In RegionRepository.GetListePresentationsByRegion(CODE_REGION_BASE) Select source.Code_presentation).ToList
                End If


                lListeCodesApplicationsJALVELIO = ApplicationJalvelioRepository.GetListeElementsByPresentation(lListeCodesPresentations)
            End If

            _listeSolutions = New List(Of ApplicationJALVELIO)
            ' Each code is resolved by its own GetElementByCode call, keeping the order of the
            ' code list.
            For Each lCodeApplication As Integer In lListeCodesApplicationsJALVELIO
                _listeSolutions.Add(ApplicationJalvelioRepository.GetElementByCode(lCodeApplication))
            Next
        Else
            _listeSolutions = ApplicationJalvelioRepository.GetListeAllElements
        End If

        ' Matches are assigned in turn, so with duplicate codes the last one wins; with no match
        ' SolutionSelectionne stays Nothing.
        For Each lApplication As ApplicationJALVELIO In _listeSolutions
            If lApplication.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application Then
                SolutionSelectionne = lApplication
            End If
        Next
    End Sub

#End Region

End Class
