''' <summary>
''' Holds a technician's name, state object and save date for the parametrage model. Nom and
''' Date_sauvegarde raise OnPropertyChanged only when IsEquals reports a different value, so
''' repeating the same assignment fires no event.
''' </summary>
Public Class BaseTechnicien
    Inherits BaseModeleParametrage


#Region "Declaration Variables"
    Private _Nom As String
    ''' <summary>
    ''' Starts as a new Etat, so Etat is not Nothing until a caller assigns Nothing.
    ''' </summary>
    Private _etat As New Etat
    Private _Date_sauvegarde As Date
#End Region

#Region "Getters/Setters"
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

    Public Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(ByVal value As Etat)
            ' Replaces the reference without any change notification, unlike the other two
            ' setters.
            _etat = value
        End Set
    End Property

    Public Property Date_sauvegarde() As Date
        Get
            Return _Date_sauvegarde
        End Get
        Set(ByVal value As Date)
            If Not IsEquals(_Date_sauvegarde, value) Then
                _Date_sauvegarde = value
                OnPropertyChanged("Date_sauvegarde")
            End If

        End Set
    End Property
#End Region




End Class
