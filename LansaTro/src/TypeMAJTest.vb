''' <summary>
''' Test counterpart of TypeMAJProduction. It gives the same ITypeMAJ names with test suffixes and a
''' separate Fichiers_maj_test folder, so test and production data and date files have distinct
''' names.
''' </summary>
Public Class TypeMAJTest
    Implements ITypeMAJ

    Public Function RenvoieNomFichierMAJ() As String Implements ITypeMAJ.RenvoieNomFichierMAJ
        Return "maj_donnees_test"

    End Function

    Public Function RenvoieNomFichierMAJProd() As String Implements ITypeMAJ.RenvoieNomFichierMAJProd
        ' Same flag test as production, giving a test-suffixed archive name for each case.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            Return "maj_donnees_test_icownic"
        End If

        Return "maj_donnees_test_sandifeed"
    End Function

    Public Function RenvoieNomFichierDateReference() As String Implements ITypeMAJ.RenvoieNomFichierDateReference
        ' Delegates to RenvoieNomFichierDate, so in test the reference and ordinary date file are
        ' one file. VerifierMAJMondiaux and VerifierMAJNationaux therefore start from the same
        ' name here.
        Return Me.RenvoieNomFichierDate()
    End Function

    Public Function RenvoieNomFichierDate() As String Implements ITypeMAJ.RenvoieNomFichierDate
        Return "DATE_MAJ_TEST.TXT"
    End Function

    Public Function RenvoieNomDossier() As String Implements ITypeMAJ.RenvoieNomDossier
        Return "Fichiers_maj_test"
    End Function

    Public Function RenvoieNomFichierMAJTech() As String Implements ITypeMAJ.RenvoieNomFichierMAJTech
        ' Technician names are identical to production, so both environments share the technician
        ' update and date files.
        Return "maj_techniciens"
    End Function

    Public Function RenvoieNomFichierDateTech() As String Implements ITypeMAJ.RenvoieNomFichierDateTech
        Return "DATE_MAJ_TECH.TXT"

    End Function

    Public Function RenvoieNomImagesMAJ() As String Implements ITypeMAJ.RenvoieNomImagesMAJ
        Return "maj_donnees_images_test"
    End Function

    Public Function RenvoieNomImagesDate() As String Implements ITypeMAJ.RenvoieNomImagesDate
        Return "DATE_MAJ_IMAGES_TEST.TXT"
    End Function
End Class
