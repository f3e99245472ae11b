''' <summary>
''' Maps the TRADUCTION table.
''' </summary>
<Table(Name:="TRADUCTION")>
Public Class Traduction
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Each setter raises this event through OnPropertyChanged only after storing a changed value,
    ''' and passes its own property name.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code As Integer

    ''' <summary>
    ''' Code, Nom_table, Nom_champ, Langue and Marque are all flagged IsPrimaryKey, so a row is
    ''' identified by all five together. Storage lets LINQ to SQL fill the field directly, so
    ''' loading a row raises no event.
    ''' </summary>
    <Column(Storage:="_Code", IsPrimaryKey:=True)>
    Public Property Code() As Integer
        Get
            Return _Code
        End Get
        Set(ByVal value As Integer)
            ' Assigning a value that IsEquals reports equal raises nothing, so re-setting the same
            ' value does not notify bindings.
            If Not IsEquals(_Code, value) Then
                _Code = value
                OnPropertyChanged("Code")
            End If
        End Set
    End Property

    Private _Nom As String

    ''' <summary>
    ''' Nom is the only column here that is not part of the key.
    ''' </summary>
    <Column(Storage:="_Nom")>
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

    Private _Nom_table As String

    ''' <summary>
    ''' Together with Nom_champ, this names the table and field that the translated row belongs to.
    ''' </summary>
    <Column(Storage:="_Nom_table", IsPrimaryKey:=True)>
    Public Property Nom_table() As String
        Get
            Return _Nom_table
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom_table, value) Then
                _Nom_table = value
                OnPropertyChanged("Nom_table")
            End If
        End Set
    End Property

    Private _Nom_champ As String

    <Column(Storage:="_Nom_champ", IsPrimaryKey:=True)>
    Public Property Nom_champ() As String
        Get
            Return _Nom_champ
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom_champ, value) Then
                _Nom_champ = value
                OnPropertyChanged("Nom_champ")
            End If
        End Set
    End Property

    Private _Langue As String

    ''' <summary>
    ''' Because Langue is in the key, one field can have one row per language.
    ''' </summary>
    <Column(Storage:="_Langue", IsPrimaryKey:=True)>
    Public Property Langue() As String
        Get
            Return _Langue
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Langue, value) Then
                _Langue = value
                OnPropertyChanged("Langue")
            End If
        End Set
    End Property

    Private _Marque As String

    ''' <summary>
    ''' Marque completes the key, so the same field and language can carry a separate row for each
    ''' Marque value.
    ''' </summary>
    <Column(Storage:="_Marque", IsPrimaryKey:=True)>
    Public Property Marque() As String
        Get
            Return _Marque
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Marque, value) Then
                _Marque = value
                OnPropertyChanged("Marque")
            End If
        End Set
    End Property

End Class
