' Edits, creates and deletes family records through the shared db context, using the same pattern
' as the species screen. It keeps two Famille objects: a working copy the caller edits and a
' source object that db inserts or tracks. The constructor creates both, so the methods can run
' before CreateNewFamille or OpenFamille. A family is deleted only when no Espece row refers to
' its code. In that case its translation rows and the family row are each committed immediately.
Imports System.Data.Linq.SqlClient


Public Class FamilleViewModel
    Implements IViewModel

    Private _familleEnCours As Famille
    Private _familleSource As Famille

    Public Sub New()
        ' Both objects start blank, so ModificationApportee returns False until the caller edits
        ' something.
        _familleEnCours = New Famille
        _familleSource = New Famille
    End Sub


    Public Shared Function GetListeElements() As List(Of Famille)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try

            Return (From el In db.Famille
                    Order By el.Nom
                    Select el).ToList().OrderBy(Function(x) x.NomTraduction).ToList()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Returns Nothing on failure; callers must allow for Nothing instead of an empty list.
            Return Nothing
        End Try
    End Function
    Private ReadOnly Property IViewModel_GetListeElements() As System.Collections.IList Implements IViewModel.GetListeElements
        Get
            Return FamilleViewModel.GetListeElements
        End Get
    End Property


    ''' <summary>
    ''' AjouterElement
    ''' </summary>
    ''' <returns>Renvoie false en cas d'erreur</returns>
    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _familleEnCours.Valider() Then
            ' The code is set before the copy, so the inserted source and the translation row both
            ' use it.
            _familleEnCours.SetCodeFamille()
            _familleEnCours.Statut = 1
            _familleSource.CopyFrom(_familleEnCours)
            ' The source is queued, not the working copy, so the caller's object stays outside
            ' db's tracking.
            db.Famille.InsertOnSubmit(_familleSource)
            Try
                db.SubmitChanges()
                'Ajout des valeurs par defaut a la table Traduction
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    ' The translation row is keyed by the code, Nom and "FAMILLE", matching
                    ' SupprimerTraduction's filter; only these user roles write it.
                    TraductionRepository.EnregistreDonneeTraduite(_familleEnCours.Code_famille, _familleEnCours.Nom, "FAMILLE")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                GestionBase.DiscardInsertsAndDeletes()
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' ModifierElement
    ''' </summary>
    ''' <returns>Renvoie false en cas d'erreur</returns>
    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _familleEnCours.Valider() Then
            _familleEnCours.Statut = 2
            ' Statut 2 marks an edit. Copying onto a source loaded from db lets SubmitChanges send
            ' the update without any InsertOnSubmit.
            _familleSource.CopyFrom(_familleEnCours)
            Try
                db.SubmitChanges()
                'Ajout des valeurs par defaut a la table Traduction
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(_familleEnCours.Code_famille, _familleEnCours.Nom, "FAMILLE")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
                GestionBase.DiscardUpdates()
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' SupprimerElement
    ''' </summary>
    ''' <returns>Renvoie false en cas d'erreur</returns>
    Public Function SupprimerElement(ByVal listeFamilles As System.Collections.IList, Optional ByVal test As Boolean = False) As Boolean Implements IViewModel.SupprimerElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim nbEspece As Integer
        Dim listeAnomalies As String = ""
        Try
            For Each fam As Famille In listeFamilles
                Dim code_famille = fam.Code_famille

                ' Any species that still has this family code blocks its deletion.
                nbEspece = (From listeEsp In db.Espece
                            Where listeEsp.Code_famille = code_famille
                            Select listeEsp).Count

                If nbEspece = 0 Then
                    ' This call runs its own SubmitChanges; each family delete is sent at once so
                    ' nothing stays queued when the next call runs.
                    If Not SupprimerTraduction(fam.Code_famille) Then Return False
                    db.Famille.DeleteOnSubmit(fam)
                    ' Because each family is submitted here, a later exception leaves the earlier
                    ' deletions committed.
                    db.SubmitChanges()
                Else
                    ' Blocked names are gathered one per line for the message below.
                    listeAnomalies = listeAnomalies & fam.Nom & vbCrLf
                End If

            Next

            ' Each deletion has already been sent inside the loop; this call sends whatever else
            ' is still queued on db.
            db.SubmitChanges()

            ' With test True no message is shown and the result is True even when some families
            ' were blocked.
            If Not test Then
                If listeAnomalies <> "" Then
                    MsgBox(Traduire("Impossible de supprimer familles : ") & vbCrLf & listeAnomalies & vbCrLf & Traduire("une espèce au moins en fait partie !"), MsgBoxStyle.OkOnly)
                    Return False
                Else
                    MsgBox(Traduire("Suppression effectuée !"), MsgBoxStyle.OkOnly)
                End If
            End If

            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function


    Public Function SupprimerTraduction(ByVal codeFamille As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' All translation rows with this code and "FAMILLE" are removed and submitted at once;
            ' finding no rows is not an error.
            db.Traduction.DeleteAllOnSubmit(From ar In db.Traduction Where ar.Code = codeFamille And ar.Nom_table = "FAMILLE")
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' ModificationApportee
    ''' </summary>
    ''' <returns>Renvoie true si l'élément en cours diffère de la source</returns>
    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Compares the working copy with the source through EstEgal; True means there are unsaved
        ' edits.
        Return Not _familleEnCours.EstEgal(_familleSource)
    End Function

    Public Function CreateNewFamille() As Famille
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _familleEnCours = New Famille
        _familleSource = New Famille
        Return _familleEnCours
    End Function


    Public Function OpenFamille(familleChoisi As Famille) As Famille
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Edits go to a new object, so the chosen family stays unchanged until ModifierElement
        ' copies the values back.
        _familleEnCours = New Famille
        _familleSource = familleChoisi
        _familleEnCours.CopyFrom(_familleSource)
        Return _familleEnCours
    End Function

End Class
