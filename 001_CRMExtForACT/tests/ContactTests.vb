Imports System.IO
Imports Xunit

''' <summary>
''' Exercises the contact, company, note, history and activity commands the plug-in reads from its
''' job folder. Each test gets a fresh Host over its own copy of the sample database. Host.Command
''' writes the named input files, with each | becoming a line break, then writes the four-letter
''' code and polls once. It also requires the control file to read DONE afterwards, so every test,
''' including the malformed-input ones, also proves the command finishes. Results are checked either
''' in the output files left in the job folder or by re-reading the database file through Saved,
''' Value and Records.
''' </summary>
Public Class ContactTests

    ''' <summary>
    ''' After logon the current contact is Alice, and the two lines mean exactly one secondary row,
    ''' Amy's, follows the header. Split yields 17 cells where the name says sixteen columns,
    ''' matching the tab that ends every cell in the other outputs. Only columns 0, 1, 3, 5 and 13
    ''' are spot-checked.
    ''' </summary>
    <Fact>
    Public Sub GSCL_ListsTheCurrentContactsSecondariesInSixteenColumns()
        Host.Run(Sub(h)
                     h.Command("GSCL")
                     Dim lines = h.Output("ShortSecondContactList.DAT")
                     ' vbTab(0) is the tab as a Char, so Split cuts on every tab and keeps empty
                     ' cells, which keeps the column indexes stable.
                     Dim header = lines(0).Split(vbTab(0)), row = lines(1).Split(vbTab(0))
                     Assert.Equal(2, lines.Length)
                     Assert.Equal(17, header.Length)
                     Assert.Equal(17, row.Length)
                     Assert.Equal({Host.AmySecondary, "Amy Moss", "Assistant", "0161 555 0109", "M1 1AA"}, {row(0), row(1), row(3), row(5), row(13)})
                     Assert.Equal({"SCGUID", "NAME", "TITLE", "FAX", "ZIP"}, {header(0), header(1), header(3), header(5), header(13)})
                 End Sub)
    End Sub

    ''' <summary>
    ''' The nominated contact's ID goes in TheirGUID.dat, and the result lands in the same file GSCL
    ''' writes, with Bob's secondary Beth as its first row.
    ''' </summary>
    <Fact>
    Public Sub SCNC_ListsTheNominatedContactsSecondaries()
        Host.Run(Sub(h)
                     h.Command("SCNC", "TheirGUID.dat", Host.Bob)
                     Assert.Equal({Host.BethSecondary, "Beth Carter"}, h.Output("ShortSecondContactList.DAT")(1).Split(vbTab(0)).Take(2))
                 End Sub)
    End Sub

    ''' <summary>
    ''' An ID that is not a GUID is not an error: the command still ends DONE but writes no rows.
    ''' </summary>
    <Fact>
    Public Sub SCNC_WithAMalformedID_LeavesOnlyTheHeader()
        Host.Run(Sub(h)
                     h.Command("SCNC", "TheirGUID.dat", "nobody")
                     Assert.Single(h.Output("ShortSecondContactList.DAT"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' The new secondary is found as the contact record whose parent is Alice and which is not Amy.
    ''' </summary>
    <Fact>
    Public Sub ASCC_AddsASecondaryToTheCurrentContact()
        Host.Run(Sub(h)
                     ' The first input line reads "Contact"="Zoe Moss", so quotes around both the
                     ' field name and the value are stripped before matching.
                     h.Command("ASCC", "MiddleWareSendData.txt", """Contact""=""Zoe Moss""|Phone=0161 555 0177")
                     Dim added = h.Records("contact").Single(Function(c) c.@parent = Host.Alice AndAlso c.@id <> Host.AmySecondary)
                     Assert.Equal("0161 555 0177", h.Value(added.@id, "Phone"))
                     Assert.Equal("Zoe Moss", h.Value(added.@id, "Contact"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' Cara starts with no secondary. The new record holding a single v element shows that only the
    ''' fields given are stored.
    ''' </summary>
    <Fact>
    Public Sub ASNC_AddsASecondaryToTheNominatedContact()
        Host.Run(Sub(h)
                     h.Command("ASNC", "TheirGUID.dat", Host.Cara, "MiddleWareSendData.txt", "Contact=Cal Adams")
                     Assert.Equal("Cal Adams", h.Records("contact").Single(Function(c) c.@parent = Host.Cara).Elements("v").Single().Value)
                 End Sub)
    End Sub

    <Fact>
    Public Sub UNCR_UpdatesTheNominatedContact()
        Host.Run(Sub(h)
                     h.Command("UNCR", "TheirGUID.dat", Host.Bob, "UpdateTheseFields.txt", "Phone=0113 555 0400")
                     Assert.Equal("0113 555 0400", h.Value(Host.Bob, "Phone"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' The lines are tried one by one. "1500" is stored as is, and 1980-05-06 parses to a date
    ''' stored as 1980-05-06T00:00:00. "true" is stored as the Boolean text True. "no equals sign"
    ''' has no = and is skipped, and Nope names no field, yet the job still ends DONE. "Credit
    ''' Limit=lots" fails and leaves the earlier 1500 in place rather than overwriting it.
    ''' "Title=A=B" is cut at the first = only.
    ''' </summary>
    <Fact>
    Public Sub FieldValueLines_AreTriedAsTextNumberAndDateAndBadLinesSkipped()
        Host.Run(Sub(h)
                     h.Command("UNCR", "TheirGUID.dat", Host.Bob, "UpdateTheseFields.txt",
                               "Credit Limit=1500|Birth Date=1980-05-06|Do Not Call=true|no equals sign|Nope=1|Credit Limit=lots|Title=A=B")
                     Assert.Equal("1500", h.Value(Host.Bob, "Credit Limit"))
                     Assert.Equal("1980-05-06T00:00:00", h.Value(Host.Bob, "Birth Date"))
                     Assert.Equal("True", h.Value(Host.Bob, "Do Not Call"))
                     Assert.Equal("A=B", h.Value(Host.Bob, "Title"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' The ID is a truncated GUID. The database file must be byte-for-byte unchanged, so nothing at
    ''' all is saved.
    ''' </summary>
    <Fact>
    Public Sub UNCR_WithAMalformedID_ChangesNothing()
        Host.Run(Sub(h)
                     Dim before = File.ReadAllText(h.DbFile)
                     h.Command("UNCR", "TheirGUID.dat", "c0000000-0000", "UpdateTheseFields.txt", "Phone=1")
                     Assert.Equal(before, File.ReadAllText(h.DbFile))
                 End Sub)
    End Sub

    ''' <summary>
    ''' Companies take the same Field=Value input via AccountID.DAT. FALSE in capitals still parses
    ''' and is stored as False.
    ''' </summary>
    <Fact>
    Public Sub UNAR_UpdatesTheNominatedCompany()
        Host.Run(Sub(h)
                     h.Command("UNAR", "AccountID.DAT", Host.Lakeside, "UpdateTheseFields.txt", "Phone=0113 555 0300|Employees=25|Active=FALSE")
                     Assert.Equal({"0113 555 0300", "25", "False"}, {h.Value(Host.Lakeside, "Phone"), h.Value(Host.Lakeside, "Employees"), h.Value(Host.Lakeside, "Active")})
                 End Sub)
    End Sub

    ''' <summary>
    ''' Linking sets both the record's company attribute and its Company field, which takes the
    ''' company's name.
    ''' </summary>
    <Fact>
    Public Sub LC2A_LinksTheContactToTheCompany()
        Host.Run(Sub(h)
                     h.Command("LC2A", "TheirGUID.dat", Host.Cara, "AccountID.dat", Host.Lakeside)
                     Assert.Equal(Host.Lakeside, h.Saved(Host.Cara).@company)
                     Assert.Equal("Lakeside Foods", h.Value(Host.Cara, "Company"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' Static contacts are kept as member elements inside the company's record.
    ''' </summary>
    <Fact>
    Public Sub SLCA_AddsTheContactToTheCompanysStaticContacts()
        Host.Run(Sub(h)
                     h.Command("SLCA", "TheirGUID.dat", Host.Cara, "AccountID.dat", Host.Harbour)
                     Assert.Equal(Host.Cara, h.Saved(Host.Harbour).Element("member").@id)
                 End Sub)
    End Sub

    ''' <summary>
    ''' The new company's ID is written as the first line of AccountID.DAT, which is the only way
    ''' the test can find it.
    ''' </summary>
    <Fact>
    Public Sub ANAR_CreatesACompanyAndNamesIt()
        Host.Run(Sub(h)
                     h.Command("ANAR", "MiddleWareSendData.txt", "Company=Northwind|Employees=7")
                     Dim id = h.Output("AccountID.DAT")(0)
                     Assert.Equal({"Northwind", "7"}, {h.Value(id, "Company"), h.Value(id, "Employees")})
                 End Sub)
    End Sub

    ''' <summary>
    ''' The / in details becomes a line break. CR is removed before comparing so that only the break
    ''' itself, not its CR LF form, is asserted.
    ''' </summary>
    <Fact>
    Public Sub NOTE_AddsAGeneralNoteToTheNominatedContact()
        Host.Run(Sub(h)
                     h.Command("NOTE", "TheirGUID.dat", Host.Bob, "AddNote.txt", "NOTEDATETIME=2026-12-01 10:30|details=Line one/Line two")
                     Dim note = h.Records("note").Single()
                     Assert.Equal({Host.Bob, "2026-12-01T10:30:00", "Line one" & vbLf & "Line two"}, {note.@contact, note.@date, note.Value.Replace(vbCr, "")})
                 End Sub)
    End Sub

    <Fact>
    Public Sub AHNC_RecordsAHistoryWithItsAttachment()
        Host.Run(Sub(h)
                     h.Command("AHNC", "TheirGUID.dat", Host.Bob, "AddHistory.txt", "HISTORYTYPE=Call Completed|HISTDATETIME=2026-12-02 09:00|REGARDING=Order|ATTACHMENT=/tmp/order.pdf")
                     Dim history = h.Records("history").Single()
                     Assert.Equal({Host.Bob, "Call Completed", "2026-12-02T09:00:00", "Order", "/tmp/order.pdf"}, {history.@contact, history.@type, history.@start, history.@regarding, history.@attachment})
                 End Sub)
    End Sub

    ''' <summary>
    ''' A history type the plug-in does not know still ends DONE, but no history record is written.
    ''' </summary>
    <Fact>
    Public Sub AHNC_WithAnUnknownHistoryType_RecordsNothing()
        Host.Run(Sub(h)
                     h.Command("AHNC", "TheirGUID.dat", Host.Bob, "AddHistory.txt", "HISTORYTYPE=Telepathy")
                     Assert.Empty(h.Records("history"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' ACTIVITYTYPE=2 is stored as MEETING, and the end is start plus MINUTES: 10:00 + 30 gives
    ''' 10:30. ALARM=15 sets alarm to true with a lead of 15. The nominated contact becomes the
    ''' activity's member.
    ''' </summary>
    <Fact>
    Public Sub AANC_SchedulesAMeetingWithAnAlarm()
        Host.Run(Sub(h)
                     h.Command("AANC", "TheirGUID.dat", Host.Bob, "AddActivity.txt", "ACTIVITYTYPE=2|START=2027-01-05 10:00|MINUTES=30|REGARDING=Visit|ALARM=15")
                     Dim a = h.Records("activity").Single()
                     Assert.Equal({"MEETING", "2027-01-05T10:00:00", "2027-01-05T10:30:00", "Visit", "true", "15", Host.Bob},
                                  {a.@type, a.@start, a.@end, a.@regarding, a.@alarm, a.@lead, a.Element("member").@id})
                 End Sub)
    End Sub

    ''' <summary>
    ''' The secondary's ID comes from SecondaryContactID.dat, alongside its parent's ID in
    ''' TheirGUID.dat.
    ''' </summary>
    <Fact>
    Public Sub UNSR_UpdatesASecondaryOfTheNominatedContact()
        Host.Run(Sub(h)
                     h.Command("UNSR", "TheirGUID.dat", Host.Bob, "SecondaryContactID.dat", Host.BethSecondary, "UpdateTheseFields.txt", "Phone=0113 555 0999")
                     Assert.Equal("0113 555 0999", h.Value(Host.BethSecondary, "Phone"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' The new contact's ID comes back as the first line of TheirGUID.dat.
    ''' </summary>
    <Fact>
    Public Sub ANCR_CreatesAndSavesTheContact()
        Host.Run(Sub(h)
                     h.Command("ANCR", "MiddleWareSendData.txt", "Contact=Eve Stone|Credit Limit=300")
                     Dim id = h.Output("TheirGUID.dat")(0)
                     Assert.Equal({"Eve Stone", "300"}, {h.Value(id, "Contact"), h.Value(id, "Credit Limit")})
                 End Sub)
    End Sub

    ''' <summary>
    ''' Without START the activity starts at the current time.
    ''' </summary>
    <Fact>
    Public Sub AANC_WithoutStart_StartsNowAndEndsMinutesLater()
        Host.Run(Sub(h)
                     ' The stored times carry whole seconds, as the other tests' values show, so
                     ' the lower bound is set a second early to keep a start that falls just
                     ' before this moment inside the range.
                     Dim before = Date.Now.AddSeconds(-1)
                     h.Command("AANC", "TheirGUID.dat", Host.Bob, "AddActivity.txt", "ACTIVITYTYPE=2|MINUTES=30|REGARDING=Call back today")
                     Dim a = h.Records("activity").Single(), start = Date.Parse(a.@start)
                     Assert.InRange(start, before, Date.Now)
                     Assert.Equal(start.AddMinutes(30), Date.Parse(a.@end))
                 End Sub)
    End Sub
End Class
