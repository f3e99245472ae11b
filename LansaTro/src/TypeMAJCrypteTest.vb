''' <summary>
''' Test counterpart of TypeMAJCrypteProduction. The data, image, date and folder names carry a
''' "test" marker, while the technician archive and date file keep the production names. The
''' reference date name is the date file name itself, so both methods give "DATE_MAJ_C_TEST.TXT".
''' </summary>
Public Class TypeMAJCrypteTest
    Implements ITypeMAJ

    Public Function RenvoieNomFichierMAJ() As String Implements ITypeMAJ.RenvoieNomFichierMAJ
        Return "maj_c_donnees_test"
    End Function

    Public Function RenvoieNomFichierMAJProd() As String Implements ITypeMAJ.RenvoieNomFichierMAJProd
        Dim nom As String
        ' For Lornenia this gives "maj_c_donnees_test_lornenia", and otherwise
        ' "maj_c_donnees_test_sandifeed".
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            nom = "maj_c_donnees_test_lornenia"
        Else
            nom = "maj_c_donnees_test_sandifeed"
        End If
        Return nom
    End Function

    Public Function RenvoieNomFichierDateReference() As String Implements ITypeMAJ.RenvoieNomFichierDateReference
        Return RenvoieNomFichierDate()
    End Function

    Public Function RenvoieNomFichierDate() As String Implements ITypeMAJ.RenvoieNomFichierDate
        Return "DATE_MAJ_C_TEST.TXT"
    End Function

    Public Function RenvoieNomDossier() As String Implements ITypeMAJ.RenvoieNomDossier
        Return "Fichiers_maj_test"
    End Function

    Public Function RenvoieNomFichierMAJTech() As String Implements ITypeMAJ.RenvoieNomFichierMAJTech
        Return "maj_c_techniciens"
    End Function

    Public Function RenvoieNomFichierDateTech() As String Implements ITypeMAJ.RenvoieNomFichierDateTech
        Return "DATE_MAJ_C_TECH.TXT"
    End Function

    Public Function DonneesChiffrees() As Boolean
        Return True
    End Function

    Public Function RenvoieNomImagesMAJ() As String Implements ITypeMAJ.RenvoieNomImagesMAJ
        Return "maj_donnees_images_test"
    End Function

    Public Function RenvoieNomImagesDate() As String Implements ITypeMAJ.RenvoieNomImagesDate
        Return "DATE_MAJ_IMAGES_TEST.TXT"
    End Function
End Class
