''' <summary>
''' Maps the BOUTON_APPLICATION_JALVELIO table.
''' </summary>
<Table(Name:="BOUTON_APPLICATION_JALVELIO")>
Public Class BoutonApplicationJalvelio
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the setters of the scalar columns; assigning BoutonX or IllustrationX raises
    ''' nothing.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_application_jalvelio As Integer

    ''' <summary>
    ''' Code_application_jalvelio, Code_bouton and Code_illustration together form the primary key,
    ''' so a row is identified by the three codes at once.
    ''' </summary>
    <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)>
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

    Private _Code_bouton As Integer

    <Column(Storage:="_Code_bouton", IsPrimaryKey:=True)>
    Public Property Code_bouton() As Integer
        Get
            Return _Code_bouton
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_bouton, value) Then
                _Code_bouton = value
                OnPropertyChanged("Code_bouton")
            End If
        End Set
    End Property

    Private _Code_illustration As Integer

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

    Private _Code_region As Integer

    ''' <summary>
    ''' Code_region is an ordinary column outside the key, so changing it does not change which row
    ''' this is.
    ''' </summary>
    <Column(Storage:="_Code_region")>
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The EntityRef holds the Bouton matched through Code_bouton; on a loaded row, LINQ to SQL
    ''' resolves it from the key when BoutonX is read.
    ''' </summary>
    Private _BoutonX As EntityRef(Of Bouton)

    ''' <summary>
    ''' ThisKey names this row's Code_bouton; with no OtherKey given, it is matched against the
    ''' primary key of Bouton, which is Code_bouton.
    ''' </summary>
    <Association(Storage:="_BoutonX", ThisKey:="Code_bouton")>
    Public Property BoutonX() As Bouton
        Get
            Return _BoutonX.Entity
        End Get
        Set(ByVal value As Bouton)
            _BoutonX.Entity = value
            ' A Bouton copies its code straight into the field, so no PropertyChanged for
            ' Code_bouton is raised. Setting Nothing clears the reference but keeps the previous
            ' code.
            If Not IsNothing(value) Then _Code_bouton = value.Code_bouton
        End Set
    End Property

    Private _Hauteur_pc As String

    <Column(Storage:="_Hauteur_pc")>
    Public Property Hauteur_pc() As String
        Get
            Return _Hauteur_pc
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Hauteur_pc, value) Then
                _Hauteur_pc = value
                OnPropertyChanged("Hauteur_pc")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as BoutonX, through Code_illustration and the primary key of Illustration.
    ''' </summary>
    Private _IllustrationX As EntityRef(Of Illustration)

    <Association(Storage:="_IllustrationX", ThisKey:="Code_illustration")>
    Public Property IllustrationX() As Illustration
        Get
            Return _IllustrationX.Entity
        End Get
        Set(ByVal value As Illustration)
            _IllustrationX.Entity = value
            ' As for BoutonX, the key field is written without notification and is kept when
            ' Nothing is assigned.
            If Not IsNothing(value) Then _Code_illustration = value.Code_illustration
        End Set
    End Property

    Private _Largeur_pc As String

    <Column(Storage:="_Largeur_pc")>
    Public Property Largeur_pc() As String
        Get
            Return _Largeur_pc
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Largeur_pc, value) Then
                _Largeur_pc = value
                OnPropertyChanged("Largeur_pc")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not a Column: the brush is neither read from nor saved to the table, and is Nothing until
    ''' code sets it.
    ''' </summary>
    Public Property Image As System.Windows.Media.ImageBrush

End Class
