' Loads the road books and calculations linked to one product, identified by its element, user and
' region codes, and turns them into snapshot models. Each public loader opens its own Basesandeasy
' connection and gathers entities into a list without duplicates. It then maps that list through
' the matching DbContextToModel overload inside the Using block, before the connection is
' disposed. On any exception the loader logs it and returns an empty list.
Namespace Produits.Repository
    Public Class VerrouxRepository

#Region "ITK"
        ''' <summary>
        ''' Permet de charger la liste des roadbooks d'un produit depuis la base
        ''' </summary>
        Public Shared Function ChargerListeRoadBooks(ByVal codeProduit As Id) As List(Of Model.RoadBookSnapshot)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Using V_Connexion As New Basesandeasy
                    Dim RoadBook = New List(Of ITK)
                    ' Several QuantiteProduitITK rows may reference the same road book, and a row
                    ' may reference none, so the ITKX results need filtering.
                    Dim query = From cal In V_Connexion.QuantiteProduitITK
                                Where cal.Code_produit = codeProduit.CodeElement _
                                And cal.Code_user = codeProduit.CodeUser _
                                And cal.Code_region_user = codeProduit.CodeRegion
                                Select cal.ITKX
                    For Each iTk As ITK In query.ToList

                        ' Duplicates and null references are dropped here. For example, rows
                        ' pointing to A, A and Nothing give the list [A].
                        If Not RoadBook.Contains(iTk) AndAlso Not IsNothing(iTk) Then
                            RoadBook.Add(iTk)
                        End If
                    Next
                    ' The mapping reads EleveurX, so it runs before the connection is disposed.
                    Return DbContextToModel(RoadBook)
                End Using
            Catch ex As Exception
                ' A failure is logged and swallowed, and the method falls through to the
                ' empty-list return.
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            ' Callers get an empty list rather than Nothing on error.
            Return New List(Of Model.RoadBookSnapshot)
        End Function

        ''' <summary>
        ''' Builds one road book snapshot and copies the breeder's name through the EleveurX
        ''' navigation property; a Nothing entity gives Nothing.
        ''' </summary>
        Private Shared Function DbContextToModel(dbContext As ITK) As Model.RoadBookSnapshot
            If Not IsNothing(dbContext) Then
                Return New Model.RoadBookSnapshot With {
                    .Nom = dbContext.Nom _
                    , .DateCreation = dbContext.Date_creation _
                    , .NomEleveur = dbContext.EleveurX.Nom
                }
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Maps each element in order; an element that is Nothing adds a Nothing entry, and a
        ''' Nothing list returns Nothing.
        ''' </summary>
        Private Shared Function DbContextToModel(dbcontext As List(Of ITK)) As List(Of Model.RoadBookSnapshot)
            If Not IsNothing(dbcontext) Then
                Dim listRoadBooks As New List(Of Model.RoadBookSnapshot)
                For Each x As ITK In dbcontext
                    listRoadBooks.Add(DbContextToModel(x))
                Next
                Return listRoadBooks
            End If
            Return Nothing
        End Function


#End Region

#Region "calcul"

        ''' <summary>
        ''' Collects calculations that use the product directly, plus those linked through a
        ''' Evremex specification that contains it.
        ''' </summary>
        Public Shared Function ChargerListeCalculs(ByVal codeProduit As Id) As List(Of Model.CalculSnapshot)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try

                Using V_Connexion As New Basesandeasy
                    Dim listCalcul = New List(Of Calcul)
                    ' First source: calculations linked directly to the product through
                    ' ProduitCalcul rows for the same user and region.
                    Dim query = From cal In V_Connexion.ProduitCalcul
                                Where cal.Code_produit = codeProduit.CodeElement _
                                And cal.Code_user = codeProduit.CodeUser _
                                And cal.Code_region_user = codeProduit.CodeRegion
                                Select cal.CalculX
                    For Each cal As Calcul In query.ToList

                        ' Keeps each calculation once and skips rows whose CalculX is Nothing.
                        If Not listCalcul.Contains(cal) AndAlso Not IsNothing(cal) Then
                            listCalcul.Add(cal)
                        End If
                    Next

                    ' Second source: calculations whose Evremex specification holds the
                    ' product, restricted to the same user and region.
                    Dim queryCDC = From cal In V_Connexion.EvremexCDC, source In V_Connexion.Calcul
                                   Where cal.Code_produit = codeProduit.CodeElement _
                                   And cal.Code_user = codeProduit.CodeUser _
                                   And cal.Code_region_user = codeProduit.CodeRegion _
                                   And source.Code_evremex_CDC = cal.Code_evremex_CDC _
                                   And source.Code_user = codeProduit.CodeUser _
                                   And source.Code_region_user = codeProduit.CodeRegion
                                   Select source


                    ' The same check runs across both sources, so a calculation found both
                    ' directly and through a specification appears only once.
                    For Each cal As Calcul In queryCDC.ToList()

                        If Not listCalcul.Contains(cal) AndAlso Not IsNothing(cal) Then
                            listCalcul.Add(cal)
                        End If
                    Next


                    ' Mapping happens inside the Using block because it reads EleveurX from each
                    ' calculation.
                    Return DbContextToModel(listCalcul)
                End Using

            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            ' Reached only after an exception, so a failure yields an empty list.
            Return New List(Of Model.CalculSnapshot)
        End Function

        ''' <summary>
        ''' GetValueOrDefault turns a missing last-use date into its type's default value instead of
        ''' throwing.
        ''' </summary>
        Private Shared Function DbContextToModel(dbContext As Calcul) As Model.CalculSnapshot
            If Not IsNothing(dbContext) Then
                Return New Model.CalculSnapshot With {
                    .Nom = dbContext.Nom _
                    , .DateCreation = dbContext.Date_creation _
                    , .NomEleveur = dbContext.EleveurX.Nom _
                    , .DateUtilisation = dbContext.Date_derniere_utilisation.GetValueOrDefault()
                }
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Preserves the order in which calculations were collected: direct links first, then
        ''' specification links.
        ''' </summary>
        Private Shared Function DbContextToModel(dbcontext As List(Of Calcul)) As List(Of Model.CalculSnapshot)
            If Not IsNothing(dbcontext) Then
                Dim listCalcul As New List(Of Model.CalculSnapshot)
                For Each x As Calcul In dbcontext
                    listCalcul.Add(DbContextToModel(x))
                Next
                Return listCalcul
            End If
            Return Nothing
        End Function

#End Region


    End Class
End Namespace
