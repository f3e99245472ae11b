''' <summary>
''' Key of an element of the base: its code and the user, region and country codes of its owner,
''' with the level (Location) the element lives at. IdMondial, IdNational, IdRegional and IdUser
''' build it for one level each.
''' </summary>
Public Class Id
    Implements ICloneable

    Private _codeElement As Integer
    Private ReadOnly _codeUser As Integer
    Private ReadOnly _codeRegion As Integer
    Private ReadOnly _codePays As Integer
    Private ReadOnly _location As EnumsApplication.Location

    Public Sub New(ByVal codeElement As Integer, ByVal codeUser As Integer, ByVal codeRegion As Integer, ByVal codePays As Integer, ByVal location As EnumsApplication.Location)
        _codeElement = codeElement
        _codeUser = codeUser
        _codeRegion = codeRegion
        _codePays = codePays
        _location = location
    End Sub

    Public ReadOnly Property CodeElement As Integer
        Get
            Return _codeElement
        End Get
    End Property

    Public ReadOnly Property CodeUser As Integer
        Get
            Return _codeUser
        End Get
    End Property

    Public ReadOnly Property CodeRegion As Integer
        Get
            Return _codeRegion
        End Get
    End Property

    Public ReadOnly Property CodePays As Integer
        Get
            Return _codePays
        End Get
    End Property

    Public ReadOnly Property Location As EnumsApplication.Location
        Get
            Return _location
        End Get
    End Property

    ''' <summary>
    ''' The code of the owner at the element's level, as the origin of a product keeps it: the
    ''' country for a national element, the region for a regional one, 0 otherwise.
    ''' </summary>
    Public ReadOnly Property CodeEntite As Integer
        Get
            Select Case _location
                Case EnumsApplication.Location.NATIONAL
                    Return _codePays
                Case EnumsApplication.Location.REGIONAL
                    Return _codeRegion
                Case Else
                    Return 0
            End Select
        End Get
    End Property

    Public Sub SetCodeElement(ByVal code As Integer)
        _codeElement = code
    End Sub

    ''' <summary>Forgets the code, so that a new one is given when the element is saved.</summary>
    Public Sub NettoyerCodeElement()
        _codeElement = 0
    End Sub

    Public Function EstEgal(ByVal autre As Id) As Boolean
        Return Not IsNothing(autre) AndAlso autre._codeElement = _codeElement AndAlso autre._codeUser = _codeUser AndAlso
            autre._codeRegion = _codeRegion AndAlso autre._codePays = _codePays AndAlso autre._location = _location
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
