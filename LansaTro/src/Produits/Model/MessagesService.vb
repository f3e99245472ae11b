' Turns a validation result code into a translated message, shown through the given messenger, and
' returns a result code to the caller. Plain errors are shown and returned unchanged, so the
' caller still sees the failure. The missing-minimum-incorporation case instead asks a yes/no
' question and returns Reponse.Ok on Yes, so the caller can carry on.
Imports Microsoft.VisualBasic.MsgBoxResult
Imports LansaTro.Services.Messenger

Namespace Produits.Model
   Public Class MessagesService

      Public Shared Function AfficherMessageErreur(typeErreur As Reponse, messenger As IMessenger) As Reponse
         Select Case typeErreur
            Case Reponse.ErreurEleveurVide
               messenger.AfficherMessage(GestionTraduction.Traduire("Vous devez sélectionner l'éleveur !"))
            Case Reponse.ErreurNomPasUnique
               messenger.AfficherMessage(GestionTraduction.Traduire("Ce nom est déjà pris!"))
            Case Reponse.ErreurMSNeRespectPasDesBornes
               ' The bound text is appended after translation, so the range always stays
               ' untranslated.
               messenger.AfficherMessage(GestionTraduction.Traduire("La valeur MS ne respecte pas les bornes") + " (0 - 100)")
            Case Reponse.ErreurMSNull
               messenger.AfficherMessage(GestionTraduction.Traduire("Attention, vous devez renseigner une valeur MS non nulle !"))
            Case Reponse.ErreurNomVide
               messenger.AfficherMessage(GestionTraduction.Traduire("Vous devez saisir un nom de produit correct !"))
            Case Reponse.ErreurMarqueVide
               messenger.AfficherMessage(GestionTraduction.Traduire("Vous devez sélectionner la marque !"))
            Case Reponse.ErreurCategorieVide
               messenger.AfficherMessage(GestionTraduction.Traduire("Vous devez sélectionner la catégorie !"))
            Case Reponse.ErreurMiniIncorporationASaisir
               Dim res As MsgBoxResult = messenger.Demander(GestionTraduction.Traduire("Vous n'avez pas complété de taux minimum d'incorporation dans les formules. Voulez-vous continuer ? "), MsgBoxStyle.YesNo)
               If res = Yes Then
                  Return Reponse.Ok
               End If
            ' Codes with no message, Ok included, fall through and are returned as given.
            Case Else
               'do nothing
         End Select
         Return typeErreur
      End Function
   End Class



End Namespace
