' Shared lookups for three kinds of criteria (general, economic and breeding), with the add,
' modify, delete, create and open steps left to subclasses. GetListeElements picks a table from
' Declarations.db by TypeCritere, loads every row and returns the rows sorted by NomTraduction.
' GetElementByCode fetches one row of the chosen table by its code column. Both log entry through
' LOGGER; if an exception occurs, they log it and return Nothing, so callers must cope with a
' Nothing result.
Imports System.Reflection

Public MustInherit Class CritereViewModel
    Implements IViewModel

#Region "Proprietes"

    ''' <summary>
    ''' codeTypeRation and codeProduction only affect the Critere case; the other two cases ignore
    ''' them. An unknown TypeCritere returns Nothing without any logging.
    ''' </summary>
    Public Shared ReadOnly Property GetListeElements(ByVal critere As Declarations.TypeCritere, ByVal codeTypeRation As Integer, ByVal codeProduction As Integer) As System.Collections.IList
        Get

            Select Case critere
                Case Declarations.TypeCritere.Critere

                    Call LOGGER.EcritFunctionName(MethodInfo.GetCurrentMethod)

                    Try
                        Dim listeCriteres As List(Of Critere)

                        ' ToList materializes the rows, so the setters in the loop below change
                        ' the same objects that are then sorted and returned.
                        listeCriteres = (From x In Declarations.db.Critere Select x).ToList

                        ' Every criterion receives the ration type and production codes before
                        ' sorting, so NomTraduction and related members can depend on that
                        ' context.
                        For Each elementCritere As Critere In listeCriteres
                            elementCritere.SetCodeTypeRation(codeTypeRation)
                            elementCritere.SetCodeProduction(codeProduction)
                        Next

                        'Tri par ordre alphabétique
                        Return (From x In listeCriteres Order By x.NomTraduction).ToList

                    Catch ex As Exception
                        Call LOGGER.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                        Return Nothing
                    End Try

                Case Declarations.TypeCritere.CritereEconomique

                    Call LOGGER.EcritFunctionName(MethodInfo.GetCurrentMethod)

                    Try
                        Dim listeCriteres As List(Of CritereEconomique)

                        ' There is no per-item context here: rows are loaded as they are and only
                        ' sorted in memory.
                        listeCriteres = (From x In Declarations.db.CritereEconomique Select x).ToList

                        'Tri par ordre alphabétique 
                        Return (From x As CritereEconomique In listeCriteres Order By x.NomTraduction).ToList

                    Catch ex As Exception
                        Call LOGGER.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                        Return Nothing
                    End Try

                Case Declarations.TypeCritere.CritereElevage

                    Call LOGGER.EcritFunctionName(MethodInfo.GetCurrentMethod)

                    Try
                        Dim listeCriteres As List(Of CritereElevage)

                        listeCriteres = (From x In Declarations.db.CritereElevage Select x).ToList

                        'Tri par ordre alphabétique 
                        Return (From x As CritereElevage In listeCriteres Order By x.NomTraduction).ToList

                    Catch ex As Exception
                        Call LOGGER.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
                        Return Nothing
                    End Try

                Case Else
                    Return Nothing

            End Select

        End Get
    End Property

    ''' <summary>
    ''' Through IViewModel, the list is always general criteria with both context codes set to 0.
    ''' The shared, parameterized version stays reachable through the class name.
    ''' </summary>
    Private ReadOnly Property IViewModel_GetListeElements As System.Collections.IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements(Declarations.TypeCritere.Critere, 0, 0)
        End Get
    End Property

#End Region

#Region "Methodes"

    Public MustOverride Function AjouterElement() As Boolean Implements IViewModel.AjouterElement

    Public MustOverride Function ModifierElement() As Boolean Implements IViewModel.ModifierElement

    Public MustOverride Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee

    ''' <summary>
    ''' Returns Object because each subclass decides which criterion type it creates or opens.
    ''' </summary>
    Public MustOverride Function CreateNewCritere() As Object

    Public MustOverride Function OpenCritere(ByVal critereChoisi As Object) As Object

    Public Shared Function GetElementByCode(ByVal codeElement As Integer, ByVal critere As Declarations.TypeCritere) As Object
        Call LOGGER.EcritFunctionName(MethodInfo.GetCurrentMethod)

        Try
            Select Case critere
                Case Declarations.TypeCritere.Critere

                    ' SingleOrDefault gives Nothing when no row has this code. It throws if
                    ' several rows match, and that exception is caught and logged below.
                    Return (From x In Declarations.db.Critere Where x.Code_critere = codeElement Select x).SingleOrDefault

                Case Declarations.TypeCritere.CritereEconomique

                    Return (From x In Declarations.db.CritereEconomique Where x.Code_critere_economique = codeElement Select x).SingleOrDefault

                Case Declarations.TypeCritere.CritereElevage

                    Return (From x In Declarations.db.CritereElevage Where x.Code_critere_elevage = codeElement Select x).SingleOrDefault

                Case Else
                    Return Nothing
            End Select

        Catch ex As Exception
            Call LOGGER.ErrorMessage(ex, MethodInfo.GetCurrentMethod)
        End Try

        ' Reached only after a caught exception, since every Select Case branch returns.
        Return Nothing

    End Function

    ''' <summary>
    ''' The list holds the criteria to delete. The optional test flag defaults to False.
    ''' </summary>
    Public MustOverride Function SupprimerElement(ByVal listeCriteres As System.Collections.IList, Optional ByVal test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement

    Public MustOverride Function SupprimerTraduction(ByVal codeCritere As Integer) As Boolean Implements IViewModel.SupprimerTraduction

#End Region

End Class
