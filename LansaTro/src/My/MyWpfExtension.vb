' Supplies the My.Application, My.Computer, My.User, My.Log and My.Windows entry points for a WPF
' application. Computer, User, Log and Windows are created lazily, one instance per thread,
' through ThreadSafeObjectProvider. Application instead casts the running WPF application.
' MyGroupCollection makes Visual Basic expose one property per Window type on MyWindows. Reading
' such a property goes through Create__Instance__, and setting it to Nothing goes through
' Dispose__Instance__.
Option Strict On
Option Explicit On


Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleName()>  _
    Module MyWpfExtension
        ''' <summary>
        ''' Each thread gets its own instance, built on the first GetInstance call from that thread.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)()
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)()
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)()
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)()
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend ReadOnly Property Application() As Application
            Get
                ' This returns Nothing when no WPF application is running, and throws
                ' InvalidCastException if the current application is not of this project's
                ' Application type.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()>  _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property
        
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")>  _
        Friend NotInheritable Class MyWindows
            
            ''' <summary>
            ''' ThreadStatic gives every thread a separate table, so it must be created lazily on
            ''' each thread rather than initialised once.
            ''' </summary>
            <Global.System.ThreadStatic()>  _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            
            <Global.System.Diagnostics.DebuggerHidden()>  _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' An existing window is returned unchanged; only a Nothing reference causes a new
                ' window to be built.
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' If a window's constructor reads its own My.Windows property, the type is
                        ' already marked, so the call throws instead of recursing forever.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' The type is marked as under construction. Finally removes the mark even when
                    ' the constructor throws, so a later read can try again.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function
            
            <Global.System.Diagnostics.DebuggerHidden()>  _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Only the reference is cleared; the window itself is neither closed nor disposed.
                instance = Nothing
            End Sub
            
            <Global.System.Diagnostics.DebuggerHidden()>  _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
            Public Sub New()
                MyBase.New
            End Sub
            
            ''' <summary>
            ''' These overrides only delegate to Object, and EditorBrowsable Never keeps them out of
            ''' IntelliSense beside the window properties.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class
    End Module
End Namespace
