' Reads global products from the database and exposes them through the product-repository
' interface as ProduitSnapshot objects. The list and single-item queries each open their own
' Basesandeasy context, load ProduitMondial rows, and hand them to the two DbContextToSnapshot
' overloads. Those overloads give every snapshot an Id built from the base technician, region and
' country codes and the MONDIAL location. Read failures are logged and return Nothing. Several
' interface members, including the save, delete and archive operations, throw
' NotImplementedException.
Imports System.Data.SqlServerCe
Imports LansaTro.EnumsApplication
Imports LansaTro.Produits.Model

Namespace Produits.Repository
Public Class ProduitMondialRepository
    Implements IProduitRepository

#Region "GET"

    ''' <summary>
    ''' Retourne la liste des produits mondiaux
    ''' </summary>
    ''' <param name="obsolete">Affecte la liste (true : Retourne aussi les produits obsolètes, false sinon)</param>
    ''' <returns>Retourne la liste des produits mondiaux snapshot</returns>
    Public Function GetListeProduits(obsolete As Boolean, Optional toutesLesMarques As Boolean = False, Optional inconnu As Boolean = False, Optional mineraux As Boolean = False, Optional baseCDC As Boolean = False, Optional codeEntite As Integer? = Nothing, Optional mineralMAC As Boolean = False) As List(Of ProduitSnapshot) Implements Produits.Repository.IProduitRepository.GetListeProduits
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listeProduitMondial As New List(Of ProduitMondial)
            Using db As New Basesandeasy
                ' Only toutesLesMarques and obsolete affect the query. For example,
                ' toutesLesMarques False with obsolete False keeps only non-obsolete rows whose
                ' Code_marque is CODE_MARQUE_DEFAUT or 0. Every branch sorts by Nom.
                If toutesLesMarques Then
                    If obsolete Then
                        listeProduitMondial = (From prod In db.ProduitMondial Order By prod.Nom Select prod).ToList
                    Else
                        listeProduitMondial = (From prod In db.ProduitMondial Where Not prod.Obsolete Order By prod.Nom Select prod).ToList
                    End If
                Else
                    If obsolete Then
                        listeProduitMondial = (From prod In db.ProduitMondial Where prod.Code_marque = CODE_MARQUE_DEFAUT Or prod.Code_marque = 0 Order By prod.Nom Select prod).ToList
                    Else
                        listeProduitMondial = (From prod In db.ProduitMondial Where (Not prod.Obsolete) And (prod.Code_marque = CODE_MARQUE_DEFAUT Or prod.Code_marque = 0) Order By prod.Nom Select prod).ToList
                    End If
                End If
            End Using
            ' ToList has already loaded the rows, so the conversion can run after the context is
            ' disposed. On an exception the caller gets Nothing rather than an empty list.
            GetListeProduits = DbContextToSnapshot(listeProduitMondial)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetListeElementByCode(codeProduitMondial As Integer) As ProduitMondial
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' SingleOrDefault returns Nothing when no row has this code. It throws if several rows
            ' match; the Catch then logs the error and returns Nothing.
            GetListeElementByCode = (From source In db.ProduitMondial Where source.Code_produit_mondial = codeProduitMondial Select source).SingleOrDefault()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Global products need no category check, so this always reports success.
    ''' </summary>
    Public Function ValiderCategorieProduits() As Boolean Implements Produits.Repository.IProduitRepository.ValiderCategorieProduits
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return True
    End Function

#End Region

    Public Function GetProduitSnapshot(id As Id) As ProduitSnapshot Implements Produits.Repository.IProduitRepository.GetProduitSnapshot
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Using db As New Basesandeasy
                Dim ProduitMondial As ProduitMondial
                ' Only id.CodeElement is used for the lookup. The technician, region and country
                ' parts of the Id are ignored.
                ProduitMondial = (From source In db.ProduitMondial Where source.Code_produit_mondial = id.CodeElement Select source).SingleOrDefault()
                GetProduitSnapshot = DbContextToSnapshot(ProduitMondial)
            End Using
        Catch ex As Exception
            ' This path logs through ErrorWithoutMessage, unlike the list methods, which use
            ' ErrorMessage.
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Private Function DbContextToSnapshot(dbContext As ProduitMondial) As ProduitSnapshot
        If Not IsNothing(dbContext) Then
            ' The database code becomes the element code. The other Id parts are fixed base
            ' constants, so two global products differ only by their code.
            Dim idProduit As New Id(dbContext.Code_produit_mondial, CODE_TECHNICIEN_BASE, CODE_REGION_BASE, CODE_PAYS_BASE, EnumsApplication.Location.MONDIAL)
            ' Only the name and the Obsolete flag come from the row. The other snapshot arguments
            ' are always False or Nothing.
            Return New ProduitSnapshot(idProduit, dbContext.Nom, False, dbContext.Obsolete, False, Nothing)
        End If
        Return Nothing
    End Function

    Private Function DbContextToSnapshot(dbcontext As List(Of ProduitMondial)) As List(Of ProduitSnapshot)
        If Not IsNothing(dbcontext) Then
            Dim result As New List(Of ProduitSnapshot)
            For Each produitMondial In dbcontext
                ' A Nothing entry in the input list yields a Nothing entry in the result, so both
                ' lists keep the same length and order.
                result.Add(DbContextToSnapshot(produitMondial))
            Next
            Return result
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Always False, so a global product is never reported as used in a calculation.
    ''' </summary>
    Public Function EstProduitUtiliseCalcul(codeProduit As Id) As Boolean Implements Produits.Repository.IProduitRepository.EstProduitUtiliseCalcul
        Return False
    End Function

    Public ReadOnly Property Location As EnumsApplication.Location Implements Produits.Repository.IProduitRepository.Location
        Get
            ' Lets callers tell this repository apart from other IProduitRepository
            ' implementations by its location.
            Return EnumsApplication.Location.MONDIAL
        End Get
    End Property

    Public Sub ArchiverProduit(produitAArchiver As ProduitSnapshot) Implements Produits.Repository.IProduitRepository.ArchiverProduit
        ' Any call raises NotImplementedException.
        Throw New NotImplementedException()
    End Sub

    Public Function GetListeProduitsSansNutriments() As List(Of ProduitSnapshot) Implements Produits.Repository.IProduitRepository.GetListeProduitsSansNutriments
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Any call raises NotImplementedException instead of returning False.
    ''' </summary>
    Public Function SupprimerProduit(codeProduit As Id) As Boolean Implements Produits.Repository.IProduitRepository.SupprimerProduit
        Throw New NotImplementedException()
    End Function

    Public Function EstProduitSupprimable(produitChoisi As ProduitSnapshot) As Boolean Implements Produits.Repository.IProduitRepository.EstProduitSupprimable
        Throw New NotImplementedException()
    End Function

    Public Function GetProduit(snapshot As ProduitSnapshot) As ProduitMetier Implements Produits.Repository.IProduitRepository.GetProduit
        Throw New NotImplementedException()
    End Function

    Public Function GetProduitByNom(nom As String, id As Id) As ProduitSnapshot Implements Produits.Repository.IProduitRepository.GetProduitByNom
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Any call raises NotImplementedException, so a ProduitMetier cannot be saved through this
    ''' repository.
    ''' </summary>
    Public Function EnregistreProduit(produit As ProduitMetier, sauvegardeRation As Boolean, nomAChange As Boolean) As Boolean Implements Produits.Repository.IProduitRepository.EnregistreProduit
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
