' Reads national products from the Basesandeasy database context and turns each row into a
' ProduitSnapshot for the rest of the application. Every read opens its own context in a Using
' block and runs a LINQ query. The two DbContextToSnapshot overloads then do the mapping: the list
' overload calls the single-row overload for each row. Both read methods catch any exception, log
' it, and return Nothing instead of rethrowing.
Namespace Produits.Repository
Public Class ProduitNationalRepository
    Implements IProduitRepository

    ''' <summary>
    ''' Always NATIONAL, the same Location that DbContextToSnapshot writes into every Id it builds.
    ''' </summary>
    Public ReadOnly Property Location As EnumsApplication.Location Implements IProduitRepository.Location
        Get
            Return EnumsApplication.Location.NATIONAL
        End Get
    End Property

    Public Sub ArchiverProduit(produitAArchiver As Produits.Model.ProduitSnapshot) Implements IProduitRepository.ArchiverProduit
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Filters by country and Mineral_carte, then by the obsolete flag and brand, sorts by Nom, and
    ''' applies an optional in-memory filter. Passing obsolete as True drops the Obsolete = False
    ''' condition, so obsolete products are included. On any exception it returns Nothing, not an
    ''' empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function GetListeProduits(obsolete As Boolean, Optional toutesLesMarques As Boolean = False, Optional inconnu As Boolean = False, Optional mineraux As Boolean = False, Optional baseCDC As Boolean = False, Optional codeEntite As Integer? = Nothing, Optional mineralMAC As Boolean = False) As List(Of Produits.Model.ProduitSnapshot) Implements IProduitRepository.GetListeProduits
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim results As New List(Of ProduitNational)
            Using db As New Basesandeasy()
                ' Only the local copy of codeEntite is replaced, so a caller that passes no entity
                ' gets the base country's products.
                If IsNothing(codeEntite) Then codeEntite = Declarations.CODE_PAYS_BASE
                ' The four queries cover every combination of toutesLesMarques and obsolete. For
                ' example, toutesLesMarques False, obsolete False and mineraux True give the
                ' non-obsolete, mineral-card products of the chosen country whose brand is the
                ' default brand or 0.
                If toutesLesMarques Then
                    If obsolete Then
                        results = (From prod In db.ProduitNational
                                   Where (prod.Code_pays = codeEntite AndAlso prod.Mineral_carte = mineraux Or False)
                                   Select prod
                                   Order By prod.Nom).ToList
                    Else
                        results = (From prod In db.ProduitNational
                                     Where (prod.Obsolete = False And prod.Code_pays = codeEntite AndAlso prod.Mineral_carte = mineraux Or False)
                                     Select prod
                                   Order By prod.Nom).ToList
                    End If

                Else
                    ' Without toutesLesMarques, only products of the default brand or brand code 0
                    ' are kept.
                    If obsolete Then
                        results = (From prod In db.ProduitNational
                                    Where (prod.Code_pays = codeEntite AndAlso prod.Mineral_carte = mineraux Or False) AndAlso
                                        (prod.Code_marque = Declarations.CODE_MARQUE_DEFAUT Or prod.Code_marque = 0)
                                   Select prod
                                   Order By prod.Nom).ToList
                    Else
                        results = (From prod In db.ProduitNational
                                    Where (prod.Obsolete = False And prod.Code_pays = codeEntite AndAlso prod.Mineral_carte = mineraux Or False) AndAlso
                                        (prod.Code_marque = Declarations.CODE_MARQUE_DEFAUT Or prod.Code_marque = 0)
                                   Select prod
                                   Order By prod.Nom).ToList
                    End If

                End If
                ' This filter runs in memory on the already loaded list, inside the Using block.
                ' With the optimisation active, products that have a Code_evremex_base are
                ' dropped; otherwise only those products are kept.
                If mineraux And Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
                    If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive Then
                        results = results.Where(Function(source) Not source.Code_evremex_base.HasValue).Select(Function(source) source).ToList
                    Else
                        results = results.Where(Function(source) source.Code_evremex_base.HasValue).Select(Function(source) source).ToList
                    End If
                End If
            End Using
            ' ToList already loaded the rows before the context was disposed, and the mapping
            ' reads only scalar columns, so it can run after End Using.
            Return DbContextToSnapshot(results)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Logs the call, then returns True without reading the database.
    ''' </summary>
    Public Function ValiderCategorieProduits() As Boolean Implements IProduitRepository.ValiderCategorieProduits
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Return True
    End Function

    Public Function GetListeProduitsSansNutriments() As List(Of Produits.Model.ProduitSnapshot) Implements IProduitRepository.GetListeProduitsSansNutriments
        Throw New NotImplementedException()
    End Function

    Public Function SupprimerProduit(codeProduit As Id) As Boolean Implements IProduitRepository.SupprimerProduit
        Throw New NotImplementedException()
    End Function

    Public Function GetProduit(snapshot As Produits.Model.ProduitSnapshot) As Produits.Model.ProduitMetier Implements IProduitRepository.GetProduit
        Throw New NotImplementedException()
    End Function

    Public Function GetProduitSnapshot(id As Id) As Produits.Model.ProduitSnapshot Implements IProduitRepository.GetProduitSnapshot
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Using db As New Basesandeasy()
                ' The row is matched on both the product code and the country from the Id.
                ' SingleOrDefault gives Nothing when no row matches and throws when several match.
                ' That exception is caught below and also ends in Nothing.
                Dim produitNational = (From source In db.ProduitNational
                    Where (source.Code_produit_national = id.CodeElement AndAlso
                    source.Code_pays = id.CodePays)
                    Select source).SingleOrDefault

                ' A missing row is passed on as Nothing, and the single-row mapper returns Nothing
                ' for it.
                Return DbContextToSnapshot(produitNational)
            End Using
        Catch ex As Exception
            ' This path logs through ErrorWithoutMessage, while the list query uses ErrorMessage.
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

    Public Function GetProduitByNom(nom As String, id As Id) As Produits.Model.ProduitSnapshot Implements IProduitRepository.GetProduitByNom
        Throw New NotImplementedException()
    End Function

    Public Function EnregistreProduit(produit As Produits.Model.ProduitMetier, sauvegardeRation As Boolean, nomAChange As Boolean) As Boolean Implements IProduitRepository.EnregistreProduit
        Throw New NotImplementedException()
    End Function

    Public Function EstProduitSupprimable(produitChoisi As Produits.Model.ProduitSnapshot) As Boolean Implements IProduitRepository.EstProduitSupprimable
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The Id combines the row's national code and country with the base technician and region
    ''' constants, plus Location NATIONAL. The snapshot takes Nom, Obsolete and Mineral_carte from
    ''' the row, with False and Nothing for its other two arguments. A Nothing row gives a Nothing
    ''' snapshot.
    ''' </summary>
    Private Function DbContextToSnapshot(dbContext As ProduitNational) As Produits.Model.ProduitSnapshot
        If Not IsNothing(dbContext) Then
            Dim idProduit As Id = New Id(dbContext.Code_produit_national, Declarations.CODE_TECHNICIEN_BASE, Declarations.CODE_REGION_BASE, dbContext.Code_pays, EnumsApplication.Location.NATIONAL)
            Return New Produits.Model.ProduitSnapshot(
                idProduit,
                dbContext.Nom,
                False,
                dbContext.Obsolete,
                dbContext.Mineral_carte, Nothing)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A Nothing list gives Nothing and an empty list gives an empty list. Otherwise the output
    ''' keeps the input order, which the caller's query sorted by Nom.
    ''' </summary>
    Private Function DbContextToSnapshot(dbcontext As List(Of ProduitNational)) As List(Of Produits.Model.ProduitSnapshot)
        If Not IsNothing(dbcontext) Then
            Dim results As New List(Of Produits.Model.ProduitSnapshot)
            For Each produitNational In dbcontext
                results.Add(DbContextToSnapshot(produitNational))
            Next
            Return results
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns False without reading the database.
    ''' </summary>
    Public Function EstProduitUtiliseCalcul(codeProduit As Id) As Boolean Implements IProduitRepository.EstProduitUtiliseCalcul
        Return False
    End Function

End Class
End Namespace
