' Cynobex-family variant whose logo and lower banner come from image files named after
' LOGO_SOCIETE in the REP_INI folder, not from fixed application images. Each path getter probes
' the disk on every read and returns an empty string when no file is found. GetIdealSystem returns
' an empty string unconditionally.
Imports System.IO

Public Class ApplicationLogo
    Inherits ApplicationSolutionCynobex

    Public Overrides ReadOnly Property GetLogoPath As String
        Get
            ' Tries the extensions in the order JPG, BMP, PNG, since Dir returns an empty string
            ' when nothing matches. If both X.JPG and X.PNG exist the JPG path wins, and with none
            ' of the three the caller gets an empty string.
            If Dir(REP_INI & "\" & LOGO_SOCIETE & ".JPG") <> "" Then
                Return REP_INI & "\" & LOGO_SOCIETE & ".JPG"
            Else
                If Dir(REP_INI & "\" & LOGO_SOCIETE & ".BMP") <> "" Then
                    Return REP_INI & "\" & LOGO_SOCIETE & ".BMP"
                Else
                    If Dir(REP_INI & "\" & LOGO_SOCIETE & ".PNG") <> "" Then
                        Return REP_INI & "\" & LOGO_SOCIETE & ".PNG"
                    Else
                        Return ""
                    End If
                End If
            End If

        End Get
    End Property

    Public Overrides ReadOnly Property GetBandeauBasPas As String
        Get
            ' Same order of preference using File.Exists and a forward slash: jpg first, then png,
            ' else an empty string.
            If IO.File.Exists(REP_INI & "/" & LOGO_SOCIETE & "_bandeau.jpg") Then
                Return REP_INI & "/" & LOGO_SOCIETE & "_bandeau.jpg"
            ElseIf IO.File.Exists(REP_INI & "/" & LOGO_SOCIETE & "_bandeau.png") Then
                Return REP_INI & "/" & LOGO_SOCIETE & "_bandeau.png"
            Else
                Return ""
            End If

        End Get
    End Property

    Public Overrides ReadOnly Property GetIdealSystem As String
        Get
            Return ""
        End Get
    End Property


    Public Overrides ReadOnly Property Nom_application As String
        Get
            Return "Sandifeed"
        End Get
    End Property

    Public Overrides ReadOnly Property Societe As String
        Get
            Return "SANDIFEED"
        End Get
    End Property

    Public Overrides ReadOnly Property Logo_application As String
        Get
            Return "SANDIFEED"
        End Get
    End Property

    Public Overrides ReadOnly Property Code_presentation As Integer
        Get
            Return 1
        End Get
    End Property
End Class
