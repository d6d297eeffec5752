' Supplies the My namespace for this WPF project: My.Application, My.Computer, My.User, My.Log and
' My.Windows, plus Application.Info. My.Windows returns a MyWindows object, and each of its
' properties caches one default window. Reading a property creates the window on demand through
' Create__Instance__. Assigning Nothing drops the cached reference through Dispose__Instance__, so
' the next read builds a new window. A thread-static table marks the window types whose
' constructor is running, which turns a self-reference from a constructor into an
' InvalidOperationException instead of endless recursion. All of this is compiled only when
' _MyType is not "Empty".
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider builds its object lazily on a GetInstance call rather than when the module
        ''' loads.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns the current Application
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As global.FilePermissionsCheck.Application
            Get
                ' This is a plain CType: it yields Nothing if no WPF Application exists yet, and
                ' it throws InvalidCastException if the current application is some other
                ' Application type.
                Return CType(global.System.Windows.Application.Current, global.FilePermissionsCheck.Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' Comes from ThreadSafeObjectProvider, so the Computer object is made only when it
                ' is first requested.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Application user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Returns application log
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the collection of Windows defined in this Application.
        ''' </summary>
        ''' <remarks></remarks>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' One property per Window class of the project, written out below and wired to
        ''' Create__Instance__ and Dispose__Instance__, so adding or renaming a window changes the list.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows


            ''' <summary>
            ''' Public field behind the AboutWindow property; assigning it directly skips both the
            ''' lazy creation and the Nothing-only check in the setter.
            ''' </summary>
            Public m_AboutWindow As global.FilePermissionsCheck.AboutWindow
            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property AboutWindow() As global.FilePermissionsCheck.AboutWindow
                Get
                    ' Reuses the cached window when there is one. Only a Nothing field triggers
                    ' construction, and the result is stored so later reads return the same
                    ' object, even after that window has been closed.
                    Me.m_AboutWindow = Create__Instance__(Me.m_AboutWindow)
                    Return Me.m_AboutWindow
                End Get
                Set(ByVal value As global.FilePermissionsCheck.AboutWindow)
                    ' Assigning the value already held does nothing, which also covers setting
                    ' Nothing when no window is cached.
                    If value Is Me.m_AboutWindow Then Return
                    ' Any other non-Nothing value is rejected: callers may only clear the default
                    ' instance, never swap in their own.
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    ' Clearing only drops the reference; the window itself is not closed, so close
                    ' it first if it is still open.
                    Me.Dispose__Instance__(Of global.FilePermissionsCheck.AboutWindow)(Me.m_AboutWindow)
                End Set
            End Property


            ''' <summary>
            ''' Same default-instance pattern as AboutWindow; the field and the property must keep
            ''' matching types, because the getter writes its result back into this field.
            ''' </summary>
            Public m_AddDirectoryDialog As global.FilePermissionsCheck.AddDirectoryDialog
            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property AddDirectoryDialog() As global.FilePermissionsCheck.AddDirectoryDialog
                Get
                    Me.m_AddDirectoryDialog = Create__Instance__(Me.m_AddDirectoryDialog)
                    Return Me.m_AddDirectoryDialog
                End Get
                Set(ByVal value As global.FilePermissionsCheck.AddDirectoryDialog)
                    If value Is Me.m_AddDirectoryDialog Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of global.FilePermissionsCheck.AddDirectoryDialog)(Me.m_AddDirectoryDialog)
                End Set
            End Property


            Public m_EditCmdConfigWindow As global.FilePermissionsCheck.EditCmdConfigWindow
            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property EditCmdConfigWindow() As global.FilePermissionsCheck.EditCmdConfigWindow
                Get
                    ' The type argument is inferred from the field, so Create__Instance__ builds
                    ' an EditCmdConfigWindow through its parameterless constructor, which the New
                    ' constraint requires.
                    Me.m_EditCmdConfigWindow = Create__Instance__(Me.m_EditCmdConfigWindow)
                    Return Me.m_EditCmdConfigWindow
                End Get
                Set(ByVal value As global.FilePermissionsCheck.EditCmdConfigWindow)
                    If value Is Me.m_EditCmdConfigWindow Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of global.FilePermissionsCheck.EditCmdConfigWindow)(Me.m_EditCmdConfigWindow)
                End Set
            End Property


            Public m_ExportWindow As global.FilePermissionsCheck.ExportWindow
            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property ExportWindow() As global.FilePermissionsCheck.ExportWindow
                Get
                    ' Reading this from inside ExportWindow's own constructor throws, but reading
                    ' other windows there is allowed, because the in-progress table is keyed by
                    ' type.
                    Me.m_ExportWindow = Create__Instance__(Me.m_ExportWindow)
                    Return Me.m_ExportWindow
                End Get
                Set(ByVal value As global.FilePermissionsCheck.ExportWindow)
                    If value Is Me.m_ExportWindow Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of global.FilePermissionsCheck.ExportWindow)(Me.m_ExportWindow)
                End Set
            End Property


            Public m_FixPermissionsWindow As global.FilePermissionsCheck.FixPermissionsWindow
            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property FixPermissionsWindow() As global.FilePermissionsCheck.FixPermissionsWindow
                Get
                    Me.m_FixPermissionsWindow = Create__Instance__(Me.m_FixPermissionsWindow)
                    Return Me.m_FixPermissionsWindow
                End Get
                Set(ByVal value As global.FilePermissionsCheck.FixPermissionsWindow)
                    If value Is Me.m_FixPermissionsWindow Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of global.FilePermissionsCheck.FixPermissionsWindow)(Me.m_FixPermissionsWindow)
                End Set
            End Property


            ''' <summary>
            ''' This field is filled only by the getter below; it is separate from
            ''' Application.MainWindow, which this code never reads.
            ''' </summary>
            Public m_MainWindow As global.FilePermissionsCheck.MainWindow
            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property MainWindow() As global.FilePermissionsCheck.MainWindow
                Get
                    Me.m_MainWindow = Create__Instance__(Me.m_MainWindow)
                    Return Me.m_MainWindow
                End Get
                Set(ByVal value As global.FilePermissionsCheck.MainWindow)
                    If value Is Me.m_MainWindow Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of global.FilePermissionsCheck.MainWindow)(Me.m_MainWindow)
                End Set
            End Property


            Public m_ManageDirectoriesDialog As global.FilePermissionsCheck.ManageDirectoriesDialog
            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property ManageDirectoriesDialog() As global.FilePermissionsCheck.ManageDirectoriesDialog
                Get
                    Me.m_ManageDirectoriesDialog = Create__Instance__(Me.m_ManageDirectoriesDialog)
                    Return Me.m_ManageDirectoriesDialog
                End Get
                Set(ByVal value As global.FilePermissionsCheck.ManageDirectoriesDialog)
                    If value Is Me.m_ManageDirectoriesDialog Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of global.FilePermissionsCheck.ManageDirectoriesDialog)(Me.m_ManageDirectoriesDialog)
                End Set
            End Property


            Public m_ViewSelectedFilesWindow As global.FilePermissionsCheck.ViewSelectedFilesWindow
            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property ViewSelectedFilesWindow() As global.FilePermissionsCheck.ViewSelectedFilesWindow
                Get
                    ' As with the other windows, a read after clearing with Nothing constructs a
                    ' fresh ViewSelectedFilesWindow.
                    Me.m_ViewSelectedFilesWindow = Create__Instance__(Me.m_ViewSelectedFilesWindow)
                    Return Me.m_ViewSelectedFilesWindow
                End Get
                Set(ByVal value As global.FilePermissionsCheck.ViewSelectedFilesWindow)
                    If value Is Me.m_ViewSelectedFilesWindow Then Return
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Of global.FilePermissionsCheck.ViewSelectedFilesWindow)(Me.m_ViewSelectedFilesWindow)
                End Set
            End Property

            ''' <summary>
            ''' Returns the instance unchanged when it is set. Otherwise it constructs a new T while
            ''' T's type is recorded in the calling thread's in-progress table. Example:
            ''' AboutWindow's constructor reads My.Windows.AboutWindow. It finds m_AboutWindow still
            ''' Nothing, because the assignment waits for New T() to return. It then finds
            ''' GetType(AboutWindow) already in the table and throws.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    ' The table is thread-static, so it starts as Nothing on each thread and is
                    ' built on first use. A type being present means a constructor for that type
                    ' is running on this thread.
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) = True Then
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' The value is unused; only the key matters, as a marker for this thread. It is
                    ' removed once the constructor returns, so the window can be created again.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Finally removes the marker even when the constructor throws, so one
                        ' failed construction does not block every later attempt with the
                        ' constructor-access error.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Only clears the caller's field, which is passed ByRef; no Close or other cleanup
                ' runs on the window.
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Equals, GetHashCode and ToString only forward to Object; EditorBrowsable(Never)
            ''' hides them from IntelliSense.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Shadows Object.GetType for Friend callers and always yields the MyWindows type.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' ThreadStatic gives each thread its own table, so construction on one thread never
            ''' trips the check on another; the table's keys are window types.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
        End Class
    End Module
End Namespace

Partial Class Application
    Inherits Global.System.Windows.Application

    ''' <summary>
    ''' Returns information about the application's assembly.
    ''' </summary>
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()> _
        Get
            ' Builds a new AssemblyInfo over the executing assembly on every read; AboutWindow
            ' takes its version text from this.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class

#End If
