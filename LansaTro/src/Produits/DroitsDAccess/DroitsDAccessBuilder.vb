' Builds the current user's rights by starting from DroitsUtilisateur and wrapping it once for
' each role flag that is set, in the order regional, national, administrator. The last wrapper
' applied is the outermost one returned. With no flag set, the bare DroitsUtilisateur is returned.
Imports LansaTro.EnumsApplication

Namespace Produits.DroitsDAccess
Public Class DroitsDAccessBuilder
    Sub New()
    End Sub

    Public Function RenvoieDroitsDAccess() As IDroitsAccess
        ' Construction de l'objet "DroitsAccess" selon les rôles applicables
        Dim bv_IDroitsAccess_S As IDroitsAccess

        bv_IDroitsAccess_S = New DroitsUtilisateur
        ' Encapsulations ascendantes
        If EST_RESPONSABLE_REGION Then
            bv_IDroitsAccess_S = New DroitsResponsableRegional(bv_IDroitsAccess_S)
        End If

        If EST_RESPONSABLE_NATION Then
            bv_IDroitsAccess_S = New DroitsResponsableNational(bv_IDroitsAccess_S)
        End If


        If ADMINISTRATEUR Then
            bv_IDroitsAccess_S = New DroitsAdministrateur(bv_IDroitsAccess_S)
        End If

        Return bv_IDroitsAccess_S

    End Function

End Class
End Namespace
