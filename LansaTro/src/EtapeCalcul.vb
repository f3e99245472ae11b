''' <summary>
''' Maps the ETAPE_CALCUL table.
''' </summary>
<Table(Name:="ETAPE_CALCUL")>
Public Class EtapeCalcul
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the setters of mapped columns, when the value really changes.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Numero As Integer

    ''' <summary>
    ''' Numero orders the steps when they are loaded for a production.
    ''' </summary>
    <Column(Storage:="_Numero")>
    Public Property Numero() As Integer
        Get
            Return _Numero
        End Get
        Set(ByVal value As Integer)
            ' Assigning the same step number raises nothing.
            If Not IsEquals(_Numero, value) Then
                _Numero = value
                OnPropertyChanged("Numero")
            End If
        End Set
    End Property

    Private _Moment As String

    <Column(Storage:="_Moment")>
    Public Property Moment() As String
        Get
            Return _Moment
        End Get
        Set(ByVal value As String)
            ' IsEquals decides what counts as a change for the Moment text.
            If Not IsEquals(_Moment, value) Then
                _Moment = value
                OnPropertyChanged("Moment")
            End If
        End Set
    End Property

    Private _Affiche_etape As Boolean

    <Column(Storage:="_Affiche_etape")>
    Public Property Affiche_etape() As Boolean
        Get
            Return _Affiche_etape
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change of Affiche_etape notifies.
            If Not IsEquals(_Affiche_etape, value) Then
                _Affiche_etape = value
                OnPropertyChanged("Affiche_etape")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Donnees and the four list properties below are not mapped columns. They are set without any
    ''' change notification.
    ''' </summary>
    Public Property Donnees As DonneesCalcul

    Public Property ListeNiveauCI As List(Of NiveauCI)

    Public Property ListeNiveauCINbJours As List(Of NiveauCIRobotCalcul)

    Public Property TableauCI As List(Of TableauComplementation)

    Public Property TableauCINbJours As List(Of TableauComplementation)

    Private _Code_etape_calcul As Integer

    <Column(Storage:="_Code_etape_calcul", IsPrimaryKey:=True)>
    Public Property Code_etape_calcul() As Integer
        Get
            Return _Code_etape_calcul
        End Get
        Set(ByVal value As Integer)
            ' Code_etape_calcul is the table's key; Id reads it, so both change together.
            If Not IsEquals(_Code_etape_calcul, value) Then
                _Code_etape_calcul = value
                OnPropertyChanged("Code_etape_calcul")
            End If
        End Set
    End Property

    ''' <summary>
    ''' MemberwiseClone is shallow: the copy has its own column values but shares the same Donnees
    ''' object and list instances. Replacing a list on the copy is independent, while adding to a
    ''' shared list shows in both.
    ''' </summary>
    Public Function Clone() As Object
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' The stage's key under the name the ration code compares with Code_etape_calcul of its rows.
    ''' </summary>
    Public ReadOnly Property Id As Integer
        Get
            ' Id has no storage of its own and always equals the current Code_etape_calcul.
            Return Code_etape_calcul
        End Get
    End Property

    ''' <summary>Index of the step's tab on the calculation page (ETAPE_CALCUL column).</summary>
    <Column(Storage:="_Numero_tab")>
    Public Property Numero_tab As Integer

End Class
