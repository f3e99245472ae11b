''' <summary>
''' Holds the production description being set up: level, production, race, phase and ration type.
''' All five properties share one guard. A new value is stored and announced only when IsEquals
''' judges it different from the current one, so assigning the same value again leaves the field
''' alone and raises no change.
''' </summary>
Public Class ProductionConcret
    Inherits BaseModeleParametrage

    Private _niveau As Niveau
    Private _production As Production
    Private _race As Race
    Private _phase As Phase
    Private _TypeRation As TypeRation

    Public Property Niveau As Niveau
        Get
            Return _niveau
        End Get
        Set(value As Niveau)
            ' The empty Then branch is deliberate: when the values are judged equal, nothing is
            ' stored and no notification reaches bound views.
            If IsEquals(value, _niveau) Then
            Else
                _niveau = value
                OnPropertyChanged("Niveau")
            End If
        End Set
    End Property

    Public Property Production As Production
        Get
            Return _production
        End Get
        Set(value As Production)
            If IsEquals(value, _production) Then
            Else
                _production = value
                OnPropertyChanged("Production")
            End If
        End Set
    End Property

    Public Property Race As Race
        Get
            Return _race
        End Get
        Set(value As Race)
            If IsEquals(value, _race) Then
            Else
                _race = value
                OnPropertyChanged("Race")
            End If
        End Set
    End Property

    Public Property Phase As Phase
        Get
            Return _phase
        End Get
        Set(value As Phase)
            If IsEquals(value, _phase) Then
            Else
                _phase = value
                OnPropertyChanged("Phase")
            End If
        End Set
    End Property

    Public Property TypeRation As TypeRation
        Get
            Return _TypeRation
        End Get
        Set(value As TypeRation)
            ' Same guard as the other properties, so a repeated ration type does not trigger a
            ' refresh.
            If IsEquals(value, _TypeRation) Then
            Else
                _TypeRation = value
                OnPropertyChanged("TypeRation")
            End If
        End Set
    End Property
End Class
