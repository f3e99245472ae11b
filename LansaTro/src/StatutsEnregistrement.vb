''' <summary>
''' The record statuses the callers name, each under the name its caller uses. The values are the
''' ones the tables store (see Declarations.StatutEnregistrement): 1 created or to be sent, 2
''' modified, 3 deleted; an active link row is stored with 1.
''' </summary>
Public Enum TypeStatut As Byte
    Actif = 1
End Enum

Public Enum Info_Statut As Byte
    Nouveau = 1
    Modifie = 2
    Supprime = 3
End Enum

Public Enum StatutsBase As Byte
    Insertion = 1
    Modification = 2
End Enum

Public Enum StatutElement As Byte
    Insere = 1
    Modifie = 2
End Enum

Public Enum StatutApplication As Byte
    Cree = 1
    InsertEnCoursMaj = 1
    Modifie = 2
    UpdateAFaire = 2
End Enum

Namespace Jalvelio.DAO.Enumeration
    Public Enum StatutDonnee As Byte
        Ajoute = 1
        Creer = 1
        Modifie = 2
        Modifier = 2
    End Enum
End Namespace

''' <summary>
''' What General.ExtractArchive returns: 0 done, 1 a damaged entry or no zip, 2 an internal zip
''' error, which is what an existing file raises when extracting without overwrite.
''' </summary>
Public Enum EtatArchive
    ExtractionOk = 0
    Damaged = 1
    Occupied = 2
End Enum

''' <summary>
''' The product tables walked in order by GestionDonnees.
''' </summary>
Public Enum ETable
    PRODUIT
    PRODUIT_REGIONAL
    PRODUIT_NATIONAL
End Enum

''' <summary>
''' A product row handed back to its own level is stored as modified, to be sent again: the same
''' update of PRODUIT in MajProduitsAtomatique writes statut = 2.
''' </summary>
Public Enum EtatProduit As Byte
    À_valider = 2
End Enum
