' Supplies the VB My shortcuts for this WPF program. My.Application casts the running WPF
' Application to rg600.Application. My.Computer, My.User, My.Log and My.Windows each come from a
' ThreadSafeObjectProvider, which builds the object on first use and gives each thread its own.
' MyWindows carries MyGroupCollection, so the compiler adds one property per Window type that
' calls Create__Instance__ when read and Dispose__Instance__ when set to Nothing. A partial
' Application class adds Info, which exposes the assembly's metadata.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider creates its object lazily on the first GetInstance call made from a given
        ''' thread, so two threads never share one Computer, User, Windows or Log object.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns Nothing before any Application exists, and throws InvalidCastException if the
        ''' running application object is a different Application type.
        ''' </summary>
        Friend ReadOnly Property Application() As Global.rg600.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.rg600.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance
            End Get
        End Property

        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance
            End Get
        End Property

        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance
            End Get
        End Property

        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return s_Windows.GetInstance
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")>
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' ThreadStatic, so the recursion guard is tracked per thread; the table starts as
            ''' Nothing on every thread until that thread first creates a window here.
            ''' </summary>
            <Global.System.ThreadStatic()>
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            <Global.System.Diagnostics.DebuggerHidden()>
            Public Sub New()
                MyBase.New()
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()>
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
                ' The type is recorded while New T() runs, so a constructor that reaches My.Windows
                ' for its own type throws instead of recursing.
                If Instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' The key is added before New T() runs, so a read of the same window property
                    ' from inside that constructor reaches the ContainsKey check and throws.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Removing the key in Finally clears the guard even when the constructor
                        ' throws, so a later read can try to create the window again.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    ' A window already held in the generated field is returned unchanged, so every
                    ' read after the first gets the same window until it is disposed.
                    Return Instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()>
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Only clears the caller's field; the window itself is not closed here, and the
                ' next read creates a fresh instance.
                instance = Nothing
            End Sub

            ''' <summary>
            ''' Equals, GetHashCode and ToString only defer to Object; their sole effect is to carry
            ''' EditorBrowsable Never, which hides them from IntelliSense on My.Windows.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode()
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function ToString() As String
                Return MyBase.ToString()
            End Function
        End Class
    End Module
End Namespace

Partial Class Application
    Inherits Global.System.Windows.Application

    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            ' Builds a new AssemblyInfo on every read, from the assembly that contains this code.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
