''' <summary>
''' CritereCommunEleveur holds one criterion: its codes (Code_critere, Code_niveau, Code_race,
''' Code_phase, Code_type_ration), its type, a nullable current value, a reference value and
''' optional bounds, and it raises change notifications for most of the members a view binds to.
''' When EstComboBox is set, Valeur and a zero-based combo index are kept in step through the offset
''' from GetAdditifCbx, and IndexComboBoxReference maps the reference value the same way.
''' CritereValide checks Valeur against its bounds and, on failure, shows a message and rolls back
''' to the last accepted value. CriteresEleveurModel is declared with no members.
''' </summary>
Public Class CriteresEleveurModel

End Class

Public Class CritereCommunEleveur
    Inherits BaseModeleParametrage

    ''' <summary>
    ''' Each new criterion starts valid, with empty label and unit texts and zero for Batiment, Eau
    ''' and Paille.
    ''' </summary>
    Public Sub New()
        _NomTraduction = ""
        _NomUniteMesure = ""
        _IsValide = True
        _batiment = 0
        _eau = 0
        _paille = 0
    End Sub

    Private _Code_critere As Integer
    Public Property Code_critere() As Integer
        Get
            Return _Code_critere
        End Get
        Set(ByVal value As Integer)
            ' The field is assigned and notified only when IsEquals reports a difference, so
            ' setting the same value raises no event.
            If IsEquals(_Code_critere, value) = False Then
                _Code_critere = value
                OnPropertyChanged("Code_critere")
            End If
        End Set
    End Property

    Private _type_critere As Declarations.TypeCritere
    Public Property Type_critere() As Declarations.TypeCritere
        Get
            Return _type_critere
        End Get
        Set(ByVal value As Declarations.TypeCritere)
            If IsEquals(_type_critere, value) = False Then
                _type_critere = value
                OnPropertyChanged("Type_critere")
            End If
        End Set
    End Property
    Public IsDataBaseAdded As Boolean = False

    Private _Code_niveau As Integer
    Public Property Code_niveau() As Integer
        Get
            Return _Code_niveau
        End Get
        Set(ByVal value As Integer)
            ' Unlike Code_critere and Code_phase, this setter raises no change notification, and
            ' neither do Code_race or Code_type_ration.
            If IsEquals(_Code_niveau, value) = False Then
                _Code_niveau = value
            End If
        End Set
    End Property

    Private _Code_race As Integer
    Public Property Code_race() As Integer
        Get
            Return _Code_race
        End Get
        Set(ByVal value As Integer)
            If IsEquals(_Code_race, value) = False Then
                _Code_race = value
            End If
        End Set
    End Property

    Private _Code_phase As Integer
    Public Property Code_phase() As Integer
        Get
            Return _Code_phase
        End Get
        Set(ByVal value As Integer)
            If IsEquals(_Code_phase, value) = False Then
                _Code_phase = value
                OnPropertyChanged("Code_phase")
            End If
        End Set
    End Property

    Private _Code_type_ration As Integer
    Public Property Code_type_ration() As Integer
        Get
            Return _Code_type_ration
        End Get
        Set(ByVal value As Integer)
            If IsEquals(_Code_type_ration, value) = False Then
                _Code_type_ration = value
            End If
        End Set
    End Property

    Private _Valeur As Nullable(Of Single)
    Public Property Valeur() As Nullable(Of Single)
        Get
            Return _Valeur
        End Get
        Set(ByVal value As Nullable(Of Single))
            If IsEquals(_Valeur, value) = False Then
                _Valeur = value
                ' In combo mode the stored value is turned back into a zero-based index. For
                ' example, a Valeur of 3 gives index 2 when the offset is 1, or index 3 for the
                ' type-6 elevage criterion, whose offset is 0.
                If EstComboBox Then
                    _indexComboBox = _Valeur - GetAdditifCbx
                End If
                OnPropertyChanged("Valeur")
            End If
        End Set
    End Property

    Private _Valeur_ref As Nullable(Of Single)
    Public Property Valeur_ref() As Nullable(Of Single)
        Get
            Return _Valeur_ref
        End Get
        Set(ByVal value As Nullable(Of Single))
            If IsEquals(_Valeur_ref, value) = False Then
                _Valeur_ref = value
                If EstComboBox Then
                    _indexComboBoxReference = _Valeur_ref - GetAdditifCbx
                End If
                OnPropertyChanged("Valeur_ref")
            End If
        End Set
    End Property
    Private _Valeur_min As Nullable(Of Single)
    Public Property Valeur_min() As Nullable(Of Single)
        Get
            Return _Valeur_min
        End Get
        Set(ByVal value As Nullable(Of Single))
            If IsEquals(_Valeur_min, value) = False Then
                _Valeur_min = value
                OnPropertyChanged("Valeur_min")
            End If
        End Set
    End Property

    Private _Valeur_max As Nullable(Of Single)
    Public Property Valeur_max() As Nullable(Of Single)
        Get
            Return _Valeur_max
        End Get
        Set(ByVal value As Nullable(Of Single))
            If IsEquals(_Valeur_max, value) = False Then
                _Valeur_max = value
                OnPropertyChanged("Valeur_max")
            End If
        End Set
    End Property

    Private _ValeurPrecedent As Nullable(Of Single)
    Public Property ValeurPrecedent() As Nullable(Of Single)
        Get
            Return _ValeurPrecedent
        End Get
        Set(ByVal value As Nullable(Of Single))
            ' This field is written without notification and holds the last value CritereValide
            ' accepted, which it restores on failure.
            _ValeurPrecedent = value
        End Set
    End Property
    Private _NomTraduction As String = ""
    Public Property NomTraduction() As String
        Get
            Return _NomTraduction
        End Get
        Set(ByVal value As String)
            _NomTraduction = value
            OnPropertyChanged("NomTraduction")
        End Set
    End Property
    Private _NomUniteMesure As String = ""
    Public Property NomUniteMesure() As String
        Get
            Return _NomUniteMesure
        End Get
        Set(ByVal value As String)
            _NomUniteMesure = value
            OnPropertyChanged("NomUniteMesure")
        End Set
    End Property
    Private _IsEnabled As Boolean
    Public Property IsEnabled() As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(ByVal value As Boolean)
            _IsEnabled = value
            OnPropertyChanged("IsEnabled")
            ' IsReadOnly is notified as well, so bindings on it refresh whenever IsEnabled
            ' changes.
            OnPropertyChanged("IsReadOnly")
        End Set
    End Property

    Private _batiment As Integer = 0
    Public Property Batiment() As Integer
        Get
            Return _batiment
        End Get
        Set(ByVal value As Integer)
            _batiment = value
        End Set
    End Property

    Private _eau As Integer = 0
    Public Property Eau() As Integer
        Get
            Return _eau
        End Get
        Set(ByVal value As Integer)
            _eau = value
        End Set
    End Property

    Private _paille As Integer = 0
    Public Property Paille() As Integer
        Get
            Return _paille
        End Get
        Set(ByVal value As Integer)
            _paille = value
        End Set
    End Property
    Private _IsValide As Boolean = True
    Public Property IsValide() As Boolean
        Get
            Return _IsValide
        End Get
        Set(ByVal value As Boolean)
            _IsValide = value
            OnPropertyChanged("IsValide")
        End Set
    End Property
    Private _estComboBox As Boolean
    Public Property EstComboBox() As Boolean
        Get
            Return _estComboBox
        End Get
        Set(ByVal value As Boolean)
            ' EstComboBox must be set before Valeur, Valeur_ref or IndexComboBox are assigned, or
            ' the index and the value are not mapped onto each other.
            _estComboBox = value
        End Set
    End Property

    Private _estTextBox As Boolean
    Public Property EstTextBox() As Boolean
        Get
            Return _estTextBox
        End Get
        Set(ByVal value As Boolean)
            _estTextBox = value
        End Set
    End Property

    Private _EstCheckBox As Boolean
    Public Property EstCheckBox() As Boolean
        Get
            Return _EstCheckBox
        End Get
        Set(ByVal value As Boolean)
            _EstCheckBox = value
        End Set
    End Property
    Private _indexComboBox As Integer
    Public Property IndexComboBox() As Integer
        Get
            Return _indexComboBox
        End Get
        Set(ByVal value As Integer)
            _indexComboBox = value
            ' The setter writes the backing field directly, so selecting index 2 sets Valeur to 3
            ' (offset 1) but raises no Valeur notification and is not checked by IsEquals.
            If EstComboBox Then
                _Valeur = value + GetAdditifCbx
            End If

        End Set
    End Property
    Public ReadOnly Property GetAdditifCbx As Integer
        Get
            ' The offset is 0 only for a CritereElevage criterion with code 6, whose values line
            ' up with combo indexes. All other criteria store the index plus 1.
            If Type_critere = TypeCritere.CritereElevage And _Code_critere = 6 Then
                Return 0
            Else
                Return 1
            End If
        End Get
    End Property
    'initialisation valeur nomial ; Avec la valeur ref
    Friend Sub CopierValeurs()
        ' Going through the Valeur setter keeps the combo index in step and raises the Valeur
        ' notification.
        Valeur = Valeur_ref
    End Sub
    Private _indexComboBoxReference As Integer
    Public Property IndexComboBoxReference() As Integer
        Get
            Return _indexComboBoxReference
        End Get
        Set(ByVal value As Integer)
            _indexComboBoxReference = value
            ' The same offset rule as GetAdditifCbx is repeated here, but it is applied even when
            ' EstComboBox is false, and no notification is raised.
            If Type_critere = TypeCritere.CritereElevage And _Code_critere = 6 Then
                _Valeur_ref = value
            Else
                _Valeur_ref = value + 1
            End If

        End Set
    End Property

    Private _PotentielGenetique As Boolean

    Public Property PotentielGenetique() As Boolean
        Get
            Return _PotentielGenetique
        End Get
        Set(ByVal value As Boolean)
            _PotentielGenetique = value
            ' Setting true writes -1 straight to the field, with no notification and no index
            ' update. Setting false goes through Valeur, so it notifies and, in combo mode,
            ' updates the index.
            If value Then
                _Valeur = -1
            Else
                Valeur = 0
            End If
        End Set
    End Property

    Private _EffetAdaptation As Boolean

    Public Property EffetAdaptation() As Boolean
        Get
            Return _EffetAdaptation
        End Get
        Set(ByVal value As Boolean)
            _EffetAdaptation = value
            ' This follows the same -1 / 0 rule as PotentielGenetique, and both write the same
            ' Valeur.
            If value Then
                _Valeur = -1
            Else
                Valeur = 0
            End If
        End Set
    End Property

    Private _listeValeurs As List(Of String)

    Public Property ListeValeurs() As List(Of String)
        Get
            Return _listeValeurs
        End Get
        Set(ByVal value As List(Of String))
            _listeValeurs = value
            OnPropertyChanged("ListeValeurs")
        End Set
    End Property
    Friend Function CritereValide() As Boolean
        ' A bound of 0 counts as absent. With both bounds set, for example min 10 and max 50, a
        ' Valeur of 60 shows the message, is reset to ValeurPrecedent and returns False.
        If Val(Valeur_min) <> 0 And Val(Valeur_max) <> 0 Then
            If Valeur < Valeur_min OrElse Valeur > Valeur_max Then
                MsgBox(NomTraduction & " : " & Traduire("La valeur ne respecte pas les bornes") & " (" & Valeur_min & "-" & Valeur_max & ")")
                Valeur = ValeurPrecedent
                Return False
            End If
        Else
            ' When only one bound is present, each side is checked on its own, and the message
            ' leaves the missing side open.
            If Val(Valeur_max <> 0) Then
                If Valeur > Valeur_max Then
                    MsgBox(NomTraduction & " : " & Traduire("La valeur ne respecte pas les bornes") & " (" & Valeur_min & "-" & Valeur_max & ")")
                    Valeur = ValeurPrecedent
                    Return False
                End If
            End If
            If Val(Valeur_min <> 0) Then
                If Valeur < Valeur_min Then
                    MsgBox(NomTraduction & " : " & Traduire("La valeur ne respecte pas les bornes") & " (" & Valeur_min & "- ... )")
                    Valeur = ValeurPrecedent
                    Return False
                End If
            End If
        End If
        ' The accepted value is recorded here so that the next failed check rolls back to it.
        ValeurPrecedent = Valeur
        Return True
    End Function

End Class
