' Governs availability and product setup for the EVREMEX range of national products. Disponible
' turns on when the application is not Icownic or when running a test version. ValiderProduits
' sequences four steps in a fixed order, starting with marking national products by name in one
' LINQ to SQL commit. Errors here are shown to the user in a message box instead of going through
' the Logger as the other checks do.
Imports System.Reflection
Imports LansaTro.FunctionsApplication
Imports LansaTro.FunctionsProduits
Public Class CDCEvremex
    Implements IGestionCDC


#Region "Interface"

    Public Function Disponible() As Boolean Implements IGestionCDC.Disponible
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Not binds tighter than Or: with Icownic True and VERSION_TEST False the result is False;
        ' every other combination gives True.
        If (Not GestionInterfaces.ApplicationJalveLio.Icownic Or VERSION_TEST) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub VerificationTables() Implements IGestionCDC.VerificationTables
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try

            If (Disponible()) Then

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Marking runs first, then the formula, archiving and creation, in this order.
    ''' </summary>
    Private Sub ValiderProduits()

        MarqueProduitsCommeEvremex()
        AppliquerFormuleEvremex()
        ArchiverProduitsPasExistans()
        CreerProduitsEvremex()

    End Sub

    ''' <summary>
    ''' Sets every national product whose name begins with "EVREMEX " to mineral and not
    ''' obsolete. The trailing space leaves out names where EVREMEX runs straight into another
    ''' word.
    ''' </summary>
    Private Sub MarqueProduitsCommeEvremex()

        Try

            Using db = New Basesandeasy

                Dim lstProduits As List(Of ProduitNational) = (From p In db.ProduitNational
                                                                Where p.Nom.StartsWith("EVREMEX ")
                                                                ).ToList

                For Each produit In lstProduits
                    produit.Mineral_carte = True
                    produit.Obsolete = False
                Next

                ' All changed products are committed in a single SubmitChanges, which LINQ to SQL
                ' wraps in one transaction, so a failure saves none of them.
                db.SubmitChanges()

            End Using

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub ArchiverProduitsPasExistans()

    End Sub

    Private Sub AppliquerFormuleEvremex()

    End Sub

    Private Sub CreerProduitsEvremex()

    End Sub

End Class
