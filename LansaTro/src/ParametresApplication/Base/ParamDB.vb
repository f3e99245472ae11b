' Plain holder for five integer codes: user, region, country, presentation and solution. Each
' property reads and writes its field directly, with no validation or change notification, and
' every code is 0 until set.
Namespace ParametresApplication.Base
Public Class ParamDB
    Private _codeUser As Integer
    Private _codeRegion As Integer
    Private _codePays As Integer
    Private _codePresentation As Integer
    Private _codeSolution As Integer

    Public Property CodeUser As Integer
        Get
            Return _codeUser
        End Get
        Set(value As Integer)
            _codeUser = value
        End Set
    End Property

    Public Property CodeRegion As Integer
        Get
            Return _codeRegion
        End Get
        Set(value As Integer)
            _codeRegion = value
        End Set
    End Property

    Public Property CodePays As Integer
        Get
            Return _codePays
        End Get
        Set(value As Integer)
            _codePays = value
        End Set
    End Property

    Public Property CodePresentation As Integer
        Get
            Return _codePresentation
        End Get
        Set(value As Integer)
            _codePresentation = value
        End Set
    End Property

    Public Property CodeSolution As Integer
        Get
            Return _codeSolution
        End Get
        Set(value As Integer)
            _codeSolution = value
        End Set
    End Property
End Class
End Namespace
