Namespace Evremex.Repository
''' <summary>
''' Classe qui étend l'implémentation standard de l'interface IEleveurRepository pour evremex, car il y a un mediateur supplémentaire manipulé
''' Initialement développé pour fonctionner avec le référentiel régional, mais alors il y avait trop de confusion
''' SI un dans seul un atelier dans lequel on a un paramètre "ZA utilisée", le technicien a accés à l'extrait de plan de masse technicien de cet atelier
''' </summary>
''' <remarks>Lorsqu'on se base sur les paramètres attachés au couple atelier x application, il est préférable d'utiliser EvremexEleveurRepository</remarks>
Public Class EleveurRegionalRepository
    Implements IEleveurRepository

    ''' <summary>
    ''' The farmers of the base technician and region that have a workshop with a regional Evremex
    ''' usage rate in the current application, sorted by name. Nothing on error.
    ''' </summary>
    Public Function ChargerListeEleveursEvremex() As List(Of Eleveur) Implements IEleveurRepository.ChargerListeEleveursEvremex
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using db As New EvremexDataContext()
                Dim listeEleveurs = (From sourceEleveur In db.Eleveur From source In db.AtelierEleveur From sourceME In db.EvremexModeEmploiRegional Where sourceEleveur.Code_eleveur = source.Code_eleveur And sourceEleveur.Code_user = source.Code_user And sourceEleveur.Code_region_user = source.Code_region_user And source.Code_atelier = sourceME.Code_atelier And sourceME.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE And sourceME.Code_region = CODE_REGION_BASE Select sourceEleveur).Distinct.ToList
                Return listeEleveurs.OrderBy(Function(x) x.Nom).ToList
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retourne la liste des ateliers d'un éleveur
    ''' Se base sur la présence de paramétrage régional du Evremex
    ''' </summary>
    ''' <param name="eleveurChoisi">Eleveur choisi</param>
    ''' <returns>la liste des ateliers</returns>
    Public Function ChargerListeAteliers(eleveurChoisi As Integer) As List(Of Atelier) Implements IEleveurRepository.ChargerListeAteliers
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Using db As New EvremexDataContext()
                ' The join on Code_atelier keeps only this farmer's units that have a regional row
                ' for the current application in the base region. A unit with several such rows
                ' would be listed several times, which Distinct removes.
                Dim listeAtelierEvremex = (From source In db.AtelierEleveur From sourceME In db.EvremexModeEmploiRegional Where source.Code_atelier = sourceME.Code_atelier And sourceME.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE And source.Code_eleveur = eleveurChoisi And sourceME.Code_region = CODE_REGION_BASE Select source.AtelierX).Distinct.ToList
                ' Sorting is done in memory, on the list already loaded.
                Return listeAtelierEvremex.OrderBy(Function(x) x.NomTraduction).ToList 'car freeze du tri in linq
            End Using
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' On any error the caller gets Nothing, not an empty list, so callers must test for
            ' Nothing.
            Return Nothing
        End Try
    End Function

#Region "Parametrage Atelier"
    ''' <summary>
    ''' Set ou insere le paramètre du nombre d'animaux dans cet atelier
    ''' </summary>
    ''' <param name="eleveur">Eleveur</param>
    ''' <param name="atelier">Atelier en cours</param>
    ''' <param name="nbAnimaux">Nombre d'animaux</param>
    Public Sub SetNBAnimaux(eleveur As Eleveur, atelier As Atelier, nbAnimaux As Integer) Implements IEleveurRepository.SetNBAnimaux
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Using db As New EvremexDataContext()
                ' This must use the same key as GetNBAnimaux, including Code_parametre = 1. If two
                ' rows match, SingleOrDefault throws, the error is logged and passed on to the
                ' caller, and nothing is saved.
                Dim parametreNBAnimaux = (From source In db.ParametreAtelierElevage Where source.Code_atelier = atelier.Code_atelier And source.Code_eleveur = eleveur.Code_eleveur And source.Code_user = eleveur.Code_user And source.Code_region_user = eleveur.Code_region_user And source.Code_parametre = 1).SingleOrDefault
                If Not IsNothing(parametreNBAnimaux) Then
                    parametreNBAnimaux.Valeur = nbAnimaux                                ' on met à jour la valeur
                    parametreNBAnimaux.Statut = CByte(2) ' on marque l'objet comme modifié non synchronisé

                    db.SubmitChanges()
                Else
                    ' A new row gets Statut 1, while an update of an existing row gets 2.
                    Dim objet = New ParametreAtelierElevage With {.Code_atelier = atelier.Code_atelier,
                                                                  .Code_eleveur = eleveur.Code_eleveur,
                                                                       .Code_parametre = 1,
                                                                       .Code_user = eleveur.Code_user,
                                                                       .Code_region_user = eleveur.Code_region_user,
                                                                       .Valeur = nbAnimaux,
                                                                       .Statut = CByte(1)}

                    db.ParametreAtelierElevage.InsertOnSubmit(objet)
                    db.SubmitChanges()
                End If
            End Using

        Catch ex As Exception
            ' The error is logged, then passed on so the caller knows the save failed.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Retourne le paramètre du nombre d'animaux dans cet atelier
    ''' </summary>
    ''' <param name="eleveur">Eleveur</param>
    ''' <param name="atelier">Atelier</param>
    ''' <returns>Paramètre nb animaux</returns>
    Public Function GetNBAnimaux(eleveur As Eleveur, atelier As Atelier) As Integer Implements IEleveurRepository.GetNBAnimaux
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            Dim valeur As Integer = 0
            Using db As New EvremexDataContext()
                Dim NBAnimaux = (From source In db.ParametreAtelierElevage Where source.Code_atelier = atelier.Code_atelier And source.Code_eleveur = eleveur.Code_eleveur And source.Code_user = eleveur.Code_user And source.Code_region_user = eleveur.Code_region_user And source.Code_parametre = 1).SingleOrDefault
                If Not IsNothing(NBAnimaux) Then
                    ' Val reads leading digits and gives 0 for text that does not start with a
                    ' number. CInt then rounds to the nearest even value on a tie, e.g. "2.5"
                    ' gives 2 and "3.5" gives 4.
                    valeur = CInt(Val(NBAnimaux.Valeur))
                End If

            End Using
            Return valeur
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' A 0 here cannot be told apart from a unit with no stored count.
            Return 0
        End Try
    End Function
#End Region

End Class
End Namespace
