''' <summary>
''' Provides, for one production and race, the indicators returned by
''' IndicateurProductionRepository.GetListeCodesOptiphibre with duplicates removed. The constructor
''' sets both codes, and the property reads them on every access.
''' </summary>
Public Class OptipHibreViewModel

  Public Property CodeProduction As Integer
  Public Property CodeRace As Integer

  Public Sub New(codeProduction As Integer, codeRace As Integer)
    Me._codeProduction = codeProduction
    Me._codeRace = codeRace
  End Sub

  Public ReadOnly Property GetListeElements() As List(Of IndicateurProduction)
    Get
      Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

      Try
        ' The repository is queried again on each Get, with 0 passed as the third argument.
        Dim liste As List(Of IndicateurProduction) = IndicateurProductionRepository.GetListeCodesOptiphibre(Me.CodeProduction, Me.CodeRace, 0)


        Dim listeIndicateurs As New List(Of IndicateurProduction)
        Dim listeCodesIndicateurs As New List(Of Integer)
        ' Keeps the first indicator for each Code_indicateur in query order and drops later
        ' duplicates; for example, codes 4, 7, 4 give 4, 7.
        For Each indic As IndicateurProduction In liste
          If Not listeCodesIndicateurs.Contains(indic.Code_indicateur) Then
            listeIndicateurs.Add(indic)
            listeCodesIndicateurs.Add(indic.Code_indicateur)
          End If
        Next

        Return listeIndicateurs
      Catch ex As Exception
        Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        ' On error this returns Nothing rather than an empty list, so callers must check for it.
        Return Nothing
      End Try

    End Get
  End Property

End Class
