''' <summary>
''' Maps the MODELE_NATIONAL_BOUTON table.
''' </summary>
<Table(Name:="MODELE_NATIONAL_BOUTON")>
Public Class ModeleNationalBouton
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the setters through OnPropertyChanged, only when a value actually changes.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Part of a five-column primary key with Code_modele_national, Code_pays, Code_illustration
    ''' and No_page, so the same Code_bouton can appear once for each combination of the other four.
    ''' </summary>
    Private _Code_bouton As Integer

    <Column(Storage:="_Code_bouton", IsPrimaryKey:=True)>
    Public Property Code_bouton() As Integer
        Get
            Return _Code_bouton
        End Get
        Set(ByVal value As Integer)
            ' The comparison comes first: assigning an equal value leaves the field alone and
            ' raises no event.
            If Not IsEquals(_Code_bouton, value) Then
                _Code_bouton = value
                OnPropertyChanged("Code_bouton")
            End If
        End Set
    End Property

    Private _Code_modele_national As Integer

    <Column(Storage:="_Code_modele_national", IsPrimaryKey:=True)>
    Public Property Code_modele_national() As Integer
        Get
            Return _Code_modele_national
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_modele_national, value) Then
                _Code_modele_national = value
                OnPropertyChanged("Code_modele_national")
            End If
        End Set
    End Property

    Private _Code_pays As Integer

    <Column(Storage:="_Code_pays", IsPrimaryKey:=True)>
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

    Private _Code_illustration As Integer

    ''' <summary>
    ''' Also the ThisKey of the IllustrationX association, which keeps this column and IllustrationX
    ''' tied together.
    ''' </summary>
    <Column(Storage:="_Code_illustration", IsPrimaryKey:=True)>
    Public Property Code_illustration() As Integer
        Get
            Return _Code_illustration
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_illustration, value) Then
                _Code_illustration = value
                OnPropertyChanged("Code_illustration")
            End If
        End Set
    End Property

    Private _No_page As Integer

    <Column(Storage:="_No_page", IsPrimaryKey:=True)>
    Public Property No_page() As Integer
        Get
            Return _No_page
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_page, value) Then
                _No_page = value
                OnPropertyChanged("No_page")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The position columns are non-nullable integers; a new object starts at 0 for both.
    ''' </summary>
    Private _Xpos As Integer

    <Column(Storage:="_Xpos")>
    Public Property Xpos() As Integer
        Get
            Return _Xpos
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Xpos, value) Then
                _Xpos = value
                OnPropertyChanged("Xpos")
            End If
        End Set
    End Property

    Private _Ypos As Integer

    <Column(Storage:="_Ypos")>
    Public Property Ypos() As Integer
        Get
            Return _Ypos
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Ypos, value) Then
                _Ypos = value
                OnPropertyChanged("Ypos")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Optional numeric values that are Nothing when the column is NULL.
    ''' </summary>
    Private _Valeur1 As Nullable(Of Single)

    <Column(Storage:="_Valeur1", CanBeNull:=True)>
    Public Property Valeur1() As Nullable(Of Single)
        Get
            Return _Valeur1
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Valeur1, value) Then
                _Valeur1 = value
                OnPropertyChanged("Valeur1")
            End If
        End Set
    End Property

    Private _Valeur2 As Nullable(Of Single)

    <Column(Storage:="_Valeur2", CanBeNull:=True)>
    Public Property Valeur2() As Nullable(Of Single)
        Get
            Return _Valeur2
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(_Valeur2, value) Then
                _Valeur2 = value
                OnPropertyChanged("Valeur2")
            End If
        End Set
    End Property

    Private _Texte1 As String

    <Column(Storage:="_Texte1")>
    Public Property Texte1() As String
        Get
            Return _Texte1
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Texte1, value) Then
                _Texte1 = value
                OnPropertyChanged("Texte1")
            End If
        End Set
    End Property

    Private _Texte2 As String

    <Column(Storage:="_Texte2")>
    Public Property Texte2() As String
        Get
            Return _Texte2
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Texte2, value) Then
                _Texte2 = value
                OnPropertyChanged("Texte2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Non-nullable Single that starts at 0 on a new object.
    ''' </summary>
    Private _Echelle As Single

    <Column(Storage:="_Echelle")>
    Public Property Echelle() As Single
        Get
            Return _Echelle
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(_Echelle, value) Then
                _Echelle = value
                OnPropertyChanged("Echelle")
            End If
        End Set
    End Property

    Private _Statut As Nullable(Of Byte)

    <Column(Storage:="_Statut", CanBeNull:=True)>
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return _Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' No comparison and no event here, unlike the other setters.
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' EntityRef holding the related Bouton, associated through Code_bouton.
    ''' </summary>
    Private _BoutonX As EntityRef(Of Bouton)

    <Association(Storage:="_BoutonX", ThisKey:="Code_bouton")>
    Public Property BoutonX() As Bouton
        Get
            Return _BoutonX.Entity
        End Get
        Set(ByVal value As Bouton)
            ' Stores the entity, then writes its Code_bouton straight into the field, skipping the
            ' setter, so Code_bouton changes without a PropertyChanged. Assigning Nothing clears
            ' the reference but leaves the old Code_bouton in place.
            _BoutonX.Entity = value
            If Not IsNothing(value) Then _Code_bouton = value.Code_bouton
        End Set
    End Property

    Private _IllustrationX As EntityRef(Of Illustration)

    <Association(Storage:="_IllustrationX", ThisKey:="Code_illustration")>
    Public Property IllustrationX() As Illustration
        Get
            Return _IllustrationX.Entity
        End Get
        Set(ByVal value As Illustration)
            ' Same pattern as BoutonX: the key field follows the assigned Illustration, and it
            ' stays unchanged when Nothing is assigned.
            _IllustrationX.Entity = value
            If Not IsNothing(value) Then _Code_illustration = value.Code_illustration
        End Set
    End Property

End Class
