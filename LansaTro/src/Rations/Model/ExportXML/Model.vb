' Imports a rations export. The XML file is deserialized into Schema, and its print model and
' products are then copied into a farmer's data. Each copy yields an ImportCorrespondence that
' maps the code found in the file to the code used in the destination. ImportModeleImpression
' reuses an existing model of the same name when Compare accepts it, and otherwise inserts the
' model and then its productions, characteristics and buttons. ImportProduits does the same for
' each product but matches by name only. The helpers rewrite keys in place on the deserialized
' objects, so a parent gets its new code before its child rows are stamped with it.
Imports System.Xml
Imports System.Xml.Serialization


Namespace Rations.Model.ExportXML

    ''' <summary>
    ''' Pairs a code read from the import file with the code it maps to in the destination;
    ''' CodeDestination keeps its Integer default of 0 when the insert was not confirmed.
    ''' </summary>
    Public Class ImportCorrespondence

        Public Property CodeSource() As Integer

        Public Property CodeDestination() As Integer

    End Class


    ''' <summary>
    ''' Copies one print model and its child rows for a farmer, using the single repository instance
    ''' created in the constructor for every insert.
    ''' </summary>
    Public Class ImportModeleImpression

        Private ReadOnly modelRepository As Repository.ModeleImpressionRepository

        Public Sub New()
            modelRepository = New Repository.ModeleImpressionRepository()
        End Sub

        ''' <summary>
        ''' CodeSource is read first because RenvoieObjetModele later overwrites Code_modele on this
        ''' same object. If a matching model exists, its code is reused and nothing is written.
        ''' Otherwise the model is inserted and, only when that insert reports success, its
        ''' productions, characteristics and buttons are inserted in that order under the new code.
        ''' The results of the child inserts are not checked.
        ''' </summary>
        Friend Function ImporterModele(ByVal modele As Database.Modele, ByVal idEleveur As IdUser) As ImportCorrespondence
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim output As New ImportCorrespondence
            output.CodeSource = modele.Code_modele
            Dim idExist As Integer? = EstModeleExiste(modele, idEleveur)
            If Not IsNothing(idExist) Then
                output.CodeDestination = idExist
            Else
                ' newModele is the same object as modele, now carrying a fresh code, so its child
                ' lists are the ones read from the file.
                Dim newModele As Database.Modele = RenvoieObjetModele(modele, idEleveur)
                Dim importOK As Boolean = modelRepository.AjouterModele(newModele)
                If importOK Then
                    ' Children are stamped only after the parent insert succeeds, so they point to
                    ' the code just written.
                    Dim newProductions As List(Of Database.ModeleProduction) = RenvoieObjetProductions(newModele.Productions, newModele)
                    modelRepository.AjouterProductions(newProductions)

                    Dim newCaracteristiques As List(Of Database.CaracteristiqueModeleBouton) = RenvoieObjetCaracteristiques(newModele.Caracteristiques, newModele)
                    modelRepository.AjouterCaracteristiques(newCaracteristiques)

                    Dim newBoutons As List(Of Database.ModeleBouton) = RenvoieObjetBoutons(newModele.Boutons, newModele)
                    modelRepository.AjouterBoutons(newBoutons)

                    output.CodeDestination = newModele.Code_modele
                End If
            End If
            Return output
        End Function

        ''' <summary>
        ''' Looks up a model with the same name for this farmer and returns its code only when
        ''' Compare, called with False, reports the two as matching. A missing name and a mismatch
        ''' both return Nothing, which makes ImporterModele create a new copy even when the name is
        ''' already used.
        ''' </summary>
        Private Function EstModeleExiste(ByVal modele As Database.Modele, ByVal idEleveur As IdUser) As Integer?
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                ' The lookup key keeps the farmer's user and region but takes 0 as its first value
                ' instead of a code from idEleveur.
                Dim idEleveurEleveur As New IdUser(0, idEleveur.CodeUser, idEleveur.CodeRegion)
                Dim export As New ExportModeleImpression
                Dim dbModele As Database.Modele = export.RenvoieModeleImpression(modele.Nom, idEleveurEleveur)
                If IsNothing(dbModele) Then
                    Return Nothing
                Else
                    If Not modele.Compare(dbModele, False) Then
                        Return Nothing
                    Else
                        Return dbModele.Code_modele
                    End If
                End If
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

        End Function

        ''' <summary>
        ''' Turns the imported model into a new row for this farmer by rewriting it in place with a
        ''' code from GestionDonnees.NewCode, the farmer's user and region, and Statut 1; the
        ''' argument itself is returned, not a copy.
        ''' </summary>
        Private Function RenvoieObjetModele(ByVal objetModele As Database.Modele, ByVal idEleveur As IdUser) As Database.Modele
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                objetModele.Code_modele = GestionDonnees.NewCode("MODELE")
                objetModele.Code_user = idEleveur.CodeUser
                objetModele.Code_region_user = idEleveur.CodeRegion
                objetModele.Statut = 1
                Return objetModele
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Function

        ''' <summary>
        ''' Stamps each production with the parent's code, user and region and sets Statut to 1,
        ''' editing the list in place and returning the same list; an empty list comes back empty.
        ''' The characteristic and button helpers below follow the same pattern.
        ''' </summary>
        Private Function RenvoieObjetProductions(ByVal productions As List(Of Database.ModeleProduction), ByVal objetModele As Database.Modele) As List(Of Database.ModeleProduction)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each production As Database.ModeleProduction In productions
                    production.Code_modele = objetModele.Code_modele
                    production.Code_user = objetModele.Code_user
                    production.Code_region_user = objetModele.Code_region_user
                    production.Statut = 1
                Next
                Return productions
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Function

        Private Function RenvoieObjetCaracteristiques(ByVal caracteristiques As List(Of Database.CaracteristiqueModeleBouton), ByVal objetModele As Database.Modele) As List(Of Database.CaracteristiqueModeleBouton)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each caracteristique As Database.CaracteristiqueModeleBouton In caracteristiques
                    caracteristique.Code_modele = objetModele.Code_modele
                    caracteristique.Code_user = objetModele.Code_user
                    caracteristique.Code_region_user = objetModele.Code_region_user
                    caracteristique.Statut = 1
                Next
                Return caracteristiques
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Function

        Private Function RenvoieObjetBoutons(ByVal boutons As List(Of Database.ModeleBouton), ByVal objetModele As Database.Modele) As List(Of Database.ModeleBouton)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each bouton As Database.ModeleBouton In boutons
                    bouton.Code_modele = objetModele.Code_modele
                    bouton.Code_user = objetModele.Code_user
                    bouton.Code_region_user = objetModele.Code_region_user
                    bouton.Statut = 1
                Next
                Return boutons
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Function

    End Class


    ''' <summary>
    ''' Copies a list of products for a farmer, creating a new ProduitRepository on each call.
    ''' </summary>
    Public Class ImportProduits

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns one correspondence per input product, in input order. A product whose name
        ''' already exists for the farmer maps to the existing code with no content check, unlike
        ''' models. Otherwise the product is inserted and, if that succeeds, its nutrients, forage
        ''' types and mineral targets follow. Example: for products A and B where only A exists
        ''' locally, the result is A mapped to its existing code and B to a new one; if B's insert
        ''' fails, B's entry keeps CodeDestination 0.
        ''' </summary>
        Friend Function ImporterProduits(ByVal listeProduits As List(Of LansaTro.Produits.Database.Produit), ByVal idEleveur As IdUser) As List(Of ImportCorrespondence)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim proRepository As New Produits.Repository.ProduitRepository
            Dim correspondence As New List(Of ImportCorrespondence)
            For Each produit As Produits.Database.Produit In listeProduits
                Dim correspProduit As New ImportCorrespondence
                ' Read before RenvoieObjetProduit replaces Code_produit on this same object.
                correspProduit.CodeSource = produit.Code_produit
                ' The lookup Id adds the base country code and the ELEVEUR location to the
                ' farmer's user and region.
                Dim idEleveurEleveur As New Id(0, idEleveur.CodeUser, idEleveur.CodeRegion, Declarations.CODE_PAYS_BASE, EnumsApplication.Location.ELEVEUR)
                Dim getProduit As Produits.Model.ProduitSnapshot = proRepository.GetProduitByNom(produit.Nom, idEleveurEleveur)
                If Not IsNothing(getProduit) Then
                    'produit existe ne créer pas on donne déjà le code destination
                    correspProduit.CodeDestination = getProduit.CodeProduit.CodeElement
                Else
                    Dim newProduit As Produits.Database.Produit = RenvoieObjetProduit(produit, idEleveur)
                    Dim importOK As Boolean = proRepository.AjouterProduit(newProduit)
                    If importOK Then
                        ' Child lists are taken from produit after the parent insert, so they
                        ' receive the Code_produit that was just assigned.
                        Dim newNutriments As List(Of Produits.Database.NutrimentProduit) = RenvoieObjetNutriments(produit.NutrimentProduit, newProduit)
                        proRepository.AjouterNutriments(newNutriments)
                        Dim newTypeFourage As List(Of Produits.Database.ProduitTypeFourrage) = RenvoieObjetTypeFourrage(produit.TypeFourrage, newProduit)
                        proRepository.AjouterTypeFourrage(newTypeFourage)
                        Dim newObjMinerak As List(Of Produits.Database.ProduitObjectifMineral) = RenvoieObjetObjectifMineral(produit.ObjectifMineral, newProduit)
                        proRepository.AjouterObjectifMineral(newObjMinerak)
                        correspProduit.CodeDestination = newProduit.Code_produit
                    End If
                End If
                correspondence.Add(correspProduit)
            Next
            Return correspondence
        End Function

        ''' <summary>
        ''' Stamps every mineral target with the product's code, user and region and sets Statut to
        ''' 1, in place. The forage-type and nutrient helpers below do the same for their rows.
        ''' </summary>
        Private Function RenvoieObjetObjectifMineral(ByVal objectifMineral As List(Of Produits.Database.ProduitObjectifMineral), ByVal objetProduit As Produits.Database.Produit) As List(Of Produits.Database.ProduitObjectifMineral)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each obj As Produits.Database.ProduitObjectifMineral In objectifMineral
                    obj.Code_produit = objetProduit.Code_produit
                    obj.Code_user = objetProduit.Code_user
                    obj.Code_region_user = objetProduit.Code_region_user
                    obj.Statut = 1
                Next
                Return objectifMineral
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Function

        Private Function RenvoieObjetTypeFourrage(ByVal typeFourrage As List(Of Produits.Database.ProduitTypeFourrage), ByVal objetProduit As Produits.Database.Produit) As List(Of Produits.Database.ProduitTypeFourrage)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each type As Produits.Database.ProduitTypeFourrage In typeFourrage
                    type.Code_produit = objetProduit.Code_produit
                    type.Code_user = objetProduit.Code_user
                    type.Code_region_user = objetProduit.Code_region_user
                    type.Statut = 1
                Next
                Return typeFourrage
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Function

        Private Function RenvoieObjetNutriments(ByVal nutrimentProduit As List(Of Produits.Database.NutrimentProduit), ByVal objetProduit As Produits.Database.Produit) As List(Of Produits.Database.NutrimentProduit)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                For Each nutriment As Produits.Database.NutrimentProduit In nutrimentProduit
                    nutriment.Code_produit = objetProduit.Code_produit
                    nutriment.Code_user = objetProduit.Code_user
                    nutriment.Code_region_user = objetProduit.Code_region_user
                    nutriment.Statut = 1
                Next
                Return nutrimentProduit
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Function

        ''' <summary>
        ''' Code_produit, Code_eleveur, Code_calcul and Statut are rewritten. Code_user and
        ''' Code_region_user take the farmer's user and region, and the child rows copy them from this
        ''' object.
        ''' </summary>
        Friend Overridable Function RenvoieObjetProduit(ByVal produit As Produits.Database.Produit, ByVal idEleveur As IdUser) As Produits.Database.Produit
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                ' The new key is drawn before any field is changed, so a failure in NewCode leaves
                ' produit untouched.
                Dim idProduit As Integer = GestionDonnees.NewCode("PRODUIT")
                Dim Id As New IdUser(idProduit, idEleveur.CodeUser, idEleveur.CodeRegion)
                produit.Code_produit = idProduit
                produit.Code_user = idEleveur.CodeUser
                produit.Code_region_user = idEleveur.CodeRegion
                ' Code_eleveur and Code_calcul from the file are not carried over to the copy.
                produit.Code_eleveur = Nothing
                produit.Code_calcul = Nothing
                produit.Statut = 1
                Return produit
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Root of the XML file: an Export-Rations element with Version and Colang attributes and
    ''' Calcul, ModeleImpression and Produits children. This is the type that ChargerXml
    ''' deserializes.
    ''' </summary>
    <System.SerializableAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
    System.Xml.Serialization.XmlRootAttribute("Export-Rations", Namespace:="", IsNullable:=False)> _
    Public Class Schema

        Private _Version As String
        ''' <summary>
        ''' XmlSerializer builds the object through its default constructor, so Colang stays FR when
        ''' the file has no Colang attribute.
        ''' </summary>
        Private _Colang As String = "FR"
        Private _Calcul As Database.Calcul
        Private _ModeleImpression As Database.Modele
        Private _Produits As List(Of Produits.Database.Produit)

        <System.Xml.Serialization.XmlAttribute("Version", Namespace:="")> _
        Public Property Version() As String
            Get
                Return Me._Version
            End Get
            Set(ByVal value As String)
                Me._Version = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAttribute("Colang", Namespace:="")> _
        Public Property Colang() As String
            Get
                Return Me._Colang
            End Get
            Set(ByVal value As String)
                Me._Colang = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute("Calcul", Namespace:="")> _
        Public Property Calcul() As Database.Calcul
            Get
                Return Me._Calcul
            End Get
            Set(ByVal value As Database.Calcul)
                Me._Calcul = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute("ModeleImpression", Namespace:="")> _
        Public Property ModeleImpression() As Database.Modele
            Get
                Return Me._ModeleImpression
            End Get
            Set(ByVal value As Database.Modele)
                Me._ModeleImpression = value
            End Set
        End Property

        ''' <summary>
        ''' With no XmlArrayAttribute, the list is wrapped in an element named after the property,
        ''' Produits, holding one Produit element per product.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Produit", Namespace:="")> _
        Public Property Produits() As List(Of Produits.Database.Produit)
            Get
                Return Me._Produits
            End Get
            Set(ByVal value As List(Of Produits.Database.Produit))
                Me._Produits = value
            End Set
        End Property

    End Class

    Partial Public Class ImportXmlVersion1_0_0
        Inherits ImportXmlToutesVersions

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Reads nomFichier as UTF-8, deserializes it as Schema and stores the result in the
        ''' inherited Schema property. Exceptions from opening, reading or deserializing are not
        ''' caught here and reach the caller.
        ''' </summary>
        Friend Overrides Sub ChargerXml(ByVal nomFichier As String)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim path As String = nomFichier

            Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(Schema))
            Dim settings As New XmlReaderSettings()
            ' With DTDs prohibited, the reader throws on any DOCTYPE, and with no resolver no
            ' external resource is fetched.
            settings.DtdProcessing = DtdProcessing.Prohibit
            settings.XmlResolver = Nothing
            ' Both Using blocks close the reader and the file even when deserialization throws.
            Using sw As New IO.StreamReader(path, System.Text.Encoding.UTF8)
                Using reader As XmlReader = XmlReader.Create(sw, settings)
                    Dim schemaCharge As Schema = CType(mySerializer.Deserialize(reader), Schema)
                    Me.Schema = schemaCharge
                End Using
            End Using
        End Sub

    End Class

End Namespace
