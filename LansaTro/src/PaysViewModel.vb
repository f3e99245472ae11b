' Edits one Pays at a time through a current copy and the source object it came from;
' CreateNewPays or OpenPays must run before the other instance methods. It writes through the
' shared db context directly. AjouterElement inserts the source, and ModifierElement submits the
' changes copied onto it. Both then store the country name as translated data when the user holds
' one of three roles. Deletion removes each country's translations before its row.
Imports System.Reflection
Public Class PaysViewModel
    Implements IViewModel
    Dim _paysEnCours As Pays
    Dim _paysSource As Pays

    Public Shared Function GetListeElements() As List(Of Pays)
        'Permet d'obtenir une liste des élÌments
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Return PaysRepository.GetListeElements
    End Function

    Private ReadOnly Property GetListeElementsViewModel() As IList Implements IViewModel.GetListeElements
        Get
            Return GetListeElements()
        End Get
    End Property

    Public Shared Function GetElementByCode(codeElement As Integer) As Pays
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return PaysRepository.GetElementByCode(codeElement)
    End Function

    ''' <summary>
    ''' A positive code limits the list to that country's technicians; a new country with code 0
    ''' gets all of them. The current responsible is appended when absent so the list holds it. When
    ''' ResponsableX is Nothing and the list has no Nothing entry, Nothing is appended.
    ''' </summary>
    Public Function ChargerListeTechniciens() As List(Of Technicien)
        'Permetd e charger la liste des techniciens
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim liste As List(Of Technicien)
            If Val(_paysEnCours.Code_pays) > 0 Then
                liste = TechnicienModel.GetListeElementsByPays(False, _paysEnCours.Code_pays)
            Else
                liste = TechnicienModel.GetListeElements(False, Nothing)
            End If
            If Not liste.Contains(_paysEnCours.ResponsableX) Then
                liste.Add(_paysEnCours.ResponsableX)
            End If
            ChargerListeTechniciens = liste
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' The code is set before the copy, so the inserted source carries it, and the translation is
    ''' keyed by that code under table name "PAYS". If the translation save throws after
    ''' SubmitChanges, the country row stays inserted but the method returns False.
    ''' </summary>
    Public Function AjouterElement() As Boolean Implements IViewModel.AjouterElement
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Permet de faire l'ajout d'un pays
        If _paysEnCours.Valider(False) Then
            _paysEnCours.SetCodePays()
            _paysEnCours.Statut = StatutEnregistrement.Ajoute
            _paysSource.CopyFrom(_paysEnCours)
            db.Pays.InsertOnSubmit(_paysSource)
            Try
                db.SubmitChanges()
                ' Or evaluates all three flags, and the translation is stored when any of them is
                ' True.
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(CStr(_paysEnCours.Code_pays), _paysEnCours.Nom,
                                                                "PAYS", "")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                GestionBase.DiscardInsertsAndDeletes()
            End Try

        End If
        Return False
    End Function

    ''' <summary>
    ''' Nothing is inserted or attached here. SubmitChanges persists what CopyFrom wrote onto the
    ''' source, which is the object passed to OpenPays. On failure, updates are discarded rather
    ''' than inserts and deletes.
    ''' </summary>
    Public Function ModifierElement() As Boolean Implements IViewModel.ModifierElement
        'Permet de faire la modification d'un pays
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If _paysEnCours.Valider(True) Then
            _paysEnCours.Statut = StatutEnregistrement.AModifier
            _paysSource.CopyFrom(_paysEnCours)

            Try
                db.SubmitChanges()
                If EST_RESPONSABLE_NATION Or ADMINISTRATEUR Or DEVELOPPEUR Then
                    TraductionRepository.EnregistreDonneeTraduite(CStr(_paysEnCours.Code_pays), _paysEnCours.Nom,
                                                                "PAYS", "")
                End If
                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                GestionBase.DiscardUpdates()
            End Try
        End If

        Return False
    End Function


    Public Function ModificationApportee() As Boolean Implements IViewModel.ModificationApportee
        'Permet de verifier si une modification a ete apporte ‡ l'objet en cours
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Return Not _paysEnCours.EstEgal(_paysSource)
    End Function

    Public Function CreateNewPays() As Pays
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Permet de creer un nouveau objet et de le definir comme objet en cours
        _paysEnCours = New Pays
        _paysSource = New Pays
        Return _paysEnCours
    End Function

    Public Function OpenPays(paysChoisi As Pays) As Pays
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Permet de creer un nouveau objet et de le definir comme objet en cours
        _paysEnCours = New Pays
        _paysSource = paysChoisi
        _paysEnCours.CopyFrom(_paysSource)
        Return _paysEnCours
    End Function
    ''' <summary>
    ''' Deletes the translation rows whose Code equals the country code as a Double and whose
    ''' Nom_table is "Pays", then submits at once. Returns False after discarding pending changes.
    ''' </summary>
    Public Function SupprimerTraduction(codePays As Integer) As Boolean Implements IViewModel.SupprimerTraduction
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            db.Traduction.DeleteAllOnSubmit(From ar In db.Traduction
                                            Where (ar.Code = CDbl(codePays) AndAlso ar.Nom_table = "Pays")
                                            )
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each country's translations are deleted and submitted inside the loop. Because SubmitChanges
    ''' sends every pending change, each pass also submits the country deletes queued by earlier
    ''' passes. A translation failure ends the call with False, and what was submitted before it
    ''' stays deleted. _paysEnCours is left holding a copy of the last country. With test True no
    ''' message is shown.
    ''' </summary>
    Public Function SupprimerElement(listePays As IList, Optional test As Boolean = False) As Boolean _
        Implements IViewModel.SupprimerElement
        'Permet de faire une suppression de pays
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            For Each oElementPays As Pays In listePays
                _paysEnCours = New Pays
                _paysEnCours.CopyFrom(oElementPays)
                If Not SupprimerTraduction(_paysEnCours.Code_pays) Then
                    Return False
                End If
                db.Pays.DeleteOnSubmit(oElementPays)
            Next
            db.SubmitChanges()
            If Not test Then
                MsgBox(Traduire("Suppression effectuée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the countries that PaysRepository gives for the regions passed in.
    ''' </summary>
    Friend Shared Function GetListeElementsByRegions(listeRegions As List(Of Region)) As List(Of Pays)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Return PaysRepository.GetListeElementsByRegions(listeRegions)
    End Function
End Class
