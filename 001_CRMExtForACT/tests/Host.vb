Imports System.IO
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports Act.UI
Imports Microsoft.Win32
Imports Xunit

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the plug-in as the host does: the stand-in application over a copy of the sample
''' database, OnLoad, then AfterLogon with jobpath pointing at a new job folder. Each test runs on
''' a thread of its own, so no earlier test's poll timer ticks in it.
''' </summary>
Friend Class Host
    Public Const Alice = "c0000000-0000-0000-0000-000000000001", Bob = "c0000000-0000-0000-0000-000000000002"
    Public Const Cara = "c0000000-0000-0000-0000-000000000003", Dan = "c0000000-0000-0000-0000-000000000004"
    Public Const AmySecondary = "d0000000-0000-0000-0000-000000000001", BethSecondary = "d0000000-0000-0000-0000-000000000002"
    Public Const Harbour = "a0000000-0000-0000-0000-000000000001", Lakeside = "a0000000-0000-0000-0000-000000000002"
    Public Const Customers = "b0000000-0000-0000-0000-000000000001", Suppliers = "b0000000-0000-0000-0000-000000000002"

    Public ReadOnly Job As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & "/"
    Public ReadOnly DbFile As String = Path.GetTempFileName()
    Public ReadOnly App As ActApplication
    Public ReadOnly Plugin As New CrmBridgePlugin

    Private Sub New(ByVal jobControl As String)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample.xml"), DbFile, True)
        App = New ActApplication(DbFile)
        Registry.SetValue("HKEY_CURRENT_USER\Software\ralrerex\CRM Extensions", "jobpath", Job.TrimEnd("/"c))
        If jobControl IsNot Nothing Then Directory.CreateDirectory(Job) : File.WriteAllText(Job & "JobControl.txt", jobControl)
        CType(Plugin, IPlugin).OnLoad(App)
        App.Logon()
        ' Closes any message box a command shows, as a user would.
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub() Application.OpenForms.Cast(Of Form).ToList().ForEach(Sub(f) f.Close())
        closer.Start()
    End Sub

    Public Shared Sub Run(ByVal body As Action(Of Host), Optional ByVal jobControl As String = Nothing)
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    body(New Host(jobControl))
                                Catch ex As Exception
                                    failure = ex
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Writes the input files (name, then content with | between lines), then the code, then polls once.</summary>
    Public Sub Command(ByVal code As String, ParamArray files() As String)
        For i = 0 To files.Length - 1 Step 2
            File.WriteAllText(Job & files(i), files(i + 1).Replace("|", vbCrLf) & vbCrLf)
        Next
        File.WriteAllText(Job & "JobControl.txt", code)
        Plugin.T1_Tick(Nothing, EventArgs.Empty)
        Assert.Equal("DONE", File.ReadAllText(Job & "JobControl.txt"))
    End Sub

    Public Function Output(ByVal name As String) As String()
        Return File.ReadAllLines(Job & name)
    End Function

    ''' <summary>A record as the database file holds it now.</summary>
    Public Function Saved(ByVal id As String) As XElement
        Return XDocument.Load(DbFile).Root.Elements().FirstOrDefault(Function(e) e.@id = id)
    End Function

    Public Function Value(ByVal id As String, ByVal field As String) As String
        Return Saved(id).Elements("v").FirstOrDefault(Function(v) v.@n = field)?.Value
    End Function

    Public Function Records(ByVal kind As String) As XElement()
        Return XDocument.Load(DbFile).Root.Elements(kind).ToArray()
    End Function
End Class
