' Maps two tables through LINQ to SQL attributes: Patch to PATCH, with a key, a name and an
' optional date, and Pays to PAYS, a selectable country row that holds a currency and a
' responsible technician as both foreign-key columns and associations. Pays setters raise a
' property-change notification only when the new value differs from the stored one. The
' association setters write the related entity's key straight into the column field. SetCodePays
' draws a new key, Valider normalizes and checks the entered data, and CopyFrom, EstEgal and Clone
' copy or compare instances.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Reflection

''' <summary>
''' Row of the PATCH table. Its setters store a value only when IsEquals reports a difference, and
''' they raise no change notification.
''' </summary>
<Table(Name:="PATCH")> _
Public Class Patch

#Region "Varaibles privées"
    Private _Code_patch As Integer
    Private _Nom As String
    Private _Date_application As Nullable(Of Date)
#End Region

#Region "Propriétés publiques"
    <Column(Storage:="_Code_patch", IsPrimaryKey:=True)> _
    Public Property Code_patch() As Integer
        Get
            Return _Code_patch
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_patch, value) Then
                _Code_patch = value
            End If
        End Set
    End Property

    <Column(Storage:="_Nom", CanBeNull:=False)> _
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
            End If
        End Set
    End Property

    <Column(Storage:="_Date_application")> _
    Public Property Date_application() As Nullable(Of Date)
        Get
            Return _Date_application
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not IsEquals(_Date_application, value) Then
                _Date_application = value
            End If
        End Set
    End Property

#End Region


End Class

''' <summary>
''' Country row of the PAYS table. It adds to SelectableItem a lazily fetched translated name,
''' validation, and copy, compare and clone helpers.
''' </summary>
<Table(Name:="PAYS")> _
Public Class Pays
    Inherits SelectableItem

#Region "Variables privées"
    Private _Code_pays As Integer
    Private _Nom As String
    Private _Nom_court As String
    Private _NomTraduction As String
    Private _Code_monnaie As Nullable(Of Integer)
    Private _MonnaieX As EntityRef(Of Monnaie)
    Private _Code_technicien_responsable As Integer
    Private _ResponsableX As EntityRef(Of Technicien)
    Private _Statut As Nullable(Of Byte)
#End Region

