' Supplies the country-level settings for the update-preparation steps inherited from
' PreparationMaj. File and archive names come from the ITypeMAJ passed in, and an Icownic marker
' is added when that application mode is set. The folder and the destination name are both built
' from the country name looked up for CODE_PAYS_BASE. After an update, the ParamPays row for that
' country gets the current time as its update date.
Imports System.Data.Linq.SqlClient
Imports System.Data.SqlClient

Public Class PrepareMajNational
    Inherits PreparationMaj

    Public Overrides Function RenvoieCodeTable() As Integer
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Return 2
    End Function

    Public Overrides Function GetNomArchive(ByVal typeMAJ As ITypeMAJ) As String
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim nom As String
        nom = typeMAJ.RenvoieNomFichierMAJ()
        ' For example, an update file name "X" becomes "X_icownic" in Icownic mode.
        If (GestionInterfaces.ApplicationJalveLio.Icownic) Then nom &= "_icownic"
        Return nom
    End Function

    Public Overrides Function GetChemin() As String
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim nom As String
        ' The folder is the name returned for country CODE_PAYS_BASE, followed by a trailing "/".
        nom = GestionDonnees.RenvoieNom(CODE_PAYS_BASE, "PAYS", "", "", "", False, True, True, "")
        Return nom & "/"
    End Function

    Public Overrides Function GetNomArchiveDestination(ByVal typeMaj As ITypeMAJ) As String
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim nom As String
        nom = GestionDonnees.RenvoieNom(CODE_PAYS_BASE, "PAYS", "", "", "", False, True, True, "")
        ' The country name is appended directly with no separator, so "MAJ" with country name
        ' "FRANCE" gives "MAJFRANCE".
        Return typeMaj.RenvoieNomFichierMAJ() & nom
    End Function

    Public Overrides Function GetNomFichierMAJ(ByVal typeMAJ As ITypeMAJ) As String
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim nom As String
        nom = typeMAJ.RenvoieNomFichierDate()
        ' Replace compares case-sensitively by default, so only an upper-case ".TXT" is rewritten:
        ' "A.TXT" becomes "A_ICOWNIC.TXT", while "A.txt" stays as it is.
        If (GestionInterfaces.ApplicationJalveLio.Icownic) Then nom = Replace(nom, ".TXT", "_ICOWNIC.TXT")
        Return nom
    End Function

    ''' <summary>
    ''' sauvegarde la date de maj de donnée pays
    ''' </summary>
    Public Overrides Sub SauvegarderEtatMaj()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            ' SingleOrDefault throws if more than one row has this country code; the Catch below
            ' reports that error.
            Dim par = (From ParamPays In db.ParamPays Where ParamPays.Code_pays = CODE_PAYS_BASE).SingleOrDefault
            If ( _
            Not IsNothing(par) _
            ) Then
                ' Now is local machine time.
                par.Date_maj_pays_txt = Now
            Else
                'insertion
                Dim par2 As New ParamPays
                par2.Code_pays = CODE_PAYS_BASE
                par2.Date_maj_pays_txt = Now
                db.ParamPays.InsertOnSubmit(par2)
            End If
            ' One SubmitChanges commits either the update or the insert.
            db.SubmitChanges()
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

End Class
