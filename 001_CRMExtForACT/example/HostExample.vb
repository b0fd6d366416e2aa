' Does the CRM host's part and no more: opens the database file named first on the command line
' through the SDK stand-in, points jobpath at the job folder named second, loads the plug-in as
' the host does, logs on, and pumps messages until its window closes; then logs off and unloads.
Imports System.IO
Imports System.Windows.Forms
Imports Act.UI
Imports Microsoft.Win32

Module HostExample

    Sub Main(ByVal args() As String)
        Dim app As New ActApplication(args(0))
        Registry.SetValue("HKEY_CURRENT_USER\Software\ralrerex\CRM Extensions", "jobpath", Path.GetFullPath(args(1)))
        Dim assembly = Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CRMExtForACT.dll"))
        Dim plugin = CType(Activator.CreateInstance(assembly.GetTypes().First(Function(t) t.IsClass AndAlso GetType(IPlugin).IsAssignableFrom(t))), IPlugin)
        plugin.OnLoad(app)
        app.Logon()
        Application.Run(New Form With {.Text = "CRM host"})
        app.Logoff()
        plugin.OnUnLoad()
    End Sub

End Module
