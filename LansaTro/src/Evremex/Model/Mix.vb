' Describes one mix choice and supplies the image and frame size used to show it. The frame size
' depends on the mix count that a caller passes in through SetQuantite. The image path depends on
' the Icownic flag.
Namespace Evremex.Model
Public Class Mix
    Implements ICloneable, IComparable(Of Mix)

    Private _quantiteMixes As Integer
    Public Property Code As Integer
    Public Property Nom As String
    Public Property CheminIllustration As String


    ''' <summary>
    ''' A single mix gets the large 480×170 frame. Any other count, including the default of 0
    ''' before SetQuantite is called, gets 230×120.
    ''' </summary>
    Public ReadOnly Property ImageHeigth As Integer
        Get
            If _quantiteMixes = 1 Then Return 170
            Return 120
        End Get
    End Property

    Public ReadOnly Property ImageWidth As Integer
        Get
            If _quantiteMixes = 1 Then Return 480
            Return 230
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal code As Integer, ByVal nom As String)
        Me.Code = code
        Me.Nom = nom
    End Sub

    ''' <summary>
    ''' Loads the image file on every read; the result is not cached.
    ''' </summary>
    Public ReadOnly Property SourceImage() As System.Windows.Media.ImageSource
        Get
            Return FunctionsApplication.LoadImageFromFile(RenvoieNomImage(Me))
        End Get
    End Property

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' Orders by Code only, so mixes with equal codes compare as equal whatever their names.
    ''' </summary>
    Public Function CompareTo(ByVal other As Mix) As Integer Implements IComparable(Of Mix).CompareTo
        Return (Code).CompareTo(other.Code)
    End Function

    Public ReadOnly Property NomImage As String
        Get
            Return RenvoieNomImage(Me)
        End Get
    End Property

    ''' <summary>
    ''' In Icownic mode the path is the illustrations folder plus CheminIllustration. Otherwise it
    ''' is a fixed folder plus a file name chosen by Code 1 to 7, and any other code returns the
    ''' folder alone. A Nothing mix returns an empty string.
    ''' </summary>
    Public Shared Function RenvoieNomImage(ByVal mix As Mix) As String
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim nomMix As String = ""
        If IsNothing(mix) Then Return ""

        Dim Chemin As String
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            Chemin = FormuleController.GetDossierIllustrations()
            nomMix = mix.CheminIllustration
        Else
            Chemin = "/Images/Evremex/"
            Select Case mix.Code
                Case 1
                    nomMix = "Mix perf.jpg"
                Case 2
                    nomMix = "Mix duo.jpg"
                Case 3
                    nomMix = "Mix azote.jpg"
                Case 4
                    nomMix = "Mix flore.jpg"
                Case 5
                    nomMix = "Mix pH+.jpg"
                Case 6
                    nomMix = "Mix gen.jpg"
                Case 7
                    nomMix = "Mix Beef.jpg"

            End Select
        End If

        Return Chemin + nomMix
    End Function

    ''' <summary>
    ''' Sets the count read by ImageHeigth and ImageWidth, so it must be called before those sizes
    ''' are used.
    ''' </summary>
    Friend Sub SetQuantite(ByVal count As Integer)
        Me._quantiteMixes = count
    End Sub
End Class
End Namespace
