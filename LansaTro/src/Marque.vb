''' <summary>
''' Maps the MARQUE table.
''' </summary>
<Table(Name:="MARQUE")>
Public Class Marque
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_marque As Integer

    ''' <summary>
    ''' Code_marque is the only column marked IsPrimaryKey.
    ''' </summary>
    <Column(Storage:="_Code_marque", IsPrimaryKey:=True)>
    Public Property Code_marque() As Integer
        Get
            Return _Code_marque
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_marque, value) Then
                _Code_marque = value
                OnPropertyChanged("Code_marque")
            End If
        End Set
    End Property

    Private _Code_presentation As Nullable(Of Integer)

    ''' <summary>
    ''' Nullable and CanBeNull, so a brand may have no presentation. This is also the key the
    ''' PresentationX association links through.
    ''' </summary>
    <Column(Storage:="_Code_presentation", CanBeNull:=True)>
    Public Property Code_presentation() As Nullable(Of Integer)
        Get
            Return _Code_presentation
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(_Code_presentation, value) Then
                _Code_presentation = value
                OnPropertyChanged("Code_presentation")
            End If
        End Set
    End Property

    Private _Nom As String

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

    Private _PresentationX As EntityRef(Of Presentation)

    ''' <summary>
    ''' ThisKey ties the association to Code_presentation, and the related Presentation is held in
    ''' the EntityRef field.
    ''' </summary>
    <Association(Storage:="_PresentationX", ThisKey:="Code_presentation")>
    Public Property PresentationX() As Presentation
        Get
            Return _PresentationX.Entity
        End Get
        Set(ByVal value As Presentation)
            ' Assigning an entity copies its Code_presentation straight into the backing field.
            ' This bypasses the Code_presentation setter, so no PropertyChanged is raised for that
            ' code. Assigning Nothing clears the entity but leaves the stored code as it was.
            _PresentationX.Entity = value
            If Not IsNothing(value) Then _Code_presentation = value.Code_presentation
        End Set
    End Property

End Class
