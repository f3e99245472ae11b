''' <summary>
''' The values a ration's supplies (ApportsCalcul) and needs (BesoinsCalcul) share: intake (MSTI,
''' before and after the corrections), energy, minerals, digestible amino acids and the protein
''' system in use. A setter notifies only a real change.
''' </summary>
Public MustInherit Class ListeApportsBesoins
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only through OnPropertyChanged, which Changer calls and SystemeProteique's setter
    ''' calls directly.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The field is passed ByRef, so this one helper both writes the backing field and raises the
    ''' event for every Single property. The nom passed must be the property's own name, since
    ''' listeners match on that string.
    ''' </summary>
    Private Sub Changer(ByRef champ As Single, ByVal valeur As Single, ByVal nom As String)
        If Not IsEquals(champ, valeur) Then
            champ = valeur
            OnPropertyChanged(nom)
        End If
    End Sub

    ''' <summary>
    ''' All of these Singles start at 0 until a setter runs.
    ''' </summary>
    Private _MSTI, _MSTIAvantCorrection, _MSTIApresCorrectionCS, _UFL, _P, _Ca, _Lysdi, _Metdi, _MPRBase, _CorrBesCa As Single
    Private _systemeProteique As SystemeProteiqueCalcul

    Public Property MSTI As Single
        Get
            Return _MSTI
        End Get
        Set(ByVal value As Single)
            ' For example, with MSTI at 12.5, setting 12.5 changes nothing and raises no event,
            ' while setting 13 stores 13 and raises "MSTI".
            Changer(_MSTI, value, "MSTI")
        End Set
    End Property

    Public Property MSTIAvantCorrection As Single
        Get
            Return _MSTIAvantCorrection
        End Get
        Set(ByVal value As Single)
            Changer(_MSTIAvantCorrection, value, "MSTIAvantCorrection")
        End Set
    End Property

    Public Property MSTIApresCorrectionCS As Single
        Get
            Return _MSTIApresCorrectionCS
        End Get
        Set(ByVal value As Single)
            Changer(_MSTIApresCorrectionCS, value, "MSTIApresCorrectionCS")
        End Set
    End Property

    Public Property UFL As Single
        Get
            Return _UFL
        End Get
        Set(ByVal value As Single)
            Changer(_UFL, value, "UFL")
        End Set
    End Property

    Public Property P As Single
        Get
            Return _P
        End Get
        Set(ByVal value As Single)
            Changer(_P, value, "P")
        End Set
    End Property

    Public Property Ca As Single
        Get
            Return _Ca
        End Get
        Set(ByVal value As Single)
            Changer(_Ca, value, "Ca")
        End Set
    End Property

    Public Property Lysdi As Single
        Get
            Return _Lysdi
        End Get
        Set(ByVal value As Single)
            Changer(_Lysdi, value, "Lysdi")
        End Set
    End Property

    Public Property Metdi As Single
        Get
            Return _Metdi
        End Get
        Set(ByVal value As Single)
            Changer(_Metdi, value, "Metdi")
        End Set
    End Property

    Public Property MPRBase As Single
        Get
            Return _MPRBase
        End Get
        Set(ByVal value As Single)
            Changer(_MPRBase, value, "MPRBase")
        End Set
    End Property

    Public Property CorrBesCa As Single
        Get
            Return _CorrBesCa
        End Get
        Set(ByVal value As Single)
            Changer(_CorrBesCa, value, "CorrBesCa")
        End Set
    End Property

    Public Property SystemeProteique As SystemeProteiqueCalcul
        Get
            Return _systemeProteique
        End Get
        Set(ByVal value As SystemeProteiqueCalcul)
            ' This setter does not go through Changer, which takes only Single fields, and it has
            ' no equality check. It therefore raises "SystemeProteique" on every set, even when
            ' the same value is assigned again.
            _systemeProteique = value
            OnPropertyChanged("SystemeProteique")
        End Set
    End Property
End Class
