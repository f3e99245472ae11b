' Converts EvremexTonnageRegional rows into Volume model objects. Each public method opens its own
' EvremexDataContext, loads rows, and closes the context before mapping them through the
' overloaded DbContextToModel pair. The list overload delegates each row to the single-row
' overload. Errors are logged and turned into Nothing for the caller.
Imports LansaTro.Evremex.Repository
Imports LansaTro.Evremex.Model


Namespace Evremex.Repository

    ''' <summary>
    ''' Reads volume tiers from EvremexTonnageRegional, limited to module 8 and the base region.
    ''' </summary>
    Public Class VolumeRegionalRepository
        Implements IVolumeRepository

        Public Function GetListeVolumes() As List(Of Volume) Implements IVolumeRepository.GetListeVolumes
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim dbVolumes As List(Of EvremexTonnageRegional)
            Try
                Using db = New EvremexDataContext()
                    ' Only rows with Affiche set are kept, sorted ascending by Mini. ToList loads
                    ' them before the context is disposed.
                    dbVolumes = (From volume In db.EvremexTonnageRegional Where (volume.Affiche And volume.Code_module_regional = 8 And volume.Code_region = Declarations.CODE_REGION_BASE) Select volume Order By volume.Mini).ToList
                End Using
                Return DbContextToModel(dbVolumes)
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Despite its name, nom is compared with the Code_evremex_tonnage_regional key, not with
        ''' the Nom column.
        ''' </summary>
        Public Function GetVolumeByValeur(nom As Integer) As Volume Implements IVolumeRepository.GetVolumeByValeur
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Try
                Dim dbvolume As EvremexTonnageRegional

                Using db = New EvremexDataContext()

                    ' SingleOrDefault gives Nothing when no row matches and throws when several
                    ' do. That throw lands in the Catch, which also returns Nothing.
                    dbvolume = (From volume In db.EvremexTonnageRegional Where (volume.Code_evremex_tonnage_regional = nom) And (volume.Code_module_regional = 8) And (volume.Code_region = Declarations.CODE_REGION_BASE) Select volume).SingleOrDefault
                End Using
                Return DbContextToModel(dbvolume)
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return Nothing
            End Try

        End Function


        Private Function DbContextToModel(dbContext As EvremexTonnageRegional) As Volume

            If Not IsNothing(dbContext) Then
                ' Copies only three columns, with Cout becoming Prix. Mini and any other columns
                ' are not carried into Volume.
                Return New Volume With {
                    .Code = dbContext.Code_evremex_tonnage_regional,
                    .Nom = dbContext.Nom,
                    .Prix = dbContext.Cout
                }
            Else
                Return Nothing
            End If
        End Function

        Private Function DbContextToModel(ByVal dbcontext As List(Of EvremexTonnageRegional)) As List(Of Volume)
            If Not IsNothing(dbcontext) Then

                Dim list As New List(Of Volume)
                ' Rows map one to one, so the result keeps the input's count and Mini order.
                For Each element As EvremexTonnageRegional In dbcontext
                    list.Add(DbContextToModel(element))
                Next
                Return list
            Else
                ' A Nothing input gives Nothing, while an empty input list gives an empty list.
                Return Nothing
            End If
        End Function

    End Class

End Namespace
