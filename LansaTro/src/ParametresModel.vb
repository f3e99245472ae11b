''' <summary>
''' Loads, compares and saves one breeder's parameters for one workshop.
''' ChargerListeParametreAtelierElevage must run first. It builds a reference list from storage and
''' a parallel list of copies, and it returns the copies for editing. ModificationApportee compares
''' the two lists position by position. SauvegarderParametres writes the edited list back.
''' </summary>
Public Class ParametresModel
    ''' <summary>
    ''' The two lists always have the same length and order after a load, and each position in one
    ''' matches the same position in the other.
    ''' </summary>
    Private ParametreEnCours As New List(Of ParametreAtelierElevage)
    Private ParametreSource As New List(Of ParametreAtelierElevage)
    Private _atelierEnCours As Atelier
    Private _eleveurEnCours As Eleveur
    Public Property AtelierEnCours() As Atelier
        Get
            Return _atelierEnCours
        End Get
        Set(ByVal value As Atelier)
            _atelierEnCours = value
        End Set
    End Property
    Public Property EleveurEnCours() As Eleveur
        Get
            Return _eleveurEnCours
        End Get
        Set(ByVal value As Eleveur)
            _eleveurEnCours = value
        End Set
    End Property
    Public Sub New(ByVal eleveur As Eleveur, ByVal atelier As Atelier)
        EleveurEnCours = eleveur
        AtelierEnCours = atelier
    End Sub

    Public Function ChargerListeParametreAtelierElevage() As List(Of ParametreAtelierElevage)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Both lists are replaced at the start of each load, so a reload throws away earlier
            ' edits and the earlier reference values.
            ParametreEnCours = New List(Of ParametreAtelierElevage)
            ParametreSource = New List(Of ParametreAtelierElevage)
            Dim ListeParametreAtelier As List(Of ParametreAtelier) = BaseRepository.ParametreAtelierRepository.GetListeElementsByCodeAtelier(AtelierEnCours.Code_atelier)

            For Each parametreAtelier As ParametreAtelier In ListeParametreAtelier
                Dim codeParametre As Integer = parametreAtelier.Code_parametre
                Dim parametreAtelierElevage As ParametreAtelierElevage = BaseRepository.ParametreAtelierElevageRepository.GetElement(AtelierEnCours.Code_atelier, codeParametre, EleveurEnCours.Code_eleveur)
                If IsNothing(parametreAtelierElevage) Then
                    ' A workshop parameter with no stored value for this breeder gets a default
                    ' entry owned by the base technician and region, with its ParametreX
                    ' definition looked up by code.
                    parametreAtelierElevage = New ParametreAtelierElevage With {.Code_parametre = codeParametre, .Code_eleveur = EleveurEnCours.Code_eleveur, .Code_atelier = AtelierEnCours.Code_atelier, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, .ParametreX = ParametreViewModel.GetElementByCode(codeParametre)}
                End If
                ParametreSource.Add(parametreAtelierElevage)
            Next

            For i As Integer = 0 To ParametreSource.Count - 1
                Dim connexion As New ParametreAtelierElevage
                ' Each entry is copied into a new object, so edits made through the returned list
                ' do not touch the reference entry that the comparison needs.
                connexion.CopyFrom(ParametreSource(i))
                ParametreEnCours.Add(connexion)
            Next

            Return ParametreEnCours
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Returns Nothing on failure, and the two lists may be partly filled at that point.
            Return Nothing
        End Try
    End Function

    Public Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Stops at the first pair that differs and returns True. If nothing has been loaded, both
        ' lists are empty and the result is False.
        For i As Integer = 0 To ParametreEnCours.Count - 1
            If Not ParametreEnCours(i).EstEgal(ParametreSource(i)) Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Function SauvegarderParametres() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Sends the whole edited list, not only the entries that changed, with the user and
            ' region codes taken from the breeder.
            Return BaseRepository.ParametreAtelierElevageRepository.SauvegarderParametres(ParametreEnCours, AtelierEnCours.Code_atelier, EleveurEnCours.Code_eleveur, EleveurEnCours.Code_user, EleveurEnCours.Code_region_user)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' Any exception is logged and reported as False, the same result as a failed save.
            Return False
        End Try
    End Function
End Class
