' Contract for an application variant: image paths, names, INI file and user folder, numeric
' codes, feature flags and the colour switch. ApplicationSolutionCynobex with its subclasses and
' ApplicationIcownic implement it.
Imports System.Deployment.Application

Public Interface IApplicationJalvelio
    ReadOnly Property GetLogoPath As String
    ReadOnly Property GetBandeauBasPas As String

    ReadOnly Property RenvoiePageVide As IPageVide

    ReadOnly Property Nom_fichier_ini As String

    ReadOnly Property Dossier_utilisateur As String

    ReadOnly Property GetNomIcon As String

    ReadOnly Property Code_application() As Integer

    ReadOnly Property GetIcon As String

    ReadOnly Property Nom_application As String

    ReadOnly Property Logo_application As String

    ReadOnly Property Societe As String

    ReadOnly Property Icownic As Boolean

    ReadOnly Property Lornenia As Boolean

    ReadOnly Property Synchro As Boolean

    ReadOnly Property Code_presentation As Integer

    ReadOnly Property GetIdealSystem As String
    ''' <summary>
    ''' Implementations replace the generic application brush keys with their own brushes.
    ''' </summary>
    Sub ModifierCouleurs()

End Interface
