Imports Xunit

''' <summary>
''' Checks commands that report on the open database or on what is current in the application, and
''' those that change the current contact, company or lookup. Each is sent through Host.Command.
''' Results are read either from the job folder's output files or directly from
''' h.App.ApplicationState.
''' </summary>
Public Class EnvironmentAndLookupTests

    ''' <summary>
    ''' The connection text is "Data Source=" followed by the path of the database copy the Host
    ''' opened.
    ''' </summary>
    <Fact>
    Public Sub GOCS_WritesTheConnectionTextOfTheOpenDatabase()
        Host.Run(Sub(h)
                     h.Command("GOCS")
                     Assert.Equal({"Data Source=" & h.DbFile}, h.Output("ACTOLEDBConnection.dat"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub CPAD_WritesTheLastDatabaseFileUsed()
        Host.Run(Sub(h)
                     h.Command("CPAD")
                     Assert.Equal({h.DbFile}, h.Output("PadFile.txt"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' The lookup takes the list's order, Dan before Bob, rather than any sort.
    ''' </summary>
    <Fact>
    Public Sub CCLU_MakesTheListedContactsTheLookup()
        Host.Run(Sub(h)
                     h.Command("CCLU", "GUIDList.DAT", Host.Dan & "|" & Host.Bob)
                     Assert.Equal({Host.Dan, Host.Bob}, h.App.ApplicationState.CurrentContactList.Select(Function(c) c.ID.ToString()))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SAVE_WritesFirstLastCompanyAndID()
        Host.Run(Sub(h)
                     h.Command("SAVE")
                     Assert.Equal("Bob" & vbTab & "Carter" & vbTab & "Lakeside Foods" & vbTab & Host.Bob & vbTab, h.Output("ShortContactList.DAT")(1))
                     Assert.Equal(4, h.Output("ShortContactList.DAT").Length)
                 End Sub)
    End Sub

    ''' <summary>
    ''' SAVE keeps the lookup that is current at that moment, and a later CCLU replaces it. LOAD
    ''' must bring back Cara then Alice, in the saved order.
    ''' </summary>
    <Fact>
    Public Sub SAVE_ThenLOAD_RestoresTheSavedLookup()
        Host.Run(Sub(h)
                     h.Command("CCLU", "GUIDList.DAT", Host.Cara & "|" & Host.Alice)
                     h.Command("SAVE")
                     h.Command("CCLU", "GUIDList.DAT", Host.Bob)
                     h.Command("LOAD")
                     Assert.Equal({Host.Cara, Host.Alice}, h.App.ApplicationState.CurrentContactList.Select(Function(c) c.ID.ToString()))
                 End Sub)
    End Sub

    <Fact>
    Public Sub APOP_ShowsTheNominatedCompany()
        Host.Run(Sub(h)
                     h.Command("APOP", "AccountID.DAT", Host.Lakeside)
                     Assert.Equal(Host.Lakeside, h.App.ApplicationState.CurrentCompany.ID.ToString())
                 End Sub)
    End Sub

    <Fact>
    Public Sub CPOP_ShowsTheNominatedContact()
        Host.Run(Sub(h)
                     h.Command("CPOP", "TheirGUID.dat", Host.Cara)
                     Assert.Equal(Host.Cara, h.App.ApplicationState.CurrentContact.ID.ToString())
                 End Sub)
    End Sub

    ''' <summary>
    ''' Alice is the user's own record and Harbour her company. The same pair is what is current
    ''' after logon.
    ''' </summary>
    <Fact>
    Public Sub MYID_WritesMyContactAndCompanyIDs()
        Host.Run(Sub(h)
                     h.Command("MYID")
                     Assert.Equal({Host.Alice}, h.Output("TheirGUID.dat"))
                     Assert.Equal({Host.Harbour}, h.Output("MyAccountGUID.dat"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub EXCA_WritesTheCurrentCompanyID()
        Host.Run(Sub(h)
                     h.Command("EXCA")
                     Assert.Equal({Host.Harbour}, h.Output("AccountID.DAT"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' MYID first fills TheirGUID.dat with Alice. EXCC must then overwrite it with the current
    ''' contact, Bob, because EFNC is given only a field list here and takes its contact from that
    ''' file.
    ''' </summary>
    <Fact>
    Public Sub EXCC_AfterMYID_NominatesTheCurrentContact()
        Host.Run(Sub(h)
                     h.Command("CPOP", "TheirGUID.dat", Host.Bob)
                     h.Command("MYID")
                     h.Command("EXCC")
                     h.Command("EFNC", "ExportTheseContactFields.txt", "Contact")
                     Assert.Equal("Bob Carter" & vbTab, h.Output("ContactExport.txt")(1))
                 End Sub)
    End Sub
End Class
