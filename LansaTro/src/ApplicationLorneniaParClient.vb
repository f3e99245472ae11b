''' <summary>
''' Lornenia edition set up at run time from either a presentation code or a company name.
''' </summary>
Public Class ApplicationLorneniaParClient
    Inherits ApplicationSolutionLornenia

    Private _codeClient As Integer = 0
    Private _codePresentation As Integer = 0
    Private _societe As String = ""

    Public Sub New(codePresentation As Integer)
        MyBase.New()
        _codePresentation = codePresentation
        InitProprietesPresentation()
    End Sub

    Public Sub New(nomSociete As String)
        MyBase.New()
        _societe = nomSociete
        InitProprietesPresentation()
    End Sub

    Public Overrides ReadOnly Property Societe As String
        Get
            Return _societe
        End Get
    End Property

    Public Overrides ReadOnly Property Logo_application As String
        Get
            Return _societe
        End Get
    End Property

    Public Overrides ReadOnly Property Code_presentation As Integer
        Get
            Return _codePresentation
        End Get
    End Property


    ''' <summary>
    ''' From a name, the code is taken from the matching presentation and stays 0 when none matches.
    ''' From a code, the name is taken from the matching presentation and stays "" when none matches.
    ''' </summary>
    Private Sub InitProprietesPresentation()
        If _societe = "" AndAlso _codePresentation <> 0 Then
            Dim presentation = PresentationRepository.GetElementByCode(_codePresentation)
            If Not IsNothing(presentation) Then
                _societe = presentation.Nom
            End If
        ElseIf _codePresentation = 0 And _societe <> "" Then
            Dim presentation = PresentationRepository.GetElementBySociete(_societe)
            If Not IsNothing(presentation) Then
                _codePresentation = presentation.Code_presentation
            End If
        End If
    End Sub
End Class
