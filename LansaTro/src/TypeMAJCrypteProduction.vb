''' <summary>
''' Production names for encrypted updates. Only the data archive name depends on the Lornenia
''' edition; the technician and image names are the same for every edition.
''' </summary>
Public Class TypeMAJCrypteProduction
    Implements ITypeMAJ

    Public Function RenvoieNomFichierMAJ() As String Implements ITypeMAJ.RenvoieNomFichierMAJ
        Return "maj_c_donnees"
    End Function

    ''' <summary>
    ''' Unlike RenvoieNomFichierMAJ, this name depends on the edition. It gives
    ''' "maj_c_donnees_lornenia" for Lornenia and "maj_c_donnees_sandifeed" otherwise.
    ''' </summary>
    Public Function RenvoieNomFichierMAJProd() As String Implements ITypeMAJ.RenvoieNomFichierMAJProd
        Dim nom As String
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            nom = "maj_c_donnees_lornenia"
        Else
            nom = "maj_c_donnees_sandifeed"
        End If
        Return nom
    End Function

    ''' <summary>
    ''' In production, the reference date file differs from the date file. The test class returns
    ''' the same name for both.
    ''' </summary>
    Public Function RenvoieNomFichierDateReference() As String Implements ITypeMAJ.RenvoieNomFichierDateReference
        Return "DATE_MAJ_C_v2.TXT"
    End Function

    Public Function RenvoieNomFichierDate() As String Implements ITypeMAJ.RenvoieNomFichierDate
        Return "DATE_MAJ_C.TXT"
    End Function

    Public Function RenvoieNomDossier() As String Implements ITypeMAJ.RenvoieNomDossier
        Return "Fichiers_maj"
    End Function

    Public Function RenvoieNomFichierMAJTech() As String Implements ITypeMAJ.RenvoieNomFichierMAJTech
        Return "maj_c_techniciens"
    End Function

    Public Function RenvoieNomFichierDateTech() As String Implements ITypeMAJ.RenvoieNomFichierDateTech
        Return "DATE_MAJ_C_TECH.TXT"
    End Function

    ''' <summary>
    ''' DonneesChiffrees has no Implements clause, so it is reachable only through this class type,
    ''' not through ITypeMAJ.
    ''' </summary>
    Public Function DonneesChiffrees() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' VerifierMAJImagesRegionaux appends "_lornenia" to this name for the Lornenia edition.
    ''' </summary>
    Public Function RenvoieNomImagesMAJ() As String Implements ITypeMAJ.RenvoieNomImagesMAJ
        Return "maj_donnees_images"
    End Function

    Public Function RenvoieNomImagesDate() As String Implements ITypeMAJ.RenvoieNomImagesDate
        Return "DATE_MAJ_IMAGES.TXT"
    End Function
End Class
