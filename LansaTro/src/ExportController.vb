''' <summary>
''' Classe permettant de gérer le controlleur lors de l'export des produits VENANT GALDEREX
''' </summary>
''' <remarks></remarks>
Public Class ExportController

    Private _typeExport As TypeExport
    Public Property TypeExport As TypeExport
        Get
            Return Me._typeExport
        End Get
        Set(value As TypeExport)
            Me._typeExport = value
        End Set
    End Property

    ''' <summary>
    ''' Any TypeExport other than Galderex gets the LIBRA wording, here and in the two functions below.
    ''' </summary>
    Friend Function RenvoieMessageDemandeMAJ() As String
        If _typeExport = TypeExport.Galderex Then
            Return GestionTraduction.Traduire("Voulez-vous exécuter la mise à jour depuis GALDEREX ?")
        Else
            Return GestionTraduction.Traduire("Voulez-vous exécuter la mise à jour depuis LIBRA ?")
        End If
    End Function

    ''' <summary>
    ''' The translated text is returned typed as Object, so callers get no String type check.
    ''' </summary>
    Friend Function RenvoieMessageConfirmationSuppression() As Object
        If _typeExport = TypeExport.Galderex Then
            Return GestionTraduction.Traduire("Etes-vous sûr de vouloir supprimer ce fichier provenant de GALDEREX ?")
        Else
            Return GestionTraduction.Traduire("Etes-vous sûr de vouloir supprimer ce fichier provenant de LIBRA ?")
        End If
    End Function

    ''' <summary>
    ''' Text for the page header, chosen the same way between GALDEREX and LIBRA.
    ''' </summary>
    Friend Function RenvioeEntetePage() As String
        If _typeExport = TypeExport.Galderex Then
            Return GestionTraduction.Traduire("Récupération de formules venant de GALDEREX")
        Else
            Return GestionTraduction.Traduire("Récupération de formules venant de LIBRA")
        End If
    End Function
End Class
