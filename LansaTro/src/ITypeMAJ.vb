''' <summary>
''' Interfac à implémenter pour renvoyer le nom du fichier de mise à jour et le nom du dossier
''' </summary>
Public Interface ITypeMAJ

    ''' <summary>
    ''' Production, reference and technical variants each have their own update file name and date
    ''' file name.
    ''' </summary>
    Function RenvoieNomFichierMAJ() As String
    Function RenvoieNomFichierMAJProd() As String
    Function RenvoieNomFichierDateReference() As String
    Function RenvoieNomFichierDate() As String
    Function RenvoieNomDossier() As String
    Function RenvoieNomFichierMAJTech() As String
    Function RenvoieNomFichierDateTech() As String
    Function RenvoieNomImagesMAJ() As String
    Function RenvoieNomImagesDate() As String
End Interface
