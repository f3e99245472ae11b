' Maps the CRITERE_ECONOMIQUE table through LINQ to SQL attributes and holds one economic
' criterion: its code, order, name, decimal count, unit of measure and flags. Most setters compare
' through IsEquals and raise OnPropertyChanged only when the value really changes. Valider
' normalizes the name in place and then checks it against the database for duplicates and for a
' chosen unit. SetCodeCritere draws a new code, and CopyFrom and EstEgal copy and compare
' instances. GetCritereCommun projects the criterion into a CritereCommunEleveur for display.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="CRITERE_ECONOMIQUE")> _
Public Class CritereEconomique
    Inherits CritereCommun


    Private _Code_critere_economique As Integer
    Private _No_ordre As Integer = 0
    Private _Nom As String
    ''' <summary>
    ''' An empty string means the translated name has not been loaded yet; NomTraduction fills it on
    ''' first read.
    ''' </summary>
    Private _NomTraduction As String = ""
    Private _NB_decimales As System.Nullable(Of Integer)
    Private _Code_unite_mesure As System.Nullable(Of Integer)
    ''' <summary>
    ''' Holds the associated unit record; the association on UniteX ties it to Code_unite_mesure.
    ''' </summary>
    Private _UniteX As EntityRef(Of UniteMesure)
    Private _Critere_conduite As Boolean
    Private _Statut As System.Nullable(Of Byte)
    ''' <summary>
    ''' Has no Column attribute, so it is not mapped; each instance starts with its own new Etat.
    ''' </summary>
    Private _etat As New Etat


    <Column(Storage:="_Code_critere_economique", IsPrimaryKey:=True)> _
    Public Property Code_critere_economique() As Integer
        Get
            Return _Code_critere_economique
        End Get
        Set(ByVal value As Integer)
            ' Assigning the value the property already holds raises no change notification.
            If Not IsEquals(_Code_critere_economique, value) Then
                _Code_critere_economique = value
                OnPropertyChanged("Code_critere_economique")
            End If
        End Set
    End Property

    <Column(Storage:="_No_ordre", IsPrimaryKey:=False)> _
    Public Property No_Ordre() As Integer
        Get
            Return Me._No_ordre
        End Get
        Set(value As Integer)
            If Not IsEquals(Me._No_ordre, value) Then
                Me._No_ordre = value
                Me.OnPropertyChanged("No_Ordre")
            End If
        End Set
    End Property
    <Column(Storage:="_Nom", CanBeNull:=False)> _
    Public Overrides Property Nom() As String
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


    Public Overrides ReadOnly Property NomTraduction As String
        Get
            ' The lookup by code runs only while the cache is empty, so a result of "" is looked
            ' up again on every read. A filled cache is kept even if the code changes later.
            If _NomTraduction = "" Then _NomTraduction = GestionDonnees.RenvoieNom(CStr(Code_critere_economique), "CRITERE_ECONOMIQUE", "", "", "", False, True, False, "")
            Return _NomTraduction
        End Get
    End Property

    <Column(Storage:="_NB_decimales")> _
    Public Property NB_decimales() As System.Nullable(Of Integer)
        Get
            Return _NB_decimales
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If Not IsEquals(_NB_decimales, value) Then
                _NB_decimales = value
                OnPropertyChanged("NB_decimales")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_unite_mesure")> _
    Public Property Code_unite_mesure() As System.Nullable(Of Integer)
        Get
            Return _Code_unite_mesure
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            If Not IsEquals(_Code_unite_mesure, value) Then
                _Code_unite_mesure = value
                OnPropertyChanged("Code_unite_mesure")
            End If
        End Set
    End Property
    <Association(Storage:="_UniteX", ThisKey:="Code_unite_mesure")> _
    Public Property UniteX() As UniteMesure
        Get
            Return Me._UniteX.Entity
        End Get
        Set(value As UniteMesure)
            Me._UniteX.Entity = value
            ' Writes the unit's code straight into the backing field, so no notification for
            ' Code_unite_mesure is raised. Setting Nothing leaves the code as it was.
            If Not IsNothing(value) Then Me._Code_unite_mesure = value.Code_unite_mesure
        End Set
    End Property
    <Column(Storage:="_Critere_conduite", CanBeNull:=False)> _
    Public Property Critere_conduite() As Boolean
        Get
            Return _Critere_conduite
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Critere_conduite, value) Then
                _Critere_conduite = value
                OnPropertyChanged("Critere_conduite")
            End If
        End Set
    End Property

    <Column(Storage:="_Statut")> _
    Public Property Statut() As System.Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As System.Nullable(Of Byte))
            ' Unlike the other columns, this setter assigns without comparing or notifying.
            _Statut = value
        End Set
    End Property

    Public Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(ByVal value As Etat)
            _etat = value
        End Set
    End Property

    Public Sub CopyFrom(ByRef origin As CritereEconomique)
        If Not IsNothing(origin) Then
            ' Every writable public property of the origin's runtime type is copied through its
            ' setter, including Etat and UniteX. A property that throws is skipped silently, and
            ' an origin of Nothing changes nothing.
            Dim properties As Reflection.PropertyInfo() = origin.GetType().GetProperties()
            For Each PropertyInfo As Reflection.PropertyInfo In properties
                Try
                    If PropertyInfo.CanWrite Then
                        PropertyInfo.SetValue(Me, PropertyInfo.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Compares code, name, decimals, unit and unit code, returning at the first difference.
    ''' No_Ordre, Critere_conduite, Statut and Etat are ignored, and obj is used without a Nothing
    ''' check.
    ''' </summary>
    Public Function EstEgal(ByRef obj As CritereEconomique)
        If Not obj.Code_critere_economique = Code_critere_economique Then
            Return False
        ElseIf Not obj.Nom = Nom Then
            Return False
        ElseIf Not IsEquals(NB_decimales, obj.NB_decimales) Then
            Return False
        ElseIf Not IsEquals(UniteX, obj.UniteX) Then
            Return False
        ElseIf obj.Code_unite_mesure <> Code_unite_mesure Then
            Return False
        End If
        Return True
    End Function

    Public Sub SetCodeCritere()
        ' Goes through the setter, so a new value raises a change notification.
        Code_critere_economique = GestionDonnees.NewCode("CRITERE_ECONOMIQUE")
    End Sub

    Public Function Valider(Optional modification As Boolean = False) As Boolean
        ' The normalized name is written back before any check, so it stays changed even when
        ' validation fails. For example, " prix " becomes "PRIX".
        Nom = Trim(UCase(TraitementChaines.SansAccents(Nom)))
        If Len(Nom) = 0 Then
            AfficherMessageErreur(TypeMessage.ERREUR_CHAMP_VIDE, "de critère économique correct")
            Return False
        Else
            ' Tester l'existence dans la base de données en compte le nom uniquement
            Dim code As String
            ' When editing, a match on the criterion's own code is allowed. Editing criterion 12
            ' passes if the lookup returns "12" but fails if it returns "15".
            If modification Then
                code = GestionDonnees.RenvoieCode(Nom, "CRITERE_ECONOMIQUE", "", "", False, True)
                If code <> "" And code <> Code_critere_economique.ToString Then
                    AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            Else
                ' For a new criterion, any existing match is a duplicate.
                If GestionDonnees.RenvoieCode(Nom, "CRITERE_ECONOMIQUE", "", "", False, True) <> "" Then
                    AfficherMessageErreur(TypeMessage.ERREUR_DOUBLON, "")
                    Return False
                End If
            End If

            ' Or does not short-circuit. For Nothing, "= 0" yields Nothing, and Or with True gives
            ' True, so both Nothing and 0 are rejected.
            If Code_unite_mesure = 0 Or IsNothing(Code_unite_mesure) Then

                AfficherMessageErreur(TypeMessage.ERREUR_SELECTION, "l'unité de mesure")
                Return False
            End If

            Return True
        End If
    End Function

    Public Overrides Function ToString() As String
        Return "CRITERE_ECONOMIQUE:" & _Nom
    End Function

    Public Overrides Function GetCode() As Integer
        Return Code_critere_economique
    End Function

    Friend Function GetCritereCommun() As CritereCommunEleveur
        Dim nomUnite As String = ""
        ' If the code is Nothing, the comparison is Nothing and treated as False, so the unit name
        ' stays "". A nonzero code reads the name through UniteX.
        If Code_unite_mesure <> 0 Then nomUnite = Me.UniteX.NomTraduction
        ' With the helpers below, the criterion is always shown as a text box. It is enabled
        ' unless its code is in the unavailable list.
        Dim crit As CritereCommunEleveur = New CritereCommunEleveur() With {.Code_critere = Code_critere_economique, _
                                                                             .NomTraduction = Me.NomTraduction, _
                                                                             .NomUniteMesure = nomUnite, _
                                                                             .Type_critere = TypeCritere.CritereEconomique, _
                                                                             .EstCheckBox = IsCheckbox(), _
                                                                             .EstTextBox = IsTextbox(), _
                                                                             .EstComboBox = IsCombobox(), _
                                                                             .IsEnabled = Me.IsEnabled()}
        Return crit
    End Function

    Private Function IsEnabled() As Boolean
        ' The code is cast to CodesCriteresEconomiques and looked up in the list. Only
        ' PrixAchatAnimal is listed, so only that criterion is disabled.
        If RenvoieListeCriteresPasDispo().Contains(CType(Me.Code_critere_economique, CodesCriteresEconomiques)) Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function IsCombobox() As Boolean
        Return False
    End Function

    Private Function IsTextbox() As Boolean
        Return True
    End Function

    Private Function IsCheckbox() As Boolean
        Return False
    End Function

    Private Function RenvoieListeCriteresPasDispo() As List(Of CodesCriteresEconomiques)
        Return {CodesCriteresEconomiques.PrixAchatAnimal}.ToList()
    End Function

End Class
