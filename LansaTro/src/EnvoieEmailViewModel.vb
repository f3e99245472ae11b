''' <summary>
''' Raises the Fermer and Valider events from FermerForm and ValiderForm for whatever view
''' subscribes, exposes NomFichier as a plain settable value, and builds Entete from one of two
''' translated headings chosen by GestionInterfaces.ApplicationJalveLio.Icownic.
''' </summary>
Public Class EnvoieEmailViewModel

    Public Event Valider()
    Public Event Fermer()

    Public ReadOnly Property Entete As String
        Get
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                Return GestionTraduction.TraduireIcownic("Envoyer un minéral via options par mail")
            Else
                Return GestionTraduction.TraduireSandifeed("Envoyer un fichier EvreMex par mail")
            End If

        End Get
    End Property

    Public Sub FermerForm()
        RaiseEvent Fermer()
    End Sub

    Public Sub ValiderForm()
        RaiseEvent Valider()
    End Sub

    Public Property NomFichier As String

End Class
