''' <summary>
''' Supplies the production names of the update archives, date files, images and folder to code that
''' works through ITypeMAJ. TypeMAJTest answers the same questions for the test environment, so
''' callers switch environments by passing the other implementation.
''' </summary>
Public Class TypeMAJProduction
    Implements ITypeMAJ

    Public Function RenvoieNomFichierMAJ() As String Implements ITypeMAJ.RenvoieNomFichierMAJ
        Return "maj_donnees"
    End Function

    Public Function RenvoieNomFichierMAJProd() As String Implements ITypeMAJ.RenvoieNomFichierMAJProd
        ' The archive name depends on GestionInterfaces.ApplicationJalveLio.Icownic, which is read
        ' on every call, so it follows any change to that flag.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then Return "maj_donnees_icownic"
        Return "maj_donnees_sandifeed"

    End Function

    ''' <summary>
    ''' A separate reference date file exists here, while TypeMAJTest reuses its ordinary date file;
    ''' VerifierMAJMondiaux reads this reference name.
    ''' </summary>
    Public Function RenvoieNomFichierDateReference() As String Implements ITypeMAJ.RenvoieNomFichierDateReference
        Return "DATE_MAJ_v2.TXT"
    End Function

    Public Function RenvoieNomFichierDate() As String Implements ITypeMAJ.RenvoieNomFichierDate
        Return "DATE_MAJ.TXT"
    End Function

    Public Function RenvoieNomDossier() As String Implements ITypeMAJ.RenvoieNomDossier
        Return "Fichiers_maj"
    End Function

    Public Function RenvoieNomFichierMAJTech() As String Implements ITypeMAJ.RenvoieNomFichierMAJTech
        Return "maj_techniciens"
    End Function

    Public Function RenvoieNomFichierDateTech() As String Implements ITypeMAJ.RenvoieNomFichierDateTech
        Return "DATE_MAJ_TECH.TXT"
    End Function

    Public Function RenvoieNomImagesMAJ() As String Implements ITypeMAJ.RenvoieNomImagesMAJ
        Return "maj_donnees_images"
    End Function

    Public Function RenvoieNomImagesDate() As String Implements ITypeMAJ.RenvoieNomImagesDate
        Return "DATE_MAJ_IMAGES.TXT"
    End Function
End Class
