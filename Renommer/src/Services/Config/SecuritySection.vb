' Maps the "security" section of the program's .config to eight string attributes, each read and
' written through the base ConfigurationSection indexer. Constructing an instance loads the
' current section's values into it.
Imports System.Configuration

Namespace Services.Config
Public Class SecuritySection
    Inherits ConfigurationSection

    ''' <summary>
    ''' Shared by all instances; it marks that a load is in progress so that the nested construction
    ''' done by GetSection skips loading.
    ''' </summary>
    Private Shared _lecture As Boolean
    ''' <summary>
    ''' A new section takes its values from the "security" section of the program's .config. The
    ''' configuration system builds that section with this same constructor, hence the flag.
    ''' </summary>
    Public Sub New()
        If _lecture Then Return
        _lecture = True
        Try
            ' Reset copies the values of the loaded section into this instance.
            Reset(ConfigurationManager.GetSection("security"))
        Finally
            ' Cleared even when GetSection throws, so later constructions try to load again.
            _lecture = False
        End Try
    End Sub

    ''' <summary>
    ''' Marked required, and its default is the string "false".
    ''' </summary>
    <ConfigurationProperty("name", IsRequired:=True, DefaultValue:="false")> _
        Public Property Name() As String
        Get
            ' The indexer returns Object, which is converted implicitly to String.
            Return Me("name")
        End Get
        Set(ByVal value As String)
            Me("name") = value
        End Set
    End Property

    <ConfigurationProperty("login")> _
        Public Property Login() As String
        Get
            Return Me("login")
        End Get
        Set(ByVal value As String)
            Me("login") = value
        End Set
    End Property
    <ConfigurationProperty("pwd")> _
    Public Property Pwd() As String
        Get
            Return Me("pwd")
        End Get
        Set(ByVal value As String)
            Me("pwd") = value
        End Set
    End Property

    <ConfigurationProperty("mode")> _
 Public Property Mode() As String
        Get
            Return Me("mode")
        End Get
        Set(ByVal value As String)
            Me("mode") = value
        End Set
    End Property
    <ConfigurationProperty("uploadurl")> _
    Public Property Uploadurl() As String
        Get
            Return Me("uploadurl")
        End Get
        Set(ByVal value As String)
            Me("uploadurl") = value
        End Set
    End Property
    <ConfigurationProperty("downloadurl")> _
        Public Property Downloadurl() As String
        Get
            Return Me("downloadurl")
        End Get
        Set(ByVal value As String)
            Me("downloadurl") = value
        End Set
    End Property
    <ConfigurationProperty("filesurl")> _
       Public Property Filesurl() As String
        Get
            Return Me("filesurl")
        End Get
        Set(ByVal value As String)
            Me("filesurl") = value
        End Set
    End Property

    <ConfigurationProperty("urlsynchro")> _
        Public Property Urlsynchro() As String
        Get
            Return Me("urlsynchro")
        End Get
        Set(ByVal value As String)
            Me("urlsynchro") = value
        End Set
    End Property


End Class
End Namespace
