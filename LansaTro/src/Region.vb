' Maps one row of the REGION table for LINQ to SQL and carries the region's editable state for the
' screens that bind to it. Scalar properties raise change notifications only when a value really
' changes. Association setters push the related entity's key back into the matching key field. The
' archiving flags and their durations keep each other consistent through their setters. Valider
' normalises and checks a region before it is saved, while CopyFrom, Clone and EstEgal copy a
' region and compare the working copy with the original, including the lists of countries,
' workshops, presentations, productions and modules.
Imports System.Data.Linq

''' <summary>
''' Code_region is the only primary key, so LINQ to SQL identifies and updates a row by that value
''' alone.
''' </summary>
<System.Data.Linq.Mapping.Table(Name:="REGION")> _
Public Class Region
    Inherits DroitsDAccessTable


    Private _Code_region As Integer
    <System.Data.Linq.Mapping.Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(value As Integer)
            ' Each mapped setter uses the same guard: the field is written and OnPropertyChanged
            ' is raised only when IsEquals reports a difference, so assigning the current value
            ' again notifies nothing.
            If IsEquals(_Code_region, value) = False Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    Private _Code_application_jalvelio As Integer
    <System.Data.Linq.Mapping.Column(Storage:="_Code_application_jalvelio", CanBeNull:=False, IsPrimaryKey:=False)>
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(value As Integer)
            If IsEquals(_Code_application_jalvelio, value) = False Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property
    Private _Code_technicien_responsable As Integer
    <System.Data.Linq.Mapping.Column(Storage:="_Code_technicien_responsable", CanBeNull:=False)> _
    Public Property Code_technicien_responsable() As Integer
        Get
            Return _Code_technicien_responsable
        End Get
        Set(value As Integer)
            If IsEquals(_Code_technicien_responsable, value) = False Then
                _Code_technicien_responsable = value
                OnPropertyChanged("Code_technicien_responsable")
            End If
        End Set
    End Property

    Private _ApplicationJalvelioX As EntityRef(Of ApplicationJALVELIO)
    ''' <summary>
    ''' Without an OtherKey, LINQ to SQL joins Code_application_jalvelio to the primary key of
    ''' ApplicationJALVELIO.
    ''' </summary>
    <System.Data.Linq.Mapping.Association(Storage:="_ApplicationJalvelioX", ThisKey:="Code_application_jalvelio")> _
    Public Property ApplicationJalvelioX() As ApplicationJALVELIO
        Get
            Return Me._ApplicationJalvelioX.Entity
        End Get
        Set(value As ApplicationJALVELIO)
            ' The key is copied straight into the backing field, so no change notification is
            ' raised for Code_application_jalvelio. Assigning Nothing clears the reference but
            ' leaves the previous key in place.
            Me._ApplicationJalvelioX.Entity = value
            If Not IsNothing(value) Then
                _Code_application_jalvelio = _ApplicationJalvelioX.Entity.Code_application_jalvelio
            End If
        End Set
    End Property
    Private _ResponsableX As EntityRef(Of Technicien)
    ''' <summary>
    ''' This association joins Code_technicien_responsable to Technicien.Code_technicien, not to
    ''' Technicien's primary key by default.
    ''' </summary>
    <System.Data.Linq.Mapping.Association(Storage:="_ResponsableX", ThisKey:="Code_technicien_responsable", OtherKey:="Code_technicien")> _
    Public Property ResponsableX() As Technicien
        Get
            Return Me._ResponsableX.Entity
        End Get
        Set(value As Technicien)
            Me._ResponsableX.Entity = value
            If Not IsNothing(value) Then
                ' As with ApplicationJalvelioX, the key field is set without notification, and a
                ' Nothing assignment keeps the old code.
                _Code_technicien_responsable = _ResponsableX.Entity.Code_technicien
            End If
        End Set
    End Property

    Private _Nom As String
    <System.Data.Linq.Mapping.Column(Storage:="_Nom", CanBeNull:=False)> _
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(value As String)
            If IsEquals(_Nom, value) = False Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the translated name after the first read. It is not reset when Nom or Code_region
    ''' changes, and Clone copies it along with the other fields.
    ''' </summary>
    Private _NomTraduction As String = ""
    Public ReadOnly Property NomTraduction() As String
        Get
            ' An empty result leaves the cache unset, so the lookup through RenvoieNom repeats on
            ' the next read. The object's type name is passed in upper case as the table key.
            If _NomTraduction = "" Then
                _NomTraduction = RenvoieNom(Code_region, UCase(Me.GetType.Name), "", "", "", False, True, False, "")
            End If
            Return _NomTraduction
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored name as is, with no translation, unlike NomTraduction.
    ''' </summary>
    Public ReadOnly Property NomAffichage() As String
        Get
            Return _Nom
        End Get
    End Property
    Private _Code_gescom As String
    <System.Data.Linq.Mapping.Column(Storage:="_Code_gescom")> _
    Public Property Code_gescom() As String
        Get
            Return _Code_gescom
        End Get
        Set(value As String)
            If IsEquals(_Code_gescom, value) = False Then
                _Code_gescom = value
                OnPropertyChanged("Code_gescom")
            End If
        End Set
    End Property

    Private _Projet_data As Boolean
    <System.Data.Linq.Mapping.Column(Storage:="_Projet_data", CanBeNull:=False)> _
    Public Property Projet_data() As Boolean
        Get
            Return _Projet_data
        End Get
        Set(value As Boolean)
            If IsEquals(_Projet_data, value) = False Then
                _Projet_data = value
                OnPropertyChanged("Projet_data")
            End If
        End Set
    End Property
    ''' <summary>
    ''' New regions start with this flag set. Rows loaded by LINQ to SQL overwrite it through the
    ''' Storage field.
    ''' </summary>
    Private _Origine_produit_requise As Boolean = True
    <System.Data.Linq.Mapping.Column(Storage:="_Origine_produit_requise", CanBeNull:=False)> _
    Public Property Origine_produit_requise() As Boolean
        Get
            Return _Origine_produit_requise
        End Get
        Set(value As Boolean)
            If IsEquals(_Origine_produit_requise, value) = False Then
                _Origine_produit_requise = value
                OnPropertyChanged("Origine_produit_requise")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rows loaded by LINQ to SQL fill the Storage fields directly, so the coupling between this
    ''' flag and its durations runs only on assignments made through the properties.
    ''' </summary>
    Private _Archivage_automatique As Boolean
    <System.Data.Linq.Mapping.Column(Storage:="_Archivage_automatique", CanBeNull:=False)> _
    Public Property Archivage_automatique() As Boolean
        Get
            Return _Archivage_automatique
        End Get
        Set(value As Boolean)
            If IsEquals(_Archivage_automatique, value) = False Then
                _Archivage_automatique = value
                OnPropertyChanged("Archivage_automatique")
                ' Switching archiving off zeroes both durations. Take modification 30 and
                ' utilisation 10: the first reset leaves utilisation at 10, so the flag is
                ' untouched. The second reset finds both at zero and sets the flag to False, which
                ' it already is, so the guard stops the recursion.
                If _Archivage_automatique = False Then
                    Me.Duree_modification = 0
                    Me.Duree_utilisation = 0
                End If
            End If
        End Set
    End Property

    Private _Duree_modification As Integer
    <System.Data.Linq.Mapping.Column(Storage:="_Duree_modification", CanBeNull:=False)> _
    Public Property Duree_modification() As Integer
        Get
            Return _Duree_modification
        End Get
        Set(value As Integer)
            If IsEquals(_Duree_modification, value) = False Then
                _Duree_modification = value
                OnPropertyChanged("Duree_modification")
                ' Any non-zero duration turns archiving on. A zero turns it off only when the
                ' other duration is also zero. With modification 30 and utilisation 0, setting
                ' modification to 0 clears the flag, and the flag's setter then tries to zero both
                ' durations, which are already zero.
                If _Duree_modification <> 0 Then Archivage_automatique = True
                If _Duree_modification = 0 AndAlso _Duree_utilisation = 0 Then Archivage_automatique = False
            End If
        End Set
    End Property
    Private _Duree_utilisation As Integer
    <System.Data.Linq.Mapping.Column(Storage:="_Duree_utilisation", CanBeNull:=False)> _
    Public Property Duree_utilisation() As Integer
        Get
            Return _Duree_utilisation
        End Get
        Set(value As Integer)
            If IsEquals(_Duree_utilisation, value) = False Then
                _Duree_utilisation = value
                OnPropertyChanged("Duree_utilisation")
                If _Duree_utilisation <> 0 Then Archivage_automatique = True
                If _Duree_utilisation = 0 AndAlso _Duree_modification = 0 Then Archivage_automatique = False
            End If
        End Set
    End Property
    Private _Archivage_automatique_ration As Boolean
    <System.Data.Linq.Mapping.Column(Storage:="_Archivage_automatique_ration", CanBeNull:=False)> _
    Public Property Archivage_automatique_ration() As Boolean
        Get
            Return _Archivage_automatique_ration
        End Get
        Set(value As Boolean)
            If IsEquals(_Archivage_automatique_ration, value) = False Then
                _Archivage_automatique_ration = value
                OnPropertyChanged("Archivage_automatique_ration")
                ' Same rule as Archivage_automatique, applied to the two ration durations.
                If _Archivage_automatique_ration = False Then
                    Me.Duree_creation_ration = 0
                    Me.Duree_utilisation_ration = 0
                End If
            End If
        End Set
    End Property

    Private _Duree_creation_ration As Integer
    <System.Data.Linq.Mapping.Column(Storage:="_Duree_creation_ration", CanBeNull:=False)> _
    Public Property Duree_creation_ration() As Integer
        Get
            Return _Duree_creation_ration
        End Get
        Set(value As Integer)
            If IsEquals(_Duree_creation_ration, value) = False Then
                _Duree_creation_ration = value
                OnPropertyChanged("Duree_creation_ration")
                ' Mirrors the Duree_modification logic: non-zero enables ration archiving, and
                ' zero in both ration durations disables it.
                If _Duree_creation_ration <> 0 Then Archivage_automatique_ration = True
                If _Duree_creation_ration = 0 AndAlso _Duree_utilisation_ration = 0 Then Archivage_automatique_ration = False
            End If
        End Set
    End Property
    Private _Duree_utilisation_ration As Integer
    <System.Data.Linq.Mapping.Column(Storage:="_Duree_utilisation_ration", CanBeNull:=False)> _
    Public Property Duree_utilisation_ration() As Integer
        Get
            Return _Duree_utilisation_ration
        End Get
        Set(value As Integer)
            If IsEquals(_Duree_utilisation_ration, value) = False Then
                _Duree_utilisation_ration = value
                OnPropertyChanged("Duree_utilisation_ration")
                ' The pair of checks keeps Archivage_automatique_ration True exactly when at least
                ' one ration duration is non-zero, as long as changes go through these setters.
                If _Duree_utilisation_ration <> 0 Then Archivage_automatique_ration = True
                If _Duree_utilisation_ration = 0 AndAlso _Duree_creation_ration = 0 Then Archivage_automatique_ration = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not a mapped column, so it is never loaded or saved by LINQ to SQL. The setter has no
    ''' equality guard and notifies on every assignment, even of the same list.
    ''' </summary>
    Private _listePays As List(Of Pays)
    Public Property ListePays() As List(Of Pays)
        Get
            Return _listePays
        End Get
        Set(value As List(Of Pays))
            _listePays = value
            OnPropertyChanged("ListePays")
        End Set
    End Property
    Private _listeTechniciens As List(Of Technicien)
    Public Property ListeTechniciens() As List(Of Technicien)
        Get
            Return _listeTechniciens
        End Get
        Set(value As List(Of Technicien))
            _listeTechniciens = value
            OnPropertyChanged("ListeTechniciens")
        End Set
    End Property

    ''' <summary>
    ''' Nullable column. EstEgal compares it with Nullable.Equals so that two missing values count
    ''' as equal.
    ''' </summary>
    Private _Obsolete As Nullable(Of Boolean)
    <System.Data.Linq.Mapping.Column(Storage:="_Obsolete", CanBeNull:=True)> _
    Public Property Obsolete() As Nullable(Of Boolean)
        Get
            Return _Obsolete
        End Get
        Set(value As Nullable(Of Boolean))
            If IsEquals(_Obsolete, value) = False Then
                _Obsolete = value
                OnPropertyChanged("Obsolete")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Mapped, but the setter raises no change notification, so bound views are not told when the
    ''' status changes.
    ''' </summary>
    Private _Statut As Nullable(Of Byte)
    <System.Data.Linq.Mapping.Column(Storage:="_Statut")> _
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(value As Nullable(Of Byte))
            _Statut = value
        End Set
    End Property
    ''' <summary>
    ''' Returns False on the first failed check. Nom is normalised and Code_gescom is truncated
    ''' before the later checks, so those changes stay on the object even when validation fails.
    ''' </summary>
    Function Valider(Optional ByVal modification As Boolean = False) As Boolean
        ' The name is compared in a canonical form: accents removed, upper case, trimmed. For
        ' example, " Île " becomes "ILE" before the duplicate lookup.
        Nom = Trim(UCase(SansAccents(Nom)))
        If Len(Nom) = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de region correct")
            Return False
        End If

        If modification = True Then
            ' This local shadows the property inside the block. The comparison below reaches the
            ' region's own key through Me.Code_region.
            Dim Code_region As String
            Code_region = RenvoieCode(Nom, "REGION", "", "", False, True)
            ' When editing, a match is a duplicate only if it belongs to another region. Editing
            ' region 12 named "NORD": a lookup returning "12" passes, while "7" is rejected.
            If Code_region <> "" And Code_region <> Me.Code_region.ToString Then
                AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                Return False
            End If
        Else
            ' On creation, any existing region with the same normalised name is a duplicate.
            If RenvoieCode(Nom, "REGION", "", "", False, True) <> "" Then
                AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                Return False
            End If
        End If
        ' Code_gescom is silently cut to its first 15 characters rather than rejected.
        If IsNothing(Code_gescom) = False AndAlso Code_gescom.Length > 15 Then
            Code_gescom = Left(Code_gescom, 15)
        End If
        ' Every module must carry a date that IsDate accepts. The first module without one stops
        ' validation with a message.
        For Each EK As IModuleRegionalElement In ListeModules
            If IsDate(EK.Date_application) = False Then
                MsgBox(Traduire("La date d'application doit être renseignée !", False, False, ""), MsgBoxStyle.Information, Traduire("Erreur de saisie", False, False, ""))
                Return False
            End If
        Next
        Return True
    End Function

    Private _MAJ_automatique As Boolean = True
    <System.Data.Linq.Mapping.Column(Storage:="_MAJ_automatique")> _
    Public Property MAJ_automatique() As Boolean
        Get
            Return _MAJ_automatique
        End Get
        Set(value As Boolean)
            If IsEquals(_MAJ_automatique, value) = False Then
                _MAJ_automatique = value
                OnPropertyChanged("MAJ_automatique")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the region key as the generic Code used by the base class.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_region
        End Get
    End Property


    ''' <summary>
    ''' Copies every writable public property of origin through its setter. Read-only members such
    ''' as NomTraduction and Code are skipped. Because the setters run, change notifications and the
    ''' archiving couplings fire during the copy. List properties receive the same list instances as
    ''' origin.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Region)
        If IsNothing(origin) Then Exit Sub
        Dim PIs() As Reflection.PropertyInfo = origin.GetType.GetProperties
        For Each pi As Reflection.PropertyInfo In PIs
            ' An exception on one property is swallowed, so that property keeps its previous value
            ' and the loop moves on to the next one.
            Try
                If pi.CanWrite Then
                    pi.SetValue(Me, pi.GetValue(origin, Nothing), Nothing)
                End If
            Catch ex As Exception

            End Try
        Next

    End Sub


    ''' <summary>
    ''' Returns False at the first difference found: scalar fields first, then the lists, then the
    ''' per-item states. The lists are walked by position using obj's counts, so both regions must
    ''' hold their items in the same order.
    ''' </summary>
    Public Function EstEgal(ByRef obj As Region)
        If obj.Code_region <> Code_region Then Return False
        If obj.Nom <> Nom Then Return False
        If obj.MAJ_automatique <> MAJ_automatique Then Return False
        If obj.Archivage_automatique <> Archivage_automatique Then Return False
        If obj.Duree_modification <> Duree_modification Then Return False
        If obj.Duree_utilisation <> Duree_utilisation Then Return False
        If obj.Archivage_automatique_ration <> Archivage_automatique_ration Then Return False
        If obj.Duree_creation_ration <> Duree_creation_ration Then Return False
        If obj.Duree_utilisation_ration <> Duree_utilisation_ration Then Return False
        If obj.Projet_data <> Projet_data Then Return False
        If obj.Origine_produit_requise <> Origine_produit_requise Then Return False
        ' VB string comparison treats Nothing and an empty string as equal, so an unset
        ' Code_gescom matches "".
        If obj.Code_gescom <> Code_gescom Then Return False
        ' Nullable.Equals is used because <> on two nullable booleans yields Nothing when either
        ' one is missing, instead of a usable True or False.
        If Not Nullable.Equals(obj.Obsolete, Obsolete) Then Return False
        If obj.Code_technicien_responsable <> Code_technicien_responsable Then Return False
        ' A False result from EstStatutChange counts as a difference. The lists are compared with
        ' True as the third argument, and the modules with False.
        If EstStatutChange(obj.ListePays, ListePays, True) = False Then Return False
        If EstStatutChange(obj.ListeAteliers, ListeAteliers, True) = False Then Return False
        If EstStatutChange(obj.ListePresentations, ListePresentations, True) = False Then Return False

        If EstStatutChange(obj.ListeModules, ListeModules, False) = False Then Return False


        Dim Index, IndexA As Integer
        Dim EtatA, EtatC As Etat

        ' For each production, the visibility and selection state of every calculation action is
        ' compared by matching index.
        For Index = 0 To obj.ListeProductions.Count - 1
            For IndexA = 0 To obj.ListeProductions(Index).ListeActionsCalcul.Count - 1
                EtatA = obj.ListeProductions(Index).ListeActionsCalcul(IndexA).Etat
                EtatC = ListeProductions(Index).ListeActionsCalcul(IndexA).Etat

                If EtatA.Visible <> EtatC.Visible Then Return False
                If EtatA.EstSelectionne <> EtatC.EstSelectionne Then Return False
            Next
        Next
        For IndexEK As Integer = 0 To obj.ListeModules.Count - 1
            Dim Etat_modA As Etat = obj.ListeModules(IndexEK).Etat
            Dim Etat_modC As Etat = ListeModules(IndexEK).Etat

            ' The date and the children of a module are compared only when the module is visible
            ' and active in both regions. Hidden or inactive modules are judged by the
            ' EstStatutChange call above alone.
            If Etat_modA.Visible = Windows.Visibility.Visible And Etat_modC.Visible = Windows.Visibility.Visible Then
                If Etat_modA.EstActive = True And Etat_modC.EstActive = True Then
                    If obj.ListeModules(IndexEK).Date_application <> ListeModules(IndexEK).Date_application Then Return False
                    ' The children are compared only when both sides have a children list. If one
                    ' side has no list, the children are not compared at all.
                    If IsNothing(ListeModules(IndexEK).Children) = False AndAlso IsNothing(obj.ListeModules(IndexEK).Children) = False Then
                        If EstStatutChange(obj.ListeModules(IndexEK).Children, ListeModules(IndexEK).Children, True) = False Then Return False
                    End If
                End If
            End If

        Next

        Return True
    End Function

    Sub SetCodeRegion()
        ' Takes the next code for the REGION table. CInt throws if NewCode returns something that
        ' is not numeric.
        Code_region = CInt(NewCode("REGION"))
    End Sub

    Public Overrides Function ToString() As String
        Return "REGION:" & _Nom
    End Function

    Public Overrides Function Clone() As Object
        Dim A As Region
        ' MemberwiseClone copies every field shallowly. The lists reassigned below get new copies,
        ' while ListeTechniciens and the association references stay shared with the original.
        A = MemberwiseClone()
        A.ListePays = CloneListe(Of Pays)(ListePays)
        A.ListeProductions = CloneListe(Of Production)(ListeProductions)
        A.ListeAteliers = CloneListe(Of Atelier)(ListeAteliers)
        A.ListePresentations = CloneListe(Of Presentation)(ListePresentations)
        A.ListeModules = CloneListe(Of IModuleRegionalElement)(ListeModules)
        ' Etat is cloned so that changing the copy's state leaves the original's state, which
        ' EstEgal compares against, unchanged.
        A.Etat = Etat.Clone
        Return A
    End Function

    ''' <summary>
    ''' Nullable, so a region without an exchange application keeps a null value rather than a
    ''' number.
    ''' </summary>
    Private _Code_type_echange As Integer?
    ''' <summary>The region's exchange application, a TypesApplicationEchange value (2 = Galderex).</summary>
    <System.Data.Linq.Mapping.Column(Storage:="_Code_type_echange")>
    Public Property Code_type_echange() As Integer?
        Get
            Return _Code_type_echange
        End Get
        Set(value As Integer?)
            If IsEquals(_Code_type_echange, value) = False Then
                _Code_type_echange = value
                OnPropertyChanged("Code_type_echange")
            End If
        End Set
    End Property
End Class
