''' <summary>
''' Holds six integer values plus one PeriodeEngraissement value, each behind a property whose
''' setter writes the field only when FunctionsApplication.IsEquals reports the new value differs
''' from the current one. Clone returns a memberwise copy, so it can be used to snapshot the current
''' values before editing them.
''' </summary>
Public Class PeriodeEngraissementDonnees
    Implements ICloneable


#Region "Variables Publics"

    ''' <summary>
    ''' Nothing in this class keeps this code consistent with PeriodeChoisi; callers must set both.
    ''' </summary>
    Private _codePeriodeChoisi As Integer

    Public Property CodePeriodeChoisi() As Integer
        Get
            Return Me._codePeriodeChoisi
        End Get
        Set(ByVal value As Integer)
            ' The field changes only when IsEquals returns False; if IsEquals treats two differing
            ' values as equal, the old value is kept.
            If Not FunctionsApplication.IsEquals(Me._codePeriodeChoisi, value) Then
                Me._codePeriodeChoisi = value
            End If
        End Set
    End Property

    Private _periodeChoisi As PeriodeEngraissement

    Public Property PeriodeChoisi() As PeriodeEngraissement
        Get
            Return Me._periodeChoisi
        End Get
        Set(ByVal value As PeriodeEngraissement)
            ' The value is stored as passed, with no copy made here.
            If Not FunctionsApplication.IsEquals(Me._periodeChoisi, value) Then
                Me._periodeChoisi = value
            End If
        End Set
    End Property

    Private _gmqBande As Integer

    Public Property GmqBande() As Integer
        Get
            Return Me._gmqBande
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._gmqBande, value) Then
                Me._gmqBande = value
            End If
        End Set
    End Property

    Private _poidsEntree As Integer

    Public Property PoidsEntree() As Integer
        Get
            Return Me._poidsEntree
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._poidsEntree, value) Then
                Me._poidsEntree = value
            End If
        End Set
    End Property

    Private _rendement As Integer

    Public Property Rendement() As Integer
        Get
            Return Me._rendement
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._rendement, value) Then
                Me._rendement = value
            End If
        End Set
    End Property

    Private _poidsCarcasse As Integer

    Public Property PoidsCarcasse() As Integer
        Get
            Return Me._poidsCarcasse
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._poidsCarcasse, value) Then
                Me._poidsCarcasse = value
            End If
        End Set
    End Property

    Private _rationUnique As Integer

    Public Property RationUnique() As Integer
        Get
            Return Me._rationUnique
        End Get
        Set(ByVal value As Integer)
            If Not FunctionsApplication.IsEquals(Me._rationUnique, value) Then
                Me._rationUnique = value
            End If
        End Set
    End Property

#End Region

#Region "Constructeur"

    ''' <summary>
    ''' Fields keep their defaults: zero for the integers and the default value for PeriodeChoisi.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Clone"

    Public Function Clone() As Object Implements System.ICloneable.Clone

        ' The copy is shallow. Each field is copied as it stands, and whatever PeriodeChoisi
        ' refers to is not cloned.
        Return MyBase.MemberwiseClone()

    End Function

#End Region

End Class
