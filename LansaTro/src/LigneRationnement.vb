''' <summary>
''' Holds one line of a rationing table. The weight, the CI level code and the GMQ are set by the
''' constructor. The other Single values and the Ration are filled later through their properties.
''' The class does no computation and does not check values, so each value is whatever was last
''' assigned, and a value never assigned stays 0 or Nothing.
''' </summary>
Public Class LigneRationnement
    Private _poids As Integer
    ''' <summary>
    ''' Stays Nothing until RationLigne is assigned, because the constructor never sets it.
    ''' </summary>
    Private _ration As Ration
    Private _codeNiveauCI As Integer
    Private _correctifMSFI As Single
    Private _MSFIplan As Single
    Private _MSTI As Single
    Private _MSTI100kg As Single
    Private _EffetGMQ As Single
    Private _MSTI100kgDef As Single
    Private _MSFIkgMS As Single
    Private _GMQ As Single
    Private _MSConcentre As Single


    Public Property Poids() As Integer
        Get
            Return _poids
        End Get
        Set(ByVal value As Integer)
            _poids = value
        End Set
    End Property


    Public Property RationLigne() As Ration
        Get
            Return _ration
        End Get
        Set(ByVal value As Ration)
            _ration = value
        End Set
    End Property

    Public Property CodeNiveauCI() As Integer
        Get
            Return _codeNiveauCI
        End Get
        Set(ByVal value As Integer)
            _codeNiveauCI = value
        End Set
    End Property

    ''' <summary>
    ''' The GMQ arrives as an Integer, but it is stored in a Single field, so a later assignment
    ''' through the GMQ property can hold a fractional value.
    ''' </summary>
    Public Sub New(ByVal poids As Integer, ByVal codeNiveauCI As Integer, ByVal gmq As Integer)
        _poids = poids
        _codeNiveauCI = codeNiveauCI
        _GMQ = gmq
    End Sub
    ''' <summary>
    ''' The setter stores the value as given, with no range check and no recalculation of other
    ''' fields.
    ''' </summary>
    Public Property CorrectifMSFI() As Single
        Get
            Return _correctifMSFI
        End Get
        Set(ByVal value As Single)
            _correctifMSFI = value

        End Set
    End Property

    Public Property MSFIplan() As Single
        Get
            Return _MSFIplan
        End Get
        Set(ByVal value As Single)
            _MSFIplan = value
        End Set
    End Property

    Public Property MSTI() As Single
        Get
            Return _MSTI
        End Get
        Set(ByVal value As Single)
            _MSTI = value
        End Set
    End Property

    Public Property MSTI100kg() As Single
        Get
            Return _MSTI100kg
        End Get
        Set(ByVal value As Single)
            _MSTI100kg = value
        End Set
    End Property

    Public Property EffetGMQ() As Single
        Get
            Return _EffetGMQ
        End Get
        Set(ByVal value As Single)
            _EffetGMQ = value
        End Set
    End Property

    Public Property MSTI100kgDef() As Single
        Get
            Return _MSTI100kgDef
        End Get
        Set(ByVal value As Single)
            _MSTI100kgDef = value
        End Set
    End Property

    Public Property MSFIkgMS() As Single
        Get
            Return _MSFIkgMS
        End Get
        Set(ByVal value As Single)
            _MSFIkgMS = value
        End Set
    End Property

    Public Property GMQ() As Single
        Get
            Return _GMQ
        End Get
        Set(ByVal value As Single)
            _GMQ = value
        End Set
    End Property

    Public Property MSConcentre() As Single
        Get
            Return _MSConcentre
        End Get
        Set(ByVal value As Single)
            _MSConcentre = value
        End Set
    End Property
End Class
