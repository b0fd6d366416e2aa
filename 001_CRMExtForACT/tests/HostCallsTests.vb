Imports System.IO
Imports Xunit

''' <summary>
''' Checks what the plug-in does outside the command codes: what happens at logon and logoff, how
''' the poll answers, its menu items and the programs it starts. Some tests call the plug-in's
''' public methods directly and check the job folder or the menu bars afterwards.
''' </summary>
Public Class HostCallsTests

    ''' <summary>
    ''' The Host wrote RMEM before logon. The file already reads DONE, and a further tick leaves all
    ''' three Customers members, so the old command is dropped rather than run.
    ''' </summary>
    <Fact>
    Public Sub Logon_MakesJobFolderAndDropsAnOldCommand()
        Host.Run(Sub(h)
                     Assert.Equal("DONE", File.ReadAllText(h.Job & "JobControl.txt"))
                     h.Plugin.T1_Tick(Nothing, EventArgs.Empty)
                     Assert.Equal(3, h.Saved(Host.Customers).Elements("member").Count())
                 End Sub, jobControl:="RMEM")
    End Sub

    ''' <summary>
    ''' An unknown code is still answered DONE. A tick that finds DONE must not rewrite the file,
    ''' which is checked through its unchanged write time.
    ''' </summary>
    <Fact>
    Public Sub Tick_AnswersAnUnknownCodeDoneAndLeavesDoneAlone()
        Host.Run(Sub(h)
                     h.Command("zzzz")
                     Dim before = File.GetLastWriteTimeUtc(h.Job & "JobControl.txt")
                     h.Plugin.T1_Tick(Nothing, EventArgs.Empty)
                     Assert.Equal(before, File.GetLastWriteTimeUtc(h.Job & "JobControl.txt"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' The shared Waiting flag is set directly. Logoff then writes 2 over only the first character
    ''' of DONE, giving 2ONE, and clears the flag.
    ''' </summary>
    <Fact>
    Public Sub Logoff_WhileWaiting_WritesTwoOverTheFirstByte()
        Host.Run(Sub(h)
                     CRMForACT.Waiting = True
                     h.App.Logoff()
                     Assert.Equal("2ONE", File.ReadAllText(h.Job & "JobControl.txt"))
                     Assert.False(CRMForACT.Waiting)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Adding the same URN twice and removing it once must leave no item, so the second add leaves
    ''' no copy behind.
    ''' </summary>
    <Fact>
    Public Sub MenuItems_AddFindAndRemoveUnderTheConnectedMenusBar()
        Host.Run(Sub(h)
                     Dim urn = "Connected Menus/Bridge"
                     h.Plugin.AddMenuItem(urn, "Bridge", Sub() Return)
                     Assert.True(h.Plugin.MenuItemExists(urn))
                     h.Plugin.AddMenuItem(urn, "Bridge", Sub() Return)
                     h.Plugin.RemoveMenuItem(urn)
                     Assert.False(h.Plugin.MenuItemExists(urn))
                 End Sub)
    End Sub

    ''' <summary>
    ''' ReLoadSavedContactList only writes LOAD to the control file and does not run it itself,
    ''' leaving it for the next tick.
    ''' </summary>
    <Fact>
    Public Sub ReLoadSavedContactList_QueuesLoad()
        Host.Run(Sub(h)
                     h.Plugin.ReLoadSavedContactList()
                     Assert.Equal("LOAD", File.ReadAllText(h.Job & "JobControl.txt"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' Each program is a tiny shell script, marked executable, that touches a .ran file. The
    ''' second's wait is needed because starting a program does not wait for it to finish.
    ''' </summary>
    <Fact>
    Public Sub V8BrowserAndScreenPopper_StartTheirProgramsFromTheJobFolder()
        Host.Run(Sub(h)
                     For Each name In {"ACTBrowser", "CopyrightMessage"}
                         File.WriteAllText(h.Job & name & ".exe", "#!/bin/sh" & vbLf & "touch """ & h.Job & name & ".ran""" & vbLf)
                         Process.Start("chmod", "+x " & h.Job & name & ".exe").WaitForExit()
                     Next
                     h.Plugin.V8Browser()
                     h.Plugin.V8ScreenPopper()
                     Threading.Thread.Sleep(1000)
                     Assert.True(File.Exists(h.Job & "ACTBrowser.ran"))
                     Assert.True(File.Exists(h.Job & "CopyrightMessage.ran"))
                 End Sub)
    End Sub
End Class
