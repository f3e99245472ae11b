Imports LansaTro.Evremex.Model

Namespace Evremex.Repository
    ''' <summary>
    ''' No member here reads or returns data; each call raises NotImplementedException.
    ''' </summary>
    Public Class NutrimentsMockRepository
        Implements INutrimentsRepository


        ''' <summary>
        ''' GetListBaseReference raises even though it takes no arguments, so no input avoids the
        ''' exception.
        ''' </summary>
        Public Function GetListBaseReference() As System.Collections.Generic.List(Of Model.EvremexBaseReference) Implements INutrimentsRepository.GetListBaseReference
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Global.LansaTro.Nutriment names the root-namespace type, distinct from the Model.Nutriment
        ''' returned by the other members.
        ''' </summary>
        Public Function GetListeNutriments() As System.Collections.Generic.List(Of Global.LansaTro.Nutriment) Implements INutrimentsRepository.GetListeNutriments
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' The values list is typed with Model.Nutriment, not the root-namespace Nutriment of
        ''' GetListeNutriments.
        ''' </summary>
        Public Function GetListeNutrimentsValeurs() As System.Collections.Generic.List(Of Model.Nutriment) Implements INutrimentsRepository.GetListeNutrimentsValeurs
            Throw New NotImplementedException
        End Function


        ''' <summary>
        ''' Any base and formule, Nothing included, leads to NotImplementedException before either
        ''' argument is read.
        ''' </summary>
        Public Function GetListNutriments(base As Model.Base, formule As Model.Formule) As System.Collections.Generic.List(Of Model.Nutriment) Implements INutrimentsRepository.GetListNutriments
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' SauvegarderNutriments never returns its Boolean, so a caller cannot tell success from
        ''' failure with this mock and gets the exception instead.
        ''' </summary>
        Public Function SauvegarderNutriments(mineralEvremex As Model.MineralEvremex) As Boolean Implements INutrimentsRepository.SauvegarderNutriments
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Importing nutrient lines raises before listeLignesFichier is read, so an empty list
        ''' raises too.
        ''' </summary>
        Public Function EnregistreListeNutriments(listeLignesFichier As System.Collections.Generic.List(Of EvremexLigne)) As Boolean Implements INutrimentsRepository.EnregistreListeNutriments
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