#Region "Propriétés publiques"
    ''' <summary>
    ''' Exposes the primary key as the generic code that SelectableItem callers use.
    ''' </summary>
    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_pays
        End Get
    End Property

    <Column(Storage:="_Code_pays", IsPrimaryKey:=True)> _
    Public Property Code_pays() As Integer
        Get
            Return _Code_pays
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_pays, value) Then
                _Code_pays = value
                OnPropertyChanged("Code_pays")
            End If
        End Set
    End Property

    <Column(Storage:="_Nom", CanBeNull:=False)> _
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Public ReadOnly Property NomAffichage As String
        Get
            Return _Nom
        End Get
    End Property

    <Column(Storage:="_Nom_court")> _
    Public Property Nom_court() As String
        Get
            Return _Nom_court
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom_court, value) Then
                _Nom_court = value
                OnPropertyChanged("Nom_court")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is cached in _NomTraduction, which the constructor sets to "", so the first read
    ''' calls RenvoieNom with the key as text and the upper-cased runtime type name ("PAYS" for this
    ''' class). Later reads return the cached value. A result of "" is fetched again on the next
    ''' read.
    ''' </summary>
    Public ReadOnly Property NomTraduction As String
        Get
            If _NomTraduction = "" Then
                _NomTraduction = RenvoieNom(CStr(Code_pays), UCase(Me.GetType.Name), "", "", "", False, True, False, "")
            End If
            Return _NomTraduction
        End Get
    End Property

    <Column(Storage:="_Code_monnaie")> _
    Public Property Code_monnaie() As Nullable(Of Integer)
        Get
            Return _Code_monnaie
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_monnaie, value) Then
                _Code_monnaie = value
                OnPropertyChanged("Code_monnaie")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When the association is set to Nothing, Code_monnaie keeps its old value. For any other
    ''' value, the key is copied into the field without raising the Code_monnaie notification.
    ''' </summary>
    <Association(Storage:="_MonnaieX", ThisKey:="Code_monnaie")> _
    Public Property MonnaieX() As Monnaie
        Get
            Return _MonnaieX.Entity
        End Get
        Set(ByVal value As Monnaie)
            _MonnaieX.Entity = value
            If Not IsNothing(value) Then
                _Code_monnaie = _MonnaieX.Entity.Code_monnaie
            End If
        End Set
    End Property

    <Column(Storage:="_Code_technicien_responsable", CanBeNull:=False)> _
    Public Property Code_technicien_responsable() As Integer
        Get
            Return _Code_technicien_responsable
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_technicien_responsable, value) Then
                _Code_technicien_responsable = value
                OnPropertyChanged("Code_technicien_responsable")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Links Code_technicien_responsable to the technician's Code_technicien. As with MonnaieX,
    ''' setting Nothing leaves the key untouched, and setting an entity copies its key without a
    ''' notification.
    ''' </summary>
    <Association(Storage:="_ResponsableX", ThisKey:="Code_technicien_responsable", OtherKey:="Code_technicien")> _
    Public Property ResponsableX() As Technicien
        Get
            Return _ResponsableX.Entity
        End Get
        Set(ByVal value As Technicien)
            _ResponsableX.Entity = value
            If Not IsNothing(value) Then
                _Code_technicien_responsable = _ResponsableX.Entity.Code_technicien
            End If

        End Set
    End Property
    Public Sub New()
        _NomTraduction = ""
    End Sub

    <Column(Storage:="_Statut")> _
Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the other column setters, this one stores the value with no comparison and no
            ' notification.
            _Statut = value
        End Set
    End Property
#End Region

    Public Sub SetCodePays()
        ' Assigning through the property raises the Code_pays notification when the new code
        ' differs.
        Code_pays = NewCode("PAYS")
    End Sub

    ''' <summary>
    ''' Returns False at the first failed check, after showing its error message. Checks run in this
    ''' order: name, name uniqueness, currency, symbol. Nom is rewritten in normalized form even if
    ''' a later check fails.
    ''' </summary>
    Public Function Valider(Optional ByVal modification As Boolean = False) As Boolean

        'on corrige le nom
        Nom = Trim(UCase(SansAccents(Nom)))

        'on vérifie la validité du nom
        If Len(Nom) = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de pays correct")
            Return False
        End If

        'on vérifie l'unicité du nom
        Dim verifCode As String
        If modification Then
            ' In modification mode, a name that is found is still accepted when the returned code
            ' is this row's own key. For example, with Code_pays 12, a result of "12" passes and
            ' "7" is a duplicate.
            verifCode = RenvoieCode(Nom, "PAYS", "", "", False, True)
            If verifCode <> "" And verifCode <> Code_pays.ToString Then
                AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                Return False
            End If
        Else
            verifCode = RenvoieCode(Nom, "PAYS", "", "", False, True)
            If verifCode <> "" Then
                AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                Return False
            End If
        End If

        ' A null Code_monnaie makes the comparison with 0 yield Nothing, and Nothing Or True is
        ' True, so both an unset currency and code 0 are rejected.
        If Code_monnaie = 0 Or IsNothing(Code_monnaie) Then
            AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "la monnaie")
            Return False
        End If
        'on vérifie la validité du symbole
        Nom_court = Trim(Nom_court)
        If Len(Nom_court) = 0 Or IsNothing(Nom_court) Then
            AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de symbole correct")
            Return False
        End If

        Return True
    End Function

    Public Overrides Function ToString() As String
        Return "PAYS:" & _Nom
    End Function

    Public Sub CopyFrom(ByVal origin As Pays)
        If Not IsNothing(origin) Then
            Dim t() As PropertyInfo
            t = origin.GetType.GetProperties

            ' Copies every writable public property, including the associations and anything
            ' inherited. A property whose get or set throws is skipped, and copying goes on with
            ' the next one.
            For Each prop In t
                Try
                    If prop.CanWrite Then
                        prop.SetValue(Me, prop.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    'renvoie true si les valeurs de l'objet passé en paramètre correspondent avec celle de l'objet sur lequel la méthode est appliquée
    Public Function EstEgal(ByRef obj As Pays)
        ' If either side's Code_monnaie is null, the <> yields Nothing, which the If treats as
        ' false, so the check passes on to the next comparison.
        If obj.Code_monnaie <> Code_monnaie Then
            Return False
        ElseIf obj.Code_pays <> Code_pays Then
            Return False
        ElseIf obj.Code_technicien_responsable <> Code_technicien_responsable Then
            Return False
        Else
            ' Associated entities are compared with Equals when obj has one. When obj has none,
            ' this row must have none either.
            If Not IsNothing(obj.MonnaieX) Then
                If Not obj.MonnaieX.Equals(MonnaieX) Then Return False
            ElseIf Not IsNothing(MonnaieX) Then
                Return False
            End If
            If obj.Nom <> Nom Then
                Return False
            ElseIf obj.Nom_court <> Nom_court Then
                Return False
            Else
                If Not IsNothing(obj.ResponsableX) Then
                    If Not obj.ResponsableX.Equals(ResponsableX) Then Return False
                ElseIf Not IsNothing(ResponsableX) Then
                    Return False
                End If
                Return True
            End If
        End If
    End Function

    Public Overrides Function Clone() As Object
        Dim res = CType(Me.MemberwiseClone, Pays)
        ' MemberwiseClone gives a shallow copy, so Etat is cloned here to keep the copy's state
        ' separate from the original's.
        res.Etat = CType(Etat.Clone, Etat)
        Return res
    End Function

End Class
