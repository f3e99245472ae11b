' Copies one product, with its nutrients, mineral objectives and forage types, from a source level
' to a destination level through repositories that derived classes assign. TransferProduit is the
' entry point. It first finds, creates or refreshes the destination product, which leaves
' destination set. It then writes nutrients either from the source's stored rows or from the
' caller-supplied listeNutrimentsDestination, and finally replaces objectives and forage types.
' Progress goes to myLogger, so that property must be set first; failed row inserts are logged and
' skipped.
Imports System.Data.Linq
Imports System.IO

Public MustInherit Class TransfertProduit

    Public Property source As ProduitCommun
    Public Property destination As ProduitCommun
    ''' <summary>
    ''' When set, this list replaces the source's stored nutrients as the values to write, and
    ''' entries whose Valeur is Nothing are skipped.
    ''' </summary>
    Public Property listeNutrimentsDestination As List(Of Nutriment)
    ''' <summary>
    ''' majPrix lets CopierProprietes copy properties whose names start with "prix"; produitFetiche
    ''' stops the destination's nutrients from being deleted before new ones are written.
    ''' </summary>
    Public Property majAutomatique As Boolean = False
    Public Property produitFetiche As Boolean = False
    Public Property majPrix As Boolean = False
    Public Property regionSource As Region
    Public Property myLogger As MajLogger

    ''' <summary>
    ''' The shown code only reads these repositories, so a derived class must assign them before
    ''' TransferProduit runs.
    ''' </summary>
    Friend _repositoryDestination As IRepositoryProduit
    Friend _repositoryNutrimentDestination As IRepositoryNutrimentProduit
    Friend _repositoryObjectifsDestination As IRepositoryObjectifsMineral
    Friend _repositoryTypesFourrageDestination As IRepositoryTypesFourrage

    ''' <summary>
    ''' Factories for empty records of the concrete destination level, which the transfer fills
    ''' through reflection and setters.
    ''' </summary>
    Public MustOverride Function NewDestination() As ProduitCommun
    Public MustOverride Function NewNutrimentDestination() As NutrimentProduitCommun
    Public MustOverride Function NewObjectifDestination() As ProduitCommunObjectifMineral
    Public MustOverride Function NewTypeFourrageDestination() As ProduitCommunTypeFourrage
    ''' <summary>
    ''' TransfertNutriments checks each source nutrient against this list to decide whether it is
    ''' new.
    ''' </summary>
    Public MustOverride Function GetListeNutrimentsExistants() As List(Of NutrimentProduitCommun)
    Public MustOverride Function GerePar(ByVal change As Boolean) As String

    ''' <summary>
    ''' The product step must come first because every later step writes rows keyed by
    ''' destination.GetCode, and both of its branches leave destination pointing at the stored
    ''' product.
    ''' </summary>
    Public Sub TransferProduit()
        If IsNothing(destination) Then
            'transfert sans destination : le produit est recree
            TransferProduitSansDestination()
        Else
            TransferProduitAvecDestination()
        End If

        If IsNothing(listeNutrimentsDestination) Then
            'transfert des nutriments du produit
            TransfertNutriments()
        Else
            TransfertNutrimentsDestination()
        End If

        'transfert des objectifs
        TransfertObjectifs()

        'transfert des types fourrage
        TransfertTypesFourrage()

    End Sub

    Private Sub TransferProduitSansDestination()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' A code of 0 means no destination product has the source's name, so a new one is built;
        ' otherwise the matching product is loaded and goes through the same update path as an
        ' explicit destination.
        Dim codeDestination As Integer = _repositoryDestination.GetCodeByName(source.Nom)
        Dim newProduct As Boolean = codeDestination = 0

        If newProduct Then
            'pas de produit trouve a la destination
            'creation d'un nouveau produit

            'on cree le produit
            myLogger.Log(vbNewLine)
            myLogger.Log(Traduire("Produit") & " " & source.Nom & " " & Traduire("créé depuis produit") & " " & source.GetTable() & " : " & source.Nom)

            destination = NewDestination()
            ' Properties are copied before the setters below run, so the new code, codeentite,
            ' name, dates and Statut take precedence over any same-named value copied from the
            ' source.
            CopierProprietes()

            'on positionne le code
            destination.SetNewCode()

            'on positionne le codeentite
            destination.SetCodeEntite()

            destination.Nom = source.Nom
            destination.Date_creation = Date.Now
            destination.Date_modif = Date.Now
            ' Statut is 1 for a product created here and 2 for one updated by
            ' TransferProduitAvecDestination.
            destination.Statut = 1
            destination.SetOrigine(source)
            ' SetTransfertManuel receives majAutomatique unchanged.
            destination.SetTransfertManuel(majAutomatique)


            _repositoryDestination.Create(destination)
        Else
            'produit existant trouve : on lui transfere les infos de la source
            destination = _repositoryDestination.GetById(codeDestination)
            ' The update path reloads the product by the same code, copies the properties again,
            ' saves it and deletes its nutrients.
            TransferProduitAvecDestination()
        End If

    End Sub

    Private Sub TransferProduitAvecDestination()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Only the code of the incoming destination is kept; the object itself is replaced by the
        ' freshly loaded one.
        Dim codeProduit As Integer = destination.GetCode

        'on specifie de recuperer le recreferent, car comme on travaille sur un objet sans tracking, il n'ira pas le chercher automatiquement
        destination = _repositoryDestination.GetById(codeProduit)

        myLogger.Log(vbNewLine)
        myLogger.Log(Traduire("Produit") & " " & destination.Nom & " " & Traduire("récupéré depuis produit") & " " & Traduire(source.GetTable()) & " : " & source.Nom)

        CopierProprietes()
        destination.Statut = 2
        destination.Date_modif = Date.Now
        ' An automatic update leaves Obsolete as it was; a manual transfer clears it.
        If Not majAutomatique Then
            destination.Obsolete = False
        End If
        destination.SetTransfertManuel(majAutomatique)

        destination.SetOrigine(source)

        destination.SetCodeEntite()
        ' The save comes after all assignments, so the origin, codeentite and copied properties
        ' are stored together.
        _repositoryDestination.Save(destination)

        'suppression des nutriments
        SupprimerNutriments(destination)

    End Sub

    ''' <summary>
    ''' Skipped when produitFetiche is True, so existing rows remain. The second argument is True
    ''' when nutrients will come from the source and False when they come from
    ''' listeNutrimentsDestination.
    ''' </summary>
    Public Sub SupprimerNutriments(ByVal destination As ProduitCommun)
        If Not produitFetiche Then
            _repositoryDestination.SupprimerNutriments(destination.GetCode, IsNothing(listeNutrimentsDestination))
        End If
    End Sub

    ''' <summary>
    ''' Inserts each source nutrient whose Code_nutriment is not in GetListeNutrimentsExistants;
    ''' nutrients already found there are neither rewritten nor logged. LogNutriements is reached
    ''' only for new nutrients, so its nutrimentPrecedent argument is Nothing here and only the
    ''' "Aucune --&gt; value" form can be logged.
    ''' </summary>
    Public Sub TransfertNutriments()
        Dim listeNutrimentsDestinationExistants As List(Of NutrimentProduitCommun) = GetListeNutrimentsExistants()
        Dim listeNutrimentsSource As List(Of NutrimentProduitCommun)

        ' The source repository and its two scope arguments follow the source's type: the base
        ' technician and region codes for ELEVEUR, the product's own Code_region for REGIONAL,
        ' CODE_PAYS_BASE for NATIONAL and zeros for MONDIAL. TransfertObjectifs and
        ' TransfertTypesFourrage use the same mapping.
        Select Case GetLocationSource()
            Case Declarations.Location.ELEVEUR
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduit
                listeNutrimentsSource = repertoireProduit.GetListeNutriments(source.GetCode, CODE_TECHNICIEN_BASE, CODE_REGION_BASE)

            Case Declarations.Location.REGIONAL
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduitRegional
                listeNutrimentsSource = repertoireProduit.GetListeNutriments(source.GetCode, CType(source, ProduitRegional).Code_region, 0)


            Case Declarations.Location.NATIONAL
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduitNational
                listeNutrimentsSource = repertoireProduit.GetListeNutriments(source.GetCode, CODE_PAYS_BASE, 0)

            Case Declarations.Location.MONDIAL
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduitMondial
                listeNutrimentsSource = repertoireProduit.GetListeNutriments(source.GetCode, 0, 0)
            Case Else
                listeNutrimentsSource = Nothing
        End Select


        Dim doublon As Integer = 0
        Dim nutrimentsModifies As Boolean = False
        For Each nutrimentProduitInterm As NutrimentProduitCommun In listeNutrimentsSource

            Dim nouveauNutriment As Boolean = True
            Dim nutrimentPrecedent As NutrimentProduitCommun = Nothing
            ' With an empty existing list the lookup is skipped and every source nutrient counts
            ' as new.
            If listeNutrimentsDestinationExistants.Count > 0 Then
                nutrimentPrecedent = RenvoieNutriment(nutrimentProduitInterm.Code_nutriment, listeNutrimentsDestinationExistants)
                If Not IsNothing(nutrimentPrecedent) Then
                    nouveauNutriment = False
                End If
            End If

            If nouveauNutriment Then
                'pas de nutriment trouve a la destination
                'creation d'un nouveau nutriment
                Dim nouveauProduitNutriment As NutrimentProduitCommun = NewNutrimentDestination()
                CopierProprietesNutriments(nutrimentProduitInterm, nouveauProduitNutriment)

                ' Any product code copied by reflection from the source row is replaced here with
                ' the destination's code.
                nouveauProduitNutriment.SetCodeProduit(destination.GetCode)
                nouveauProduitNutriment.SetCodeEntite()
                nouveauProduitNutriment.Gere_par = GerePar(False)
                nouveauProduitNutriment.Statut = 1

                'log
                nutrimentsModifies = LogNutriements(nouveauProduitNutriment, nutrimentPrecedent, nutrimentsModifies)
                'record

                Try
                    ' A failed insert is logged and the loop goes on with the next nutrient.
                    _repositoryNutrimentDestination.Create(nouveauProduitNutriment)
                Catch ex As Exception
                    Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                End Try
            End If
        Next

    End Sub

    Public Sub SupprimerObjectifs(ByVal destination As ProduitCommun)
        _repositoryDestination.SupprimerObjectifs(destination.GetCode)

    End Sub

    Public Sub SupprimerTypesFourrage(destination As ProduitCommun)
        _repositoryDestination.SupprimerTypesFourrage(destination.GetCode)
    End Sub

    ''' <summary>
    ''' Objectives are always replaced as a whole, whatever produitFetiche says: the destination's
    ''' rows are deleted first, then one row is created per objective code read from the source.
    ''' </summary>
    Public Sub TransfertObjectifs()
        SupprimerObjectifs(destination)
        Dim listeObjectifs As List(Of Integer)

        Select Case GetLocationSource()
            Case Declarations.Location.ELEVEUR
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduit
                listeObjectifs = repertoireProduit.GetListeObjectifs(source.GetCode, CODE_TECHNICIEN_BASE, CODE_REGION_BASE)

            Case Declarations.Location.REGIONAL
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduitRegional
                listeObjectifs = repertoireProduit.GetListeObjectifs(source.GetCode, CType(source, ProduitRegional).Code_region, 0)

            Case Declarations.Location.NATIONAL
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduitNational
                listeObjectifs = repertoireProduit.GetListeObjectifs(source.GetCode, CODE_PAYS_BASE, 0)

            Case Declarations.Location.MONDIAL
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduitMondial
                listeObjectifs = repertoireProduit.GetListeObjectifs(source.GetCode, 0, 0)

            Case Else
                listeObjectifs = Nothing
        End Select

        ' Each integer is an objective code; the new row is tied to the destination product and
        ' gets Statut 1.
        For Each objectifMineral As Integer In listeObjectifs
            Dim nouveauProduitObjectif As ProduitCommunObjectifMineral = NewObjectifDestination()
            nouveauProduitObjectif.SetCodeProduit(destination.GetCode)
            nouveauProduitObjectif.SetCodeEntite()
            nouveauProduitObjectif.Code_objectif_mineral = objectifMineral
            nouveauProduitObjectif.Statut = 1

            Try
                _repositoryObjectifsDestination.Create(nouveauProduitObjectif)
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Forage types follow the same delete-then-recreate pattern as the objectives, one row per
    ''' type code read from the source.
    ''' </summary>
    Public Sub TransfertTypesFourrage()
        SupprimerTypesFourrage(destination)
        Dim listeTypesFourrage As List(Of Integer)

        Select Case GetLocationSource()

            Case Declarations.Location.ELEVEUR
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduit
                listeTypesFourrage = repertoireProduit.GetListeTypesFourrage(source.GetCode, CODE_TECHNICIEN_BASE, CODE_REGION_BASE)

            Case Declarations.Location.REGIONAL
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduitRegional
                listeTypesFourrage = repertoireProduit.GetListeTypesFourrage(source.GetCode, CType(source, ProduitRegional).Code_region, 0)
            Case Declarations.Location.NATIONAL
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduitNational
                listeTypesFourrage = repertoireProduit.GetListeTypesFourrage(source.GetCode, CODE_PAYS_BASE, 0)

            Case Declarations.Location.MONDIAL
                Dim repertoireProduit As IRepositoryProduit = New RepositoryProduitMondial
                listeTypesFourrage = repertoireProduit.GetListeTypesFourrage(source.GetCode, 0, 0)
            Case Else
                listeTypesFourrage = Nothing
        End Select

        For Each typeFourrage As Integer In listeTypesFourrage
            Dim nouveauProduitTypeFourrage As ProduitCommunTypeFourrage = NewTypeFourrageDestination()
            nouveauProduitTypeFourrage.SetCodeProduit(destination.GetCode)
            nouveauProduitTypeFourrage.SetCodeEntite()
            nouveauProduitTypeFourrage.Code_type_fourrage = typeFourrage
            nouveauProduitTypeFourrage.Statut = 1

            Try
                _repositoryTypesFourrageDestination.Create(nouveauProduitTypeFourrage)
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Linear search that returns the first entry with the given Code_nutriment, or Nothing; when
    ''' codes repeat, only the first match is seen.
    ''' </summary>
    Private Function RenvoieNutriment(ByVal codeNutriment As Integer, ByVal listeNutriments As List(Of NutrimentProduitCommun)) As NutrimentProduitCommun
        For idx As Integer = 0 To listeNutriments.Count - 1
            If listeNutriments(idx).Code_nutriment = codeNutriment Then
                Return listeNutriments(idx)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Each entry with a non-Nothing Valeur becomes a new row. Valeur_precedente comes from the
    ''' entry's ValeurDestination, and Gere_par is kept from the entry instead of being taken from
    ''' GerePar.
    ''' </summary>
    Private Sub TransfertNutrimentsDestination()
        For Each nutrimentEditionDestination As Nutriment In listeNutrimentsDestination
            If Not IsNothing(nutrimentEditionDestination.Valeur) Then
                Dim nouveauProduitNutriment As NutrimentProduitCommun = NewNutrimentDestination()
                CopierProprietesNutriments(nutrimentEditionDestination, nouveauProduitNutriment)
                'si on est sur un produit destination qui existe, on recupere la valeur du produit courant avant update
                'si produit nouveau --> alors il n'y a pas de valeur avant update
                nouveauProduitNutriment.Valeur_precedente = nutrimentEditionDestination.ValeurDestination
                Dim nutrimentAmeliore As Boolean = (nutrimentEditionDestination.CouleurDestination <> 0)
                nouveauProduitNutriment.Gere_par = nutrimentEditionDestination.Gere_par
                nouveauProduitNutriment.Statut = 1
                nouveauProduitNutriment.SetCodeProduit(destination.GetCode)
                nouveauProduitNutriment.SetCodeEntite()

                Try
                    _repositoryNutrimentDestination.Create(nouveauProduitNutriment)
                Catch ex As Exception

                    Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one report line per logged nutrient and returns whether the header has been written,
    ''' so the caller feeds that result into the next call. With a previous row, a line appears only
    ''' when IsEquals finds the values different, and the old value is saved in Valeur_precedente.
    ''' Without a previous row, a line appears only when Valeur converts to True, so a value of 0
    ''' produces no line.
    ''' </summary>
    Private Function LogNutriements(ByVal newNutriment As NutrimentProduitCommun, ByVal nutrimentPrecedent As NutrimentProduitCommun, ByVal nutrimentsModifies As Boolean) As Boolean
        Dim nomNutriment As String

        If Not IsNothing(nutrimentPrecedent) Then
            If Not IsEquals(newNutriment.Valeur, nutrimentPrecedent.Valeur) Then
                newNutriment.Valeur_precedente = nutrimentPrecedent.Valeur
                If Not nutrimentsModifies Then
                    nutrimentsModifies = True
                    myLogger.Log(vbNewLine)
                    myLogger.Log(vbTab & Traduire("Nutriments mis a jour") & " : ")
                End If
                myLogger.Log(vbNewLine & vbTab & vbTab)
                myLogger.Log(RenvoieNom(CType(newNutriment.Code_nutriment, String), "NUTRIMENT") & " : " & vbTab)
                myLogger.Log(newNutriment.Valeur_precedente)
                myLogger.Log(" --> ")
                If Not IsNothing(newNutriment.Valeur) Then
                    myLogger.Log(newNutriment.Valeur)
                Else
                    myLogger.Log("Aucune")
                End If

            End If
        ElseIf Not IsNothing(newNutriment.Valeur) AndAlso newNutriment.Valeur Then
            If Not nutrimentsModifies Then
                nutrimentsModifies = True
                myLogger.Log(vbNewLine)
                myLogger.Log(vbTab & Traduire("Nutriments mis a jour") & " : ")
            End If
            myLogger.Log(vbNewLine & vbTab & vbTab)
            myLogger.Log(RenvoieNom(CType(newNutriment.Code_nutriment, String), "NUTRIMENT") & " : " & vbTab)
            myLogger.Log("Aucune")
            myLogger.Log(" --> ")
            myLogger.Log(newNutriment.Valeur)

        End If

        Return nutrimentsModifies
    End Function

    ''' <summary>
    ''' Maps the runtime type of source to its level, testing Produit first; any other type falls
    ''' back to ELEVEUR.
    ''' </summary>
    Private Function GetLocationSource() As Declarations.Location
        If TypeOf source Is Produit Then
            Return Declarations.Location.ELEVEUR
        ElseIf TypeOf source Is ProduitRegional Then
            Return Declarations.Location.REGIONAL
        ElseIf TypeOf source Is ProduitNational Then
            Return Declarations.Location.NATIONAL
        ElseIf TypeOf source Is ProduitMondial Then
            Return Declarations.Location.MONDIAL
        End If

        Return Declarations.Location.ELEVEUR

    End Function

    ''' <summary>
    ''' Copies, by name, each public property of the source onto a writable destination property of
    ''' the same name. It skips Nom, any name containing code_produit, and names starting with prix
    ''' unless majPrix is True. Names are compared in lower case, so "Prix_achat" is skipped when
    ''' majPrix is False. A failing property shows a message box, and the loop moves on to the next
    ''' one.
    ''' </summary>
    Private Sub CopierProprietes()
        Dim propertyInfos As Reflection.PropertyInfo() = source.GetType().GetProperties()

        For Each pInfo As Reflection.PropertyInfo In propertyInfos
            'transfert que des proprietes d'update du produit de la source dans le produit destination
            Try
                Dim copie As Boolean = True
                If LCase(pInfo.Name) = "nom" Then
                    copie = False
                End If
                If Not majPrix AndAlso Left(LCase(pInfo.Name), 4) = "prix" Then
                    copie = False
                End If

                If LCase(pInfo.Name).Contains("code_produit") Then
                    copie = False
                End If

                If copie Then
                    Dim propertyDestination As Reflection.PropertyInfo = destination.GetType().GetProperty(pInfo.Name)
                    If Not IsNothing(propertyDestination) Then
                        If propertyDestination.CanWrite Then
                            propertyDestination.SetValue(destination, pInfo.GetValue(source, Nothing), Nothing)
                        End If
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Applies the same name-matched reflection copy as CopierProprietes with no exclusions, so the
    ''' source can be a stored nutrient row or a Nutriment entry. The callers set the product code,
    ''' codeentite, Statut and Gere_par after this copy.
    ''' </summary>
    Private Sub CopierProprietesNutriments(ByVal nutrimentSource As Object, ByVal nutrimentDestination As NutrimentProduitCommun)
        Dim propertyInfos As Reflection.PropertyInfo() = nutrimentSource.GetType().GetProperties()

        For Each pInfo As Reflection.PropertyInfo In propertyInfos
            'transfert que des proprietes d'update du nutriment source dans le nutriment destination
            Try
                Dim copie As Boolean = True


                If copie Then
                    Dim propertyDestination As Reflection.PropertyInfo = nutrimentDestination.GetType().GetProperty(pInfo.Name)
                    If Not IsNothing(propertyDestination) Then
                        If propertyDestination.CanWrite Then
                            propertyDestination.SetValue(nutrimentDestination, pInfo.GetValue(nutrimentSource, Nothing), Nothing)
                        End If
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        Next


    End Sub

End Class
