''' <summary>
''' Critère Economique
''' </summary>
Public Class CriteresEconomiques
    'Caractéristiques/Critère économique

    Friend Property source As List(Of CalculCritereEconomique) = Nothing
    Friend Property niveau As Single = 0 '0-->Elevage, 1-->Engraissement

    ''' <summary>
    ''' Each field is filled from the row of source whose Code_critere_economique matches a fixed
    ''' code, for example code 2 to _poidsEntree and code 11 to _PVsevrage. Codes 1 and 8 are not
    ''' read. Call this after source is set, because a Nothing source makes the query throw.
    ''' </summary>
    Public Sub InitCriteresEconomiques()
        ' SingleOrDefault gives the default of Valeur's type when no row has the code, so a
        ' missing criterion becomes 0. Two rows with the same code throw
        ' InvalidOperationException.
        Dim CriteresEconomiques = From crit In source Where crit.Code_critere_economique = 2 Select crit.Valeur
        _poidsEntree = CriteresEconomiques.SingleOrDefault

        ' The variable is reused for each code, and each query runs only when SingleOrDefault
        ' reads it, so every field reflects source at that moment.
        CriteresEconomiques = From crit In source Where crit.Code_critere_economique = 5 Select crit.Valeur
        _rendement = CriteresEconomiques.SingleOrDefault

        CriteresEconomiques = From crit In source Where crit.Code_critere_economique = 6 Select crit.Valeur
        _PVcarc = CriteresEconomiques.SingleOrDefault

        CriteresEconomiques = From crit In source Where crit.Code_critere_economique = 9 Select crit.Valeur
        _PVsortie = CriteresEconomiques.SingleOrDefault

        CriteresEconomiques = From crit In source Where crit.Code_critere_economique = 10 Select crit.Valeur
        _prixVenteVif = CriteresEconomiques.SingleOrDefault

        CriteresEconomiques = From crit In source Where crit.Code_critere_economique = 7 Select crit.Valeur
        _prixVente = CriteresEconomiques.SingleOrDefault

        CriteresEconomiques = From crit In source Where crit.Code_critere_economique = 4 Select crit.Valeur
        _prixAchatAnimal = CriteresEconomiques.SingleOrDefault

        CriteresEconomiques = From crit In source Where crit.Code_critere_economique = 3 Select crit.Valeur
        _prixAchatKg = CriteresEconomiques.SingleOrDefault

        CriteresEconomiques = From crit In source Where crit.Code_critere_economique = 11 Select crit.Valeur
        _PVsevrage = CriteresEconomiques.SingleOrDefault
    End Sub

    'Variables principales
    Private _poidsEntree As Single
    ''' <summary>
    ''' Until InitCriteresEconomiques runs, this and every other property here returns 0.
    ''' </summary>
    Public ReadOnly Property PoidsEntree() As Single
        Get
            Return _poidsEntree
        End Get
    End Property


    Private _rendement As Single
    ''' <summary>
    ''' Filled from criterion code 5.
    ''' </summary>
    Public ReadOnly Property Rendement() As Single
        Get
            Return _rendement
        End Get
    End Property

    Private _PVcarc As Single
    ''' <summary>
    ''' Filled from criterion code 6.
    ''' </summary>
    Public ReadOnly Property PVcarc() As Single
        Get
            Return _PVcarc
        End Get
    End Property

    Private _PVsortie As Single
    ''' <summary>
    ''' Filled from criterion code 9.
    ''' </summary>
    Public ReadOnly Property PVsortie() As Single
        Get
            Return _PVsortie
        End Get
    End Property

    Private _PVsevrage As Single
    ''' <summary>
    ''' Filled from criterion code 11.
    ''' </summary>
    Public ReadOnly Property PVsevrage() As Single
        Get
            Return _PVsevrage
        End Get
    End Property


    'Variables facultatives
    Private _prixVenteVif As Single
    ''' <summary>
    ''' Filled from criterion code 10.
    ''' </summary>
    Public ReadOnly Property PrixVenteVif() As Single
        Get
            Return _prixVenteVif
        End Get
    End Property

    Private _prixVente As Single
    ''' <summary>
    ''' Filled from criterion code 7.
    ''' </summary>
    Public ReadOnly Property PrixVente() As Single
        Get
            Return _prixVente
        End Get
    End Property

    Private _prixAchatAnimal As Single
    ''' <summary>
    ''' Filled from criterion code 4.
    ''' </summary>
    Public ReadOnly Property PrixAchatAnimal() As Single
        Get
            Return _prixAchatAnimal
        End Get
    End Property

    Private _prixAchatKg As Single
    ''' <summary>
    ''' Filled from criterion code 3.
    ''' </summary>
    Public ReadOnly Property PrixAchatKg() As Single
        Get
            Return _prixAchatKg
        End Get
    End Property


End Class
