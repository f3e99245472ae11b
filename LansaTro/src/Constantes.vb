''' <summary>
''' Record status and workshop codes under the names the road-book and growth-chart screens use;
''' each is the program's own value (Declarations). Vaches de boucherie take the code 3 their screen
''' names (VachesDeBoucherie.CODE_ATELIER_BE); vaches de rattrapage and brebis allaitantes externes
''' take the second workshop of the editor they open (VacheLaitiere: 1 and 6, BrebisAllaitante: 7 and 4).
''' </summary>
Public NotInheritable Class Constantes
    Public Const ENREGISTREMENT_CREATION As Byte = StatutEnregistrement.Ajoute
    Public Const ATELIER_VACHES_LAITIERES As Integer = Declarations.ATELIER_VACHES_LAITIERES
    Public Const ATELIER_GENISSES_ELEVAGE As Integer = Declarations.ATELIER_GENISSES_ELEVAGE
    Public Const ATELIER_CHEVRE_LAITIERE As Integer = Declarations.ATELIER_CHEVRES_LAITIERES
    Public Const ATELIER_BREBIS_ALLAITANTE As Integer = Declarations.ATELIER_BREBIS_ALLAITANTES
    Public Const ATELIER_VACHES_DE_BOUCHERIE As Integer = Declarations.ATELIER_BOVINS_ENGRAISSEMENT
    Public Const ATELIER_VACHES_DE_RATTRAPAGE As Integer = Declarations.ATELIER_VACHES_ALLAITANTES
    Public Const ATELIER_BREBIS_ALLAITANTE_EXTERNE As Integer = Declarations.ATELIER_BREBIS_LAITIERES
End Class
