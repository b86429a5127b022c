Public NotInheritable Class App2
    Inherits System.Windows.Application

    <DebuggerHidden()>
    Friend Function CreateAssemblyInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
    End Function

    Public Sub InitializeComponent()
        StartupUri = New Uri(ResourceLocator.bf(-1690286924), UriKind.Relative)
    End Sub

    ''' <summary>
    ''' WPF requires an STA thread for its UI.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()
        Dim app As New App2()
        ' Sets StartupUri before Run, which opens the window it names.
        app.InitializeComponent()
        app.Run()
    End Sub
End Class
