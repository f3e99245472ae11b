''' <summary>
''' Nutrient codes named by the callers after the nutrient's abbreviation. The codes live in the
''' NUTRIMENT table, so each is read there by that abbreviation.
''' </summary>
Public NotInheritable Class NUTRIMENT_MINERAUX_ET_VITAMINES
    Public Shared ReadOnly Property ZNO As Integer
        Get
            Return NutrimentRepository.GetCodeByAbbreviation("ZNO")
        End Get
    End Property
    Public Shared ReadOnly Property ZNOI As Integer
        Get
            Return NutrimentRepository.GetCodeByAbbreviation("ZNOI")
        End Get
    End Property
    Public Shared ReadOnly Property ZNOG As Integer
        Get
            Return NutrimentRepository.GetCodeByAbbreviation("ZNOG")
        End Get
    End Property
    Public Shared ReadOnly Property ZNOO As Integer
        Get
            Return NutrimentRepository.GetCodeByAbbreviation("ZNOO")
        End Get
    End Property
End Class

Public NotInheritable Class EnumNutriments
    Public Shared ReadOnly Property TMB As Integer
        Get
            Return NutrimentRepository.GetCodeByAbbreviation("TMB")
        End Get
    End Property
End Class
