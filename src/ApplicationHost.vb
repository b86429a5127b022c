Imports System.ComponentModel
Imports System.Windows

<HideModuleName()>
Module ApplicationHost
    Private ComputerInstance As New InstanceHolders.ThreadInstance(Of Microsoft.VisualBasic.Devices.Computer)
    Private UserInstance As New InstanceHolders.ThreadInstance(Of Microsoft.VisualBasic.ApplicationServices.User)
    Private WindowsInstance As New InstanceHolders.ThreadInstance(Of WindowFactory)
    Private LogInstance As New InstanceHolders.ThreadInstance(Of Microsoft.VisualBasic.Logging.Log)

    ''' <summary>
    ''' Returns the application object for the running application
    ''' </summary>
    Friend Function GetApplication() As App2
        ' CType returns Nothing when no application is running and throws InvalidCastException
        ' when the current application is not an App2.
        Return CType(System.Windows.Application.Current, App2)
    End Function

    ''' <summary>
    ''' Returns information about the host computer
    ''' </summary>
    Friend Function GetComputer() As Microsoft.VisualBasic.Devices.Computer
        Return ComputerInstance.GetInstance()
    End Function

    ''' <summary>
    ''' Returns information about the current user
    ''' </summary>
    Friend Function GetUser() As Microsoft.VisualBasic.ApplicationServices.User
        Return UserInstance.GetInstance()
    End Function

    ''' <summary>
    ''' Returns the application log
    ''' </summary>
    Friend Function GetLog() As Microsoft.VisualBasic.Logging.Log
        Return LogInstance.GetInstance()
    End Function

    ''' <summary>
    ''' Returns the collection of windows defined in the project
    ''' </summary>
    <DebuggerHidden()>
    Friend Function GetWindowHost() As WindowFactory
        Return WindowsInstance.GetInstance()
    End Function

    ''' <summary>
    ''' The MyGroupCollection attribute names Create__Instance__ and Dispose__Instance__ by string,
    ''' so renaming either method breaks the per-window properties Visual Basic builds from it.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    <MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")>
    Friend NotInheritable Class WindowFactory
        ''' <summary>
        ''' ThreadStatic gives each thread its own table, starting as Nothing on every thread.
        ''' </summary>
        <ThreadStatic()> Private Shared s_WindowBeingCreated As Hashtable

        <DebuggerHidden()>
        Private Shared Function Create__Instance__(Of T As {New, Window})(ByVal Instance As T) As T
            ' An existing instance is returned unchanged; only a missing one is created.
            If Instance Is Nothing Then
                If s_WindowBeingCreated IsNot Nothing Then
                    ' A type already in this thread's table throws instead of constructing another
                    ' window of that type, which stops recursive creation.
                    If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                        Throw New InvalidOperationException(ResourceLocator.bf(-1690286328))
                    End If
                Else
                    s_WindowBeingCreated = New Hashtable()
                End If
                s_WindowBeingCreated.Add(GetType(T), Nothing)
                Try
                    Return New T()
                Finally
                    ' Only the construction is guarded, so the type can be created again later.
                    s_WindowBeingCreated.Remove(GetType(T))
                End Try
            Else
                Return Instance
            End If
        End Function

        <DebuggerHidden()>
        Private Sub Dispose__Instance__(Of T As Window)(ByRef instance As T)
            ' Only clears the caller's reference through ByRef; it does not close the window.
            instance = Nothing
        End Sub

        ''' <summary>
        ''' These overrides only hide members from IntelliSense; behaviour stays the base class's.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Overrides Function Equals(ByVal o As Object) As Boolean
            Return MyBase.Equals(o)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Overrides Function GetHashCode() As Integer
            Return MyBase.GetHashCode()
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Friend Function GetHostType() As Type
            Return GetType(WindowFactory)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Overrides Function ToString() As String
            Return MyBase.ToString()
        End Function
    End Class
End Module
