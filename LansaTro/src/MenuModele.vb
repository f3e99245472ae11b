' Holds the display state of one menu entry for binding: its header text, background brush,
' visibility, font size and padding, plus a numeric code and a selection state. Activer and
' Desactiver are the two switches between selected and unselected. Each one sets the selection
' flag in Etat and then swaps the background for a brush taken from the application's resources.
' The change raised on MenuBackground is what lets a bound view repaint.
Imports System.Windows
Imports System.Windows.Media
Public Class MenuModele
    Inherits BaseModeleParametrage
    Private _entete As String
    Private _menuBackground As SolidColorBrush
    ''' <summary>
    ''' Created up front so that Activer and Desactiver can write its selection flag straight away;
    ''' assigning Nothing through Etat would make both of them fail.
    ''' </summary>
    Private _etat As New Etat
    Private _code As Integer
    Private _gridVisibility As Visibility
    Private _fontSize As Single = 14
    ''' <summary>
    ''' Default padding is 7 units at the top and bottom and none at the sides, with a default font
    ''' size of 14.
    ''' </summary>
    Private _padding As New Thickness(0, 7, 0, 7)
    Public Property Entete() As String
        Get
            Return _entete
        End Get
        Set(ByVal value As String)
            _entete = value
            OnPropertyChanged("Entete")
        End Set
    End Property
    Public Property MenuBackground() As SolidColorBrush
        Get
            Return _menuBackground
        End Get
        Set(ByVal value As SolidColorBrush)
            _menuBackground = value
            OnPropertyChanged("MenuBackground")
        End Set
    End Property
    ''' <summary>
    ''' The Etat, Code, FontSize and Padding setters raise no change notification, so a bound view
    ''' is not told when these change after binding.
    ''' </summary>
    Public Property Etat() As Etat
        Get
            Return _etat
        End Get
        Set(ByVal value As Etat)
            _etat = value
        End Set
    End Property
    Public Property Code() As Integer
        Get
            Return _code
        End Get
        Set(ByVal value As Integer)
            _code = value
        End Set
    End Property
    Public Property GridVisibility() As Visibility
        Get
            Return _gridVisibility
        End Get
        Set(ByVal value As Visibility)
            _gridVisibility = value
            OnPropertyChanged("GridVisibility")
        End Set
    End Property
    Public Property FontSize() As Single
        Get
            Return _fontSize
        End Get
        Set(ByVal value As Single)
            _fontSize = value
        End Set
    End Property

    Public Property Padding() As Thickness
        Get
            Return _padding
        End Get
        Set(ByVal value As Thickness)
            _padding = value
        End Set
    End Property
    Public Sub Activer()
        EcritLog((New RegionModel).GetType.Name & ":" & Reflection.MethodBase.GetCurrentMethod.Name)
        Me.Etat.EstSelectionne = True
        ' FindResource searches the application resources and throws if the key is missing; the
        ' result is converted implicitly, so the resource must be a SolidColorBrush.
        MenuBackground = System.Windows.Application.Current.FindResource("ColorHighlightMenu")
    End Sub
    Public Sub Desactiver()
        EcritLog((New RegionModel).GetType.Name & ":" & Reflection.MethodBase.GetCurrentMethod.Name)
        Me.Etat.EstSelectionne = False
        ' Restores the ordinary application background, which undoes the highlight set by Activer.
        MenuBackground = System.Windows.Application.Current.FindResource("BackgroundApplication")
    End Sub
End Class
