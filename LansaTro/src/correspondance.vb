''' <summary>
''' Maps the initial periodicity, the initial user and that user's region to the periodicity used
''' for the transfer. Every id stays 0 until it is set.
''' </summary>
Class Correspondance
    ''' <summary>
    ''' Id Bdd de la périodicité initial
    ''' </summary>
    Private _codeInitial As Integer
    Property CodeInitial() As Integer
        Get
            Return _codeInitial
        End Get
        Set(value As Integer)
            ' The field is written only when IsEquals reports a difference. The other three
            ' setters follow the same rule.
            If Not IsEquals(_codeInitial, value) Then _codeInitial = value
        End Set
    End Property

    ''' <summary>
    ''' Id Bdd Initial d'un utilisateur 
    ''' </summary>
    Private _codeUserInitial As Integer
    Property CodeUserInitial() As Integer
        Get
            Return _codeUserInitial
        End Get
        Set(value As Integer)
            If Not IsEquals(_codeUserInitial, value) Then _codeUserInitial = value
        End Set
    End Property

    ''' <summary>
    ''' Id Bdd Region d'un utilisateur initial 
    ''' </summary>
    Private _codeRegionUserInitial As Integer
    Property CodeRegionUserInitial() As Integer
        Get
            Return _codeRegionUserInitial
        End Get
        Set(value As Integer)
            If Not IsEquals(_codeRegionUserInitial, value) Then _codeRegionUserInitial = value
        End Set
    End Property

    ''' <summary>
    ''' Id Bdd de la périodicité pour le Transfert
    ''' </summary>
    Private _codeTransfert As Integer
    Property CodeTransfert() As Integer
        Get
            Return _codeTransfert
        End Get
        Set(value As Integer)
            If Not IsEquals(_codeTransfert, value) Then _codeTransfert = value
        End Set
    End Property
End Class
