''' <summary>
''' The corrections and methods a ration is calculated with: the protein system, energy in UFL or
''' UFV, the Cristal System method and the optional corrections. RenvoieCodeUFL and
''' RenvoieCodeMAT give the nutrient codes (CodesNutriments) that carry the energy and the
''' protein values for these choices.
''' </summary>
Public Class CorrectionsCalcul
    Implements ICloneable

    Public Property SystemeProteique As SystemeProteique
    Public Property UFL As Boolean
    Public Property CristalSystem As Boolean
    Public Property CorrUflPv As Boolean
    Public Property CorrUflMat As Boolean
    Public Property CorrUflAgi As Boolean
    Public Property EffetGpH As Boolean
    Public Property CiGpH As Boolean
    Public Property CIIngestibilite As Boolean
    Public Property PCaOpti As Boolean
    Public Property MprcMPIc As Boolean

    ''' <summary>Every protein system has one value but PDIN-PDIE, which has two.</summary>
    Public ReadOnly Property SystemeProteiqueUnique As Boolean
        Get
            Return SystemeProteique <> SystemeProteique.PDINPDIE
        End Get
    End Property

    ''' <summary>UFL (10) or, when the ration is counted in UFV, UFV (11).</summary>
    Public Function RenvoieCodeUFL() As Integer
        Return If(UFL, CodesNutriments.UFL, CodesNutriments.UFV)
    End Function

    ''' <summary>PDIN and PDIE (71, 72), PMS (137), MAT (73) or MA-Eff (145).</summary>
    Public Function RenvoieCodeMAT() As List(Of Integer)
        Select Case SystemeProteique
            Case SystemeProteique.PMS
                Return New List(Of Integer) From {CodesNutriments.PMS}
            Case SystemeProteique.MAT
                Return New List(Of Integer) From {CodesNutriments.MAT}
            Case SystemeProteique.MAEff
                Return New List(Of Integer) From {CodesNutriments.MaEff}
            Case Else
                Return New List(Of Integer) From {CodesNutriments.PDIN, CodesNutriments.PDIE}
        End Select
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
