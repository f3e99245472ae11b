''' <summary>
''' Maps the CARACTERISTIQUE_BOUTON table.
''' </summary>
<Table(Name:="CARACTERISTIQUE_BOUTON")>
Public Class CaracteristiqueBouton
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_bouton As Integer

    ''' <summary>
    ''' Code_bouton and Code_caracteristique both carry IsPrimaryKey, so a row is identified by the
    ''' pair. The same button code can appear with many characteristic codes, and the reverse.
    ''' </summary>
    <Column(Storage:="_Code_bouton", IsPrimaryKey:=True)>
    Public Property Code_bouton() As Integer
        Get
            Return _Code_bouton
        End Get
        Set(ByVal value As Integer)
            ' Every setter here follows the same pattern: the field changes and PropertyChanged
            ' fires only when IsEquals finds the value different.
            If Not IsEquals(_Code_bouton, value) Then
                _Code_bouton = value
                OnPropertyChanged("Code_bouton")
            End If
        End Set
    End Property

    Private _Code_caracteristique As Integer

    <Column(Storage:="_Code_caracteristique", IsPrimaryKey:=True)>
    Public Property Code_caracteristique() As Integer
        Get
            Return _Code_caracteristique
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_caracteristique, value) Then
                _Code_caracteristique = value
                OnPropertyChanged("Code_caracteristique")
            End If
        End Set
    End Property

    Private _No_Ordre As Integer

    ''' <summary>
    ''' No_Ordre is an ordinary column outside the key. It can change without changing which row
    ''' this object stands for.
    ''' </summary>
    <Column(Storage:="_No_Ordre")>
    Public Property No_Ordre() As Integer
        Get
            Return _No_Ordre
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_No_Ordre, value) Then
                _No_Ordre = value
                OnPropertyChanged("No_Ordre")
            End If
        End Set
    End Property

End Class
