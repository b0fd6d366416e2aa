' Lets another program drive the Act framework through files in a job folder whose path is read
' from the registry at logon. A Windows Forms timer polls JobControl.txt every half second. A
' four-character code found there selects one routine. That routine reads its inputs from fixed
' files in the folder, such as record IDs in TheirGUID.dat or AccountID.DAT, field lists and
' name=value data, and writes its results back as tab-separated text. After the routine returns,
' the tick writes DONE into JobControl.txt so the caller can see the job has finished. The Working
' flag keeps ticks from overlapping, and routines open their files as file number 1, so most close
' any open file before opening their own.
Imports Microsoft.Win32
Imports Act
Imports Act.UI
Imports Act.Framework
Imports Act.Framework.Activities
Imports Act.Framework.Groups
Imports Act.Framework.Contacts
Imports Act.Framework.Opportunities
Imports Act.Framework.Histories
Imports Act.Framework.Notes
Imports Act.Framework.MutableEntities
Imports Act.Framework.Companies
Imports Act.Shared.Collections
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports CRMExtForACT.CRMForACT
''' <summary>
''' Implements the host's IPlugin contract. OnLoad only wires the logon and logoff events. All
''' database work happens later, either from the timer tick dispatching a job code or from direct
''' calls into the public routines.
''' </summary>
Public Class CrmBridgePlugin
    Implements IPlugin

    ''' <summary>
    ''' Host application handed in by OnLoad. Every routine reaches the database, the current
    ''' selections and the UI managers through this reference, so none of them can run before OnLoad
    ''' has stored it.
    ''' </summary>
    Dim ActApp As ActApplication
    ''' <summary>
    ''' Polling timer, created anew at each logon and disposed at logoff. Because it is a Windows
    ''' Forms timer, its ticks and every command they dispatch run on the UI thread, which is why
    ''' the routines can call the host's UI managers directly.
    ''' </summary>
    Dim T1 As System.Windows.Forms.Timer


    ''' <summary>
    ''' Runs once when the host loads the plug-in. It only subscribes to session events; the job
    ''' folder is resolved and polling started in AfterLogon, so no job is read or run before a user
    ''' has logged on.
    ''' </summary>
    Public Sub OnLoad(ByVal App As ActApplication) Implements IPlugin.OnLoad

        ActApp = App

        AddHandler ActApp.AfterLogon, AddressOf ActApp_AfterLogon

        AddHandler ActApp.BeforeLogoff, AddressOf ActApp_BeforeLogoff

        ' Clears the busy flag so that the first tick after logon is not skipped as if a command
        ' were still running.
        Working = False

    End Sub

    Public Sub OnUnLoad() Implements IPlugin.OnUnLoad

    End Sub

    ''' <summary>
    ''' Sets up a session in a fixed order: resolve the job folder, hook the database lock event,
    ''' reset JobControl.txt to DONE, then start polling. The reset and every later file name are
    ''' built from JFP, so JFP must be set first.
    ''' </summary>
    Private Sub ActApp_AfterLogon(ByVal Sender As Object, ByVal e As System.EventArgs)

        ' Job folder path from the current user's registry key. Every file this class opens, and
        ' both programs it starts, are addressed as JFP followed by a fixed name.
        JFP = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\ralrerex\CRM Extensions", "jobpath", Nothing))

        ' Ensures exactly one trailing backslash, so a stored path ending in Jobs becomes Jobs\
        ' while a path already ending in Jobs\ is left unchanged. The file names appended later
        ' carry no leading separator.
        JFP = JFP & IIf(Right(JFP, 1) = "\", "", "\")

        AddHandler ActApp.ActFramework.Database.BeforeDatabaseLock, AddressOf ActApp_BeforeDatabaseLock

        Dim fsbcFlag As String

        Try

            ' Creates the job folder when it is absent. MkDir raises an error when the folder
            ' already exists; the empty Catch swallows it so repeated logons carry on.
            MkDir(JFP)

        Catch ex As Exception

        End Try

        fsbcFlag = "?"

        ' Binary mode with shared access creates JobControl.txt when it is missing and allows
        ' other processes to keep the file open while the plug-in reads and writes it.
        FileOpen(1, JFP & "JobControl.txt", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)

        fsbcFlag = "DONE"

        Try

            ' Writes DONE from byte 1 so that the first tick finds the idle code rather than a
            ' command left in the file before logon. It also gives a new, empty file the four
            ' characters that T1_Tick reads.
            FilePut(1, fsbcFlag, 1)

        Catch ex As Exception

        End Try

        ' FileClose with no arguments closes every file opened through FileOpen, so file number 1
        ' is free for whichever routine runs next.
        FileClose()

        T1 = New System.Windows.Forms.Timer
        ' 500 ms interval: a code written by the caller is normally picked up within about half a
        ' second, unless a command is still running and Working makes the tick return early.
        T1.Interval = 500
        T1.Enabled = True
        ' The handler is attached in the same call on the UI thread, and no message pumping
        ' happens before the method returns, so no tick can be processed before the handler
        ' exists.
        AddHandler T1.Tick, AddressOf T1_Tick
        T1.Start()

    End Sub

    ''' <summary>
    ''' Signals only while Waiting is set: it clears Waiting, pauses, then writes 2 into the first byte
    ''' of JobControl.txt three times with pauses between. The Catch keeps file errors from
    ''' propagating into logoff. Polling then stops until the next logon.
    ''' </summary>
    Private Sub ActApp_BeforeLogoff(ByVal Sender As Object, ByVal e As System.EventArgs)

        ' The signal below is sent only while Waiting is set; in every case the method goes on to
        ' stop polling and detach the lock handler.
        If Waiting = True Then

            Waiting = False

            ' Two-second pause before the first write. DoEvents then lets pending window messages
            ' run, which keeps the host responsive during logoff.
            Thread.Sleep(2000)

            Application.DoEvents()

            Try

                ' Releases any file still open on file number 1, for example one left by an
                ' interrupted command, so the FileOpen calls below do not fail because the number
                ' is already in use.
                FileClose()

                Dim fsbcFlag As String

                fsbcFlag = "2"

                FileOpen(1, JFP & "JobControl.txt", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)

                fsbcFlag = "2"
                ' FilePut at position 1 in binary mode overwrites only as many bytes as the string
                ' holds. Here that is the first byte; the rest of the previous code stays in the
                ' file.
                FilePut(1, fsbcFlag, 1)

                FileClose()

                Thread.Sleep(0)

                Application.DoEvents()

                FileOpen(1, JFP & "JobControl.txt", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)

                FilePut(1, fsbcFlag, 1)

                FileClose()

                Thread.Sleep(1000)

                Application.DoEvents()

                FileOpen(1, JFP & "JobControl.txt", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)

                FilePut(1, fsbcFlag, 1)

                FileClose()

                Thread.Sleep(0)

                Application.DoEvents()
            Catch ex As Exception

            End Try

        End If

        ' Polling and the lock handler end with the session; the next AfterLogon starts them anew.
        T1?.Dispose()
        ' Removes the same delegate that AfterLogon added, so handlers do not accumulate over
        ' repeated logon and logoff cycles.
        RemoveHandler ActApp.ActFramework.Database.BeforeDatabaseLock, AddressOf ActApp_BeforeDatabaseLock

    End Sub

    ''' <summary>
    ''' Attached at logon and detached at logoff. The body takes no action on the lock information
    ''' it receives.
    ''' </summary>
    Public Sub ActApp_BeforeDatabaseLock(ByVal obj As Object, ByVal LockInfo As Act.Framework.Database.DatabaseLockInformation)


    End Sub

    ' --- MENU ROUTINES START ------------------------------------------------------------------------------------------------------
    Public Sub AddMenuItem(ByVal urn As String, ByVal MenuText As String, ByVal Handler As CommandHandler)

        ' Lets first remove the command (if it exists)
        If MenuItemExists(urn) = True Then RemoveMenuItem(urn)

        ' The parent is found by stripping the last path segment from urn, so urn must name a
        ' child of a control that already exists in the Connected Menus bar.
        Dim MyParentMenu As Act.UI.Core.CommandBarControl

        ' Get the parent menu control to add the sub menu item 
        MyParentMenu = ActApp.Explorer.CommandBarCollection("Connected Menus").ControlCollection(GetParentControlURN(urn))

        ' Create a new Sub menu item
        Dim MyCmdBarBtn As New Act.UI.Core.CommandBarButton(MenuText, MenuText, Nothing, urn, Nothing, Nothing)
        ' Shows both image and text. The constructor call above passes Nothing where an image
        ' could go, so in practice only the text appears.
        MyCmdBarBtn.DisplayStyle = Act.UI.Core.CommandBarControl.ItemDisplayStyle.ImageAndText

        ' Register the new menu item so MiddleWare can manage the activation (and response)
        ActApp.RegisterCommand(urn, Handler, RegisterType.Menu)

        ' Add the submenu item to the parent menu
        MyParentMenu.AddSubItem(MyCmdBarBtn)
    End Sub

    ''' <summary>
    ''' True when the Connected Menus bar already holds a control under this urn. AddMenuItem calls
    ''' it to remove the old item before adding a new one, so adding the same urn twice does not
    ''' create a duplicate entry.
    ''' </summary>
    Public Function MenuItemExists(ByVal urn As String) As Boolean
        Return (ActApp.Explorer.CommandBarCollection("Connected Menus").ControlCollection.Item(urn) IsNot Nothing)
    End Function

    Public Function GetParentControlURN(ByVal urn As String) As String

        ' The parent urn is everything before the last slash: a/b/c gives a/b. A urn without any
        ' slash makes LastIndexOf return -1, and Substring then throws
        ' ArgumentOutOfRangeException, so every menu urn must contain at least one slash.
        Return urn.Substring(0, urn.LastIndexOf("/"))

    End Function

    ''' <summary>
    ''' Reverses AddMenuItem. It revokes the registered command first, then detaches the control
    ''' from its parent menu.
    ''' </summary>
    Public Sub RemoveMenuItem(ByVal urn As String)
        ' The control is fetched as an object because RemoveSubItem on the parent needs the
        ' instance itself, not its urn.
        Dim MyMenu As Act.UI.Core.CommandBarControl

        ' Remove the command (so the actually menu item is removed from ACT's Toolbar)
        ActApp.RevokeCommand(urn)

        ' Get the Menu Item (as we are returning it back)
        MyMenu = ActApp.Explorer.CommandBarCollection("Connected Menus").ControlCollection.Item(urn)

        ' Get The parent menu item. We need a reference to the parent in order to remove the subitem from the parents collection
        ' Note how we get its urn using GetParentControlURN
        ActApp.Explorer.CommandBarCollection("Connected Menus").ControlCollection.Item(GetParentControlURN(urn)).RemoveSubItem(MyMenu)

    End Sub
    ' --- MENU ROUTINES END --------------------------------------------------------------------------------------------------------

    '--- START ROUTINES ---------------------------------------------------------------------------------------------------------------

    Public Sub UpdateNominatedAccountRecord()

        ' UNAR: updates the company named in AccountID.DAT from the name=value lines of
        ' UpdateTheseFields.txt. A failure before the field loop, such as an ID that is not a GUID
        ' or a failed lookup, lands in the outer Catch, and nothing is saved.
        Try
            Dim Company As Act.Framework.Companies.Company
            Company = ActApp.ApplicationState.CurrentCompany

            Dim MyRecID As String
            MyRecID = ""
            Dim OtherAccountRec As String
            OtherAccountRec = ""

            Dim MyGuid As New Guid
            Dim CompList As CompanyList
            Dim CriteriaGuid() As Guid

            Dim RecNum As Integer
            RecNum = 1

            FileClose()
            FileOpen(1, JFP & "AccountID.DAT", OpenMode.Input)
            ' Only the first line is read. It must be text the Guid constructor accepts; anything
            ' else throws FormatException and ends the routine through the outer Catch.
            MyRecID = LineInput(1)
            FileClose()

            OtherAccountRec = MyRecID
            MyGuid = New Guid(OtherAccountRec)
            ' ReDim(1) creates indexes 0 and 1. The parsed ID goes into index 1, and the whole
            ' array is passed to GetCompaniesByID; every by-ID lookup in this class uses the same
            ' layout.
            ReDim CriteriaGuid(RecNum)

            MyGuid = New Guid(OtherAccountRec)
            CriteriaGuid(RecNum) = MyGuid
            CompList = ActApp.ActFramework.Companies.GetCompaniesByID(Nothing, CriteriaGuid)
            ' The first record of the lookup result is the company that gets edited and saved.
            Company = CompList.Item(0)

            FileClose()

            Dim res As String
            Dim Value As String
            Dim FieldName As String
            Dim test As Integer

            'clear variables
            FieldName = ""
            Value = ""
            test = 0

            FileOpen(1, JFP & "UpdateTheseFields.txt", OpenMode.Input)
            ' Each line is Name=Value, with quotes optional. For example, "Status"="Open" loses
            ' its quotes to become Status=Open, then splits at the first = into field
            ' Company.Status and value Open. Further = signs stay in the value, so Notes=a=b sets
            ' Notes to a=b.
            Do While Not EOF(1)
                Try
                    res = LineInput(1)

                    res = Replace(res, Chr(34), "")

                    ' A line with no = gives test 0. Value then becomes the whole line, but
                    ' Left(res, -1) throws, so the inner Catch skips that line and the loop moves
                    ' on.
                    test = InStr(res, "=")

                    Value = Right(res, Len(res) - test)

                    FieldName = Left(res, test - 1)

                    ' TRUE or FALSE, in any letter case, is stored as a Boolean. Every other value
                    ' goes through the conversion chain below.
                    If UCase(Value) = "TRUE" Or UCase(Value) = "FALSE" Then

                        If UCase(Value) = "TRUE" Then

                            Company.Fields("Company." + FieldName) = True

                        Else

                            Company.Fields("Company." + FieldName) = False

                        End If

                    Else

                        Try

                            ' The value is tried as a String, then as Integer, Long, Decimal and
                            ' finally a date, with each failed assignment falling to the next. If
                            ' all five fail, the field keeps its old value and no error is
                            ' reported. CInt rounds fractional text (2.5 gives 2), so a fraction
                            ' reaches CDec only when the Integer assignment itself is refused.
                            Company.Fields("Company." + FieldName) = Value

                        Catch ex As Exception

                            Try

                                Company.Fields("Company." + FieldName) = CInt(Value)

                            Catch ex2 As Exception

                                Try

                                    Company.Fields("Company." + FieldName) = CLng(Value)

                                Catch ex4 As Exception

                                    Try

                                        Company.Fields("Company." + FieldName) = CDec(Value)

                                    Catch ex5 As Exception

                                        Try

                                            Company.Fields("Company." + FieldName) = DateValue(Value)

                                        Catch ex6 As Exception

                                        End Try

                                    End Try

                                End Try

                            End Try

                        End Try

                    End If

                Catch ex As Exception

                End Try

            Loop

            ' Saved once, after all lines. A line that failed therefore does not stop the other
            ' lines from being stored. RefreshLoadedViews then redraws the host's open views with
            ' the new values.
            Company.Update()
            ActApp.RefreshLoadedViews()
        Catch ex As Exception

        End Try

        ' Placed outside the Try so file number 1 is released even when an exception left
        ' UpdateTheseFields.txt open part-way through the loop.
        FileClose()

    End Sub

    ''' <summary>
    ''' UNSR: updates one secondary contact. The primary contact comes from TheirGUID.dat, and the
    ''' ID of the secondary to change comes from SecondaryContactID.dat.
    ''' </summary>
    Public Sub UpdateNominatedSecondaryContactRecord()

        Try

            Dim Contact As Act.Framework.Contacts.Contact

            Dim SecondaryContactID As String
            ' This initial text is overwritten by the file's first line before any comparison is
            ' made.
            SecondaryContactID = "SELVANEX-17a3-4774-a31e-3c0c3ff401cc"

            FileClose()
            FileOpen(1, JFP & "SecondaryContactID.dat", OpenMode.Input)
            SecondaryContactID = LineInput(1)
            ' Both sides of the comparison below are uppercased. Guid.ToString produces lowercase
            ' hex, so the match works however the ID was written in the file.
            SecondaryContactID = UCase(SecondaryContactID)
            FileClose()

            Dim MyRecID As String
            MyRecID = "SELVANEX-17a3-4774-a31e-3c0c3ff401cc"
            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            MyRecID = LineInput(1)
            FileClose()

            Dim MyGuid As New Guid
            Dim CompList As ContactList
            Dim CriteriaGuid() As Guid

            Dim RecNum As Integer
            RecNum = 1

            MyGuid = New Guid(MyRecID)
            ReDim CriteriaGuid(RecNum)

            CriteriaGuid(RecNum) = MyGuid
            CompList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            Contact = ActApp.ApplicationState.CurrentContact
            ' The contact looked up from TheirGUID.dat replaces the current contact read on the
            ' line above; only the looked-up record is used afterwards.
            Contact = CompList.Item(0)

            Dim ContList As ContactList
            ContList = ActApp.ActFramework.Contacts.GetSecondaryContacts(Nothing, Contact)

            Dim GetIt As String
            GetIt = ""

            Dim NewContact As Act.Framework.Contacts.Contact
            NewContact = ActApp.ActFramework.Contacts.GetMyRecord

            ContList = ActApp.ActFramework.Contacts.GetSecondaryContacts(Nothing, Contact)

            ' With no secondary contacts, or with no matching ID among them, nothing is changed
            ' and no message is shown.
            If ContList.Count > 0 Then
                Dim counter1 As Integer

                For counter1 = 0 To ContList.Count - 1

                    GetIt = UCase(ContList.Item(counter1).ID.ToString)

                    ' On a match the secondary's full name is shown in a modal message box first.
                    ' The command does not continue until the user dismisses it, and ticks that
                    ' arrive meanwhile return early because Working is set.
                    If GetIt = SecondaryContactID Then

                        MsgBox(ContList.Item(counter1).FullName)

                        FileClose()

                        Dim res As String
                        Dim Value As String
                        Dim FieldName As String
                        Dim test As Integer

                        'clear variables
                        FieldName = ""
                        test = 0
                        Value = ""

                        FileOpen(1, JFP & "UpdateTheseFields.txt", OpenMode.Input)
                        Do While Not EOF(1)
                            Try
                                res = LineInput(1)

                                res = Replace(res, Chr(34), "")

                                test = InStr(res, "=")

                                Value = Right(res, Len(res) - test)

                                FieldName = Left(res, test - 1)

                                ' Values are assigned as text only, without the Boolean and
                                ' numeric fallbacks of UNAR. Update runs after each line, so lines
                                ' already applied stay saved if a later line fails; each failing
                                ' line shows its own message box.
                                ContList.Item(counter1).Fields("Contact." + FieldName) = Value

                                ContList.Item(counter1).Update()

                            Catch ex As Exception

                                MsgBox("Error encountered whilst adding the new contact." & vbLf & vbLf & "Suggest you check the field names.")

                            End Try

                        Loop

                        ' Returns straight after the first matching secondary, so later matches
                        ' are not processed. The trailing FileClose is not reached; the next
                        ' leading FileClose, for instance in T1_Tick's DONE loop, releases file
                        ' number 1.
                        Exit Sub

                    End If

                Next

            End If

        Catch ex As Exception

        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' MYID: writes the ID of the record GetMyRecord returns to TheirGUID.dat, and that record's
    ''' company ID to MyAccountGUID.dat.
    ''' </summary>
    Public Sub GetMyID()
        Try

            Dim MyContact As Act.Framework.Contacts.Contact

            FileClose()
            ' Opening a file for output truncates it. Both files are emptied first, so if a later
            ' step fails the caller finds them empty rather than holding IDs from an earlier
            ' command.
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Output)
            FileClose()

            FileOpen(1, JFP & "MyAccountGUID.dat", OpenMode.Output)
            FileClose()

            MyContact = ActApp.ApplicationState.CurrentContact

            ' Replaces the current contact read just above, so the output depends only on
            ' GetMyRecord.
            MyContact = ActApp.ActFramework.Contacts.GetMyRecord()

            Dim GuidInfo As String
            Dim CompanyGuidInfo As String

            GuidInfo = MyContact.ID.ToString
            CompanyGuidInfo = MyContact.CompanyID.ToString


            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Output)
            PrintLine(1, GuidInfo)
            FileClose()

            FileOpen(1, JFP & "MyAccountGUID.dat", OpenMode.Output)
            PrintLine(1, CompanyGuidInfo)
            FileClose()

        Catch ex As Exception

        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' EFCL: exports the host's current contact list to ContactExport.txt. It writes a header row,
    ''' then one tab-separated row per contact, with the columns named one per line in
    ''' ExportTheseContactFields.txt.
    ''' </summary>
    Public Sub ExportFieldsContactLookup()

        Try

            FileClose()
            ' Opening for output empties ContactExport.txt immediately. It is closed again before
            ' the field list is read, so if reading the list fails the export is left empty.
            FileOpen(1, JFP & "ContactExport.txt", OpenMode.Output)

            ' Field names are stored from index 1, so indexes 1 to 999 are usable. A 1000th line
            ' overflows the array, and the outer Catch ends the export.
            Dim GoThroughAll(999) As String

            Dim GoThroughIndex As Integer
            GoThroughIndex = 0

            Dim GoThroughResult As String
            GoThroughResult = ""
            Dim GoThroughField As String
            GoThroughField = ""

            FileClose()

            FileOpen(1, JFP & "ExportTheseContactFields.txt", OpenMode.Input)

            Do While Not EOF(1)

                GoThroughField = LineInput(1)
                GoThroughIndex = GoThroughIndex + 1
                ' Lookups use the trimmed name, while the header keeps each line as written. Every
                ' name is followed by a tab, so a list of three names gives a header ending in a
                ' tab.
                GoThroughAll(GoThroughIndex) = Trim(GoThroughField)
                GoThroughResult = GoThroughResult + GoThroughField + Chr(9)

            Loop

            FileClose()

            Dim ContactList As ContactList
            Dim ExportIndexActual As Integer
            Dim TotalsContacts As Integer
            Dim FirstNamePart As String
            Dim LastNamePart As String
            Dim CompanyData As String
            Dim GuidInfo As String
            Dim MyFieldName As String
            Dim MyImportValue As String
            Dim MyLeadID As String
            Dim MyStringField As String
            Dim counter2 As Integer

            ContactList = ActApp.ApplicationState.CurrentContactList
            ExportIndexActual = 0
            counter2 = 0
            TotalsContacts = ContactList.Count
            FirstNamePart = ""
            LastNamePart = ""
            CompanyData = ""
            GuidInfo = ""
            MyLeadID = ""
            MyFieldName = ""
            MyImportValue = ""

            FileClose()
            FileOpen(1, JFP & "ContactExport.txt", OpenMode.Output)
            PrintLine(1, GoThroughResult)

            ' A 1-based counter over a 0-based list: row n reads Item(n - 1). An empty current
            ' list writes the header only.
            For ExportIndexActual = 1 To TotalsContacts

                'CONTACT
                MyStringField = ""

                For counter2 = 1 To GoThroughIndex

                    MyFieldName = GoThroughAll(counter2)

                    Try

                        ' GUID, in any letter case, is a pseudo-column that gives the record ID.
                        ' Any other name is read as Contact.<name>, and a name the record rejects
                        ' exports as an empty column rather than stopping the row.
                        If UCase(MyFieldName) = "GUID" Then

                            Dim MyGuid As Guid
                            MyGuid = ContactList.Item(ExportIndexActual - 1).ID
                            MyImportValue = MyGuid.ToString

                        Else

                            MyImportValue = ContactList.Item(ExportIndexActual - 1).Fields.Item("Contact." + MyFieldName)

                        End If

                    Catch ex As Exception

                        MyImportValue = ""

                    End Try

                    ' Line breaks become / so that each record stays on one physical line. vbCrLf
                    ' is replaced first, so a CR LF pair becomes one slash: Line1, CR LF, Line2
                    ' gives Line1/Line2, not Line1//Line2. AddNote and AddHistory turn / back into
                    ' line breaks.
                    MyImportValue = Replace(MyImportValue, vbCrLf, "/")
                    MyImportValue = Replace(MyImportValue, Chr(13), "/")
                    MyImportValue = Replace(MyImportValue, Chr(10), "/")
                    MyStringField = MyStringField + MyImportValue + Chr(9)

                Next

                PrintLine(1, MyStringField)

            Next

            FileClose()

        Catch ex As Exception
        End Try

        ' Placed after the Try, so BusySaving is cleared even when the export failed part-way
        ' through.
        BusySaving = False

    End Sub

    ''' <summary>
    ''' EFNA: writes a header and one row for the company named in AccountID.DAT to
    ''' AccountExport.txt. It uses the column list in ExportTheseAccountFields.txt, with the same
    ''' GUID pseudo-column, 999-name limit and line-break flattening as the contact exports.
    ''' </summary>
    Public Sub ExportFieldsNominatedAccount()

        Try

            Dim Company As Act.Framework.Companies.Company
            Company = ActApp.ApplicationState.CurrentCompany

            Dim MyRecID As String
            MyRecID = ""
            Dim OtherAccountRec As String
            OtherAccountRec = ""

            Dim MyGuid As New Guid
            Dim CompList As CompanyList
            Dim CriteriaGuid() As Guid

            Dim RecNum As Integer
            RecNum = 1

            FileClose()
            FileOpen(1, JFP & "AccountID.DAT", OpenMode.Input)
            MyRecID = LineInput(1)
            FileClose()

            OtherAccountRec = MyRecID
            MyGuid = New Guid(OtherAccountRec)
            ReDim CriteriaGuid(RecNum)

            MyGuid = New Guid(OtherAccountRec)
            CriteriaGuid(RecNum) = MyGuid
            CompList = ActApp.ActFramework.Companies.GetCompaniesByID(Nothing, CriteriaGuid)
            Company = CompList.Item(0)

            Dim GoThroughAll(999) As String

            Dim GoThroughIndex As Integer
            GoThroughIndex = 0

            Dim GoThroughResult As String
            GoThroughResult = ""
            Dim GoThroughField As String
            GoThroughField = ""

            FileClose()

            FileOpen(1, JFP & "ExportTheseAccountFields.txt", OpenMode.Input)

            Do While Not EOF(1)

                GoThroughField = LineInput(1)
                GoThroughIndex = GoThroughIndex + 1
                GoThroughAll(GoThroughIndex) = Trim(GoThroughField)
                GoThroughResult = GoThroughResult + GoThroughField + Chr(9)

            Loop

            FileClose()

            FileClose()

            Dim CompanyField As String
            CompanyField = ""
            Dim CompanyData As String
            CompanyData = ""

            Dim ExportCompanyIndexActual As Integer
            ExportCompanyIndexActual = 0
            Dim counter5 As Integer
            counter5 = 0

            Dim CompanyStringField As String

            ' The export file is opened only after the company lookup and the field list have
            ' succeeded, so an earlier failure leaves the previous AccountExport.txt untouched.
            FileOpen(1, JFP & "AccountExport.txt", OpenMode.Output)
            PrintLine(1, GoThroughResult)

            CompanyStringField = ""
            For counter5 = 1 To GoThroughIndex

                CompanyField = GoThroughAll(counter5)

                Try

                    If UCase(CompanyField) = "GUID" Then

                        Dim CompanyGuid As Guid
                        CompanyGuid = Company.ID
                        CompanyData = CompanyGuid.ToString

                    Else

                        ' Names are prefixed with Company.; a field the record rejects becomes an
                        ' empty column through the Catch below.
                        CompanyData = Company.Fields.Item("Company." + CompanyField)

                    End If


                Catch ex As Exception

                    CompanyData = ""

                End Try

                CompanyData = Replace(CompanyData, vbCrLf, "/")
                CompanyData = Replace(CompanyData, Chr(13), "/")
                CompanyData = Replace(CompanyData, Chr(10), "/")
                CompanyStringField = CompanyStringField + CompanyData + Chr(9)

            Next

            PrintLine(1, CompanyStringField)

            FileClose()

        Catch ex As Exception
        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' EFCC: writes one row for the current contact to ContactExport.txt. There is no Try here, so
    ''' a missing or overlong field list throws out to T1_Tick, which answers DONE.
    ''' </summary>
    Public Sub ExportFieldsCurrentContact()

        Dim MyContact As Act.Framework.Contacts.Contact
        Dim RecNum As Integer
        Dim ContactList As ContactList
        Dim GoThroughAll(999) As String
        Dim MyGuid As Guid
        Dim GuidInfo As New Guid
        Dim CriteriaGuid() As Guid
        Dim MyRecID As String
        Dim OtherAccountRec As String
        Dim GoThroughIndex As Integer = 0
        Dim GoThroughResult As String = ""
        Dim GoThroughField As String = ""

        ' Starts from the current contact. Below, that contact is fetched again by its own ID
        ' through GetContactsByID, the same lookup path the nominated-contact export uses.
        MyContact = ActApp.ApplicationState.CurrentContact
        MyRecID = ""
        OtherAccountRec = ""
        RecNum = 1
        FileClose()

        FileOpen(1, JFP & "ExportTheseContactFields.txt", OpenMode.Input)

        Do While Not EOF(1)

            GoThroughField = LineInput(1)
            GoThroughIndex = GoThroughIndex + 1
            GoThroughAll(GoThroughIndex) = Trim(GoThroughField)
            GoThroughResult = GoThroughResult + GoThroughField + Chr(9)

        Loop

        FileClose()
        ' The ID is turned into text and parsed back into a Guid, so the lookup array is filled
        ' exactly as in the routines that read IDs from files.
        MyGuid = MyContact.ID
        OtherAccountRec = MyGuid.ToString
        GuidInfo = New Guid(OtherAccountRec)
        ReDim CriteriaGuid(RecNum)
        GuidInfo = New Guid(OtherAccountRec)
        CriteriaGuid(RecNum) = GuidInfo
        ContactList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
        MyContact = ContactList.Item(0)
        FileClose()

        Dim ExportIndexActual As Integer
        Dim MyFieldName As String
        Dim MyImportValue As String
        Dim MyStringField As String
        Dim counter3 As Integer
        MyFieldName = ""
        MyImportValue = ""
        ExportIndexActual = 0
        counter3 = 0

        ' Opened only after the field list and the lookup have succeeded. It receives the header
        ' and a single row for this contact.
        FileOpen(1, JFP & "ContactExport.txt", OpenMode.Output)
        PrintLine(1, GoThroughResult)

        MyStringField = ""

        For counter3 = 1 To GoThroughIndex

            MyFieldName = GoThroughAll(counter3)

            Try

                If UCase(MyFieldName) = "GUID" Then

                    MyGuid = MyContact.ID
                    MyImportValue = MyGuid.ToString

                Else

                    MyImportValue = MyContact.Fields.Item("Contact." + MyFieldName)

                End If

            Catch ex As Exception

                MyImportValue = ""

            End Try

            MyImportValue = Replace(MyImportValue, vbCrLf, "/")
            MyImportValue = Replace(MyImportValue, Chr(13), "/")
            MyImportValue = Replace(MyImportValue, Chr(10), "/")
            MyStringField = MyStringField + MyImportValue + Chr(9)

        Next

        PrintLine(1, MyStringField)
        FileClose()

    End Sub

    ''' <summary>
    ''' EFNC: like EFCC, but the contact comes from the ID in TheirGUID.dat, and failures stay
    ''' inside this Try instead of reaching T1_Tick.
    ''' </summary>
    Public Sub ExportFieldsNominatedContact()

        Try

            Dim GoThroughAll(999) As String
            Dim GoThroughIndex As Integer
            Dim GoThroughResult As String
            Dim GoThroughField As String
            Dim MyContact As Act.Framework.Contacts.Contact
            Dim ContactList As ContactList
            Dim MyGuid As Guid
            Dim GuidInfo As New Guid
            Dim CriteriaGuid() As Guid
            Dim MyRecID As String
            Dim OtherAccountRec As String
            Dim RecNum As Integer

            GoThroughIndex = 0
            GoThroughResult = ""
            GoThroughField = ""
            MyContact = ActApp.ApplicationState.CurrentContact
            MyRecID = ""
            OtherAccountRec = ""
            RecNum = 1

            FileClose()

            FileOpen(1, JFP & "ExportTheseContactFields.txt", OpenMode.Input)

            Do While Not EOF(1)

                GoThroughField = LineInput(1)
                GoThroughIndex = GoThroughIndex + 1
                GoThroughAll(GoThroughIndex) = Trim(GoThroughField)
                GoThroughResult = GoThroughResult + GoThroughField + Chr(9)

            Loop

            FileClose()

            FileClose()
            ' The first line must be a GUID. A FormatException here skips the export, so
            ' ContactExport.txt keeps its previous content.
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            MyRecID = LineInput(1)
            FileClose()

            OtherAccountRec = MyRecID
            GuidInfo = New Guid(OtherAccountRec)
            ReDim CriteriaGuid(RecNum)

            GuidInfo = New Guid(OtherAccountRec)
            CriteriaGuid(RecNum) = GuidInfo
            ContactList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            MyContact = ContactList.Item(0)

            FileClose()

            Dim ExportIndexActual As Integer
            Dim MyFieldName As String
            Dim MyImportValue As String
            Dim MyStringField As String
            Dim counter3 As Integer
            MyFieldName = ""
            MyImportValue = ""
            ExportIndexActual = 0
            counter3 = 0

            FileOpen(1, JFP & "ContactExport.txt", OpenMode.Output)
            PrintLine(1, GoThroughResult)

            MyStringField = ""

            For counter3 = 1 To GoThroughIndex

                MyFieldName = GoThroughAll(counter3)

                Try

                    If UCase(MyFieldName) = "GUID" Then

                        MyGuid = MyContact.ID
                        MyImportValue = MyGuid.ToString

                    Else

                        MyImportValue = MyContact.Fields.Item("Contact." + MyFieldName)

                    End If

                Catch ex As Exception

                    MyImportValue = ""

                End Try

                MyImportValue = Replace(MyImportValue, vbCrLf, "/")
                MyImportValue = Replace(MyImportValue, Chr(13), "/")
                MyImportValue = Replace(MyImportValue, Chr(10), "/")
                MyStringField = MyStringField + MyImportValue + Chr(9)

            Next

            PrintLine(1, MyStringField)
            FileClose()

        Catch ex As Exception
        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' SLCA: reads a contact ID from TheirGUID.dat and a company ID from AccountID.dat, passes the
    ''' contact lookup result to the company's SetStaticContacts, and saves the company.
    ''' </summary>
    Public Sub StaticLinkContact2Account()

        Try

            Dim LeadID As String
            Dim CriteriaGuid() As Guid
            Dim RecNum As Integer
            Dim MyRecID As String
            Dim MyLead As New Guid
            Dim LeadList As CompanyList
            Dim OtherAccountRec As String

            Dim Contact As Act.Framework.Contacts.Contact
            Contact = ActApp.ApplicationState.CurrentContact

            Dim Company As Act.Framework.Companies.Company
            Company = ActApp.ApplicationState.CurrentCompany

            Dim ContList As ContactList
            Dim MyGuid As Guid
            Dim CriteriaGuid2() As Guid
            Dim OtherAccountRec2 As String

            OtherAccountRec = ""
            LeadID = ""
            MyRecID = ""
            OtherAccountRec2 = ""
            RecNum = 1

            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            OtherAccountRec = LineInput(1)
            FileClose()

            MyRecID = OtherAccountRec

            MyLead = New Guid(MyRecID)

            ReDim CriteriaGuid(RecNum)

            MyLead = New Guid(MyRecID)
            CriteriaGuid(RecNum) = MyLead

            ContList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            Contact = ContList.Item(0)

            FileClose()

            FileOpen(1, JFP & "AccountID.dat", OpenMode.Input)
            LeadID = LineInput(1)
            FileClose()
            OtherAccountRec2 = LeadID

            MyGuid = New Guid(OtherAccountRec2)

            ReDim CriteriaGuid2(RecNum)

            MyGuid = New Guid(OtherAccountRec2)
            CriteriaGuid2(RecNum) = MyGuid

            ' The contact list passed to SetStaticContacts below is the result of this lookup,
            ' which is built from the contact ID criteria in CriteriaGuid.
            ContList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            Contact = ContList.Item(0)


            LeadList = ActApp.ActFramework.Companies.GetCompaniesByID(Nothing, CriteriaGuid2)
            Company = LeadList.Item(0)

            ' The company is changed through the list item itself, and Update saves it. Any
            ' failure is swallowed by the Catch, so the caller sees DONE either way.
            LeadList.Item(0).SetStaticContacts(ContList)
            LeadList.Item(0).Update()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' LC2A: performs the same two lookups as SLCA but links the other way round: the contact's
    ''' company link is set to the company, and the contact is the record that gets saved.
    ''' </summary>
    Public Sub LinkContact2Account()

        Try


            Dim LeadID As String
            Dim CriteriaGuid() As Guid
            Dim RecNum As Integer
            Dim MyRecID As String
            Dim MyLead As New Guid
            Dim LeadList As CompanyList
            Dim OtherAccountRec As String

            Dim Contact As Act.Framework.Contacts.Contact
            Contact = ActApp.ApplicationState.CurrentContact

            Dim Company As Act.Framework.Companies.Company
            Company = ActApp.ApplicationState.CurrentCompany

            Dim ContList As ContactList
            Dim MyGuid As Guid
            Dim CriteriaGuid2() As Guid
            Dim OtherAccountRec2 As String

            OtherAccountRec = ""
            LeadID = ""
            MyRecID = ""
            OtherAccountRec2 = ""
            RecNum = 1

            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            OtherAccountRec = LineInput(1)
            FileClose()

            MyRecID = OtherAccountRec

            MyLead = New Guid(MyRecID)

            ReDim CriteriaGuid(RecNum)

            MyLead = New Guid(MyRecID)
            CriteriaGuid(RecNum) = MyLead

            ContList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            Contact = ContList.Item(0)

            FileClose()

            FileOpen(1, JFP & "AccountID.dat", OpenMode.Input)
            LeadID = LineInput(1)
            FileClose()
            OtherAccountRec2 = LeadID

            MyGuid = New Guid(OtherAccountRec2)

            ReDim CriteriaGuid2(RecNum)

            MyGuid = New Guid(OtherAccountRec2)
            CriteriaGuid2(RecNum) = MyGuid

            ContList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            Contact = ContList.Item(0)


            LeadList = ActApp.ActFramework.Companies.GetCompaniesByID(Nothing, CriteriaGuid2)
            Company = LeadList.Item(0)

            ' SetCompanyLink changes only the contact object in memory; nothing is stored until
            ' Update on the next line.
            Contact.SetCompanyLink(Company)

            Contact.Update()

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' UNCR: the contact version of UNAR. The record comes from TheirGUID.dat and field names are
    ''' prefixed with Contact.; the TRUE/FALSE handling and the String, Integer, Long, Decimal, date
    ''' chain are the same.
    ''' </summary>
    Public Sub UpdateNominatedContactRecord()

        Try


            Dim Contact As Act.Framework.Contacts.Contact
            Contact = ActApp.ApplicationState.CurrentContact

            Dim MyRecID As String
            MyRecID = ""
            Dim OtherAccountRec As String
            OtherAccountRec = ""

            Dim MyGuid As New Guid
            Dim CompList As ContactList
            Dim CriteriaGuid() As Guid

            Dim RecNum As Integer
            RecNum = 1

            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            MyRecID = LineInput(1)
            FileClose()

            OtherAccountRec = MyRecID
            MyGuid = New Guid(OtherAccountRec)
            ReDim CriteriaGuid(RecNum)

            MyGuid = New Guid(OtherAccountRec)
            CriteriaGuid(RecNum) = MyGuid
            CompList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            Contact = CompList.Item(0)

            FileClose()

            Dim res As String
            Dim Value As String
            Dim FieldName As String
            Dim test As Integer

            'clear variables
            FieldName = ""
            Value = ""
            test = 0

            FileOpen(1, JFP & "UpdateTheseFields.txt", OpenMode.Input)
            Do While Not EOF(1)
                Try
                    res = LineInput(1)

                    res = Replace(res, Chr(34), "")

                    test = InStr(res, "=")

                    Value = Right(res, Len(res) - test)

                    FieldName = Left(res, test - 1)

                    If UCase(Value) = "TRUE" Or UCase(Value) = "FALSE" Then

                        If UCase(Value) = "TRUE" Then

                            Contact.Fields("Contact." + FieldName) = True

                        Else

                            Contact.Fields("Contact." + FieldName) = False

                        End If

                    Else

                        Try

                            Contact.Fields("Contact." + FieldName) = Value

                        Catch ex As Exception

                            Try

                                Contact.Fields("Contact." + FieldName) = CInt(Value)

                            Catch ex2 As Exception

                                Try

                                    Contact.Fields("Contact." + FieldName) = CLng(Value)

                                Catch ex4 As Exception

                                    Try

                                        Contact.Fields("Contact." + FieldName) = CDec(Value)

                                    Catch ex5 As Exception

                                        Try

                                            Contact.Fields("Contact." + FieldName) = DateValue(Value)

                                        Catch ex6 As Exception

                                        End Try

                                    End Try

                                End Try

                            End Try

                        End Try

                    End If

                Catch ex As Exception

                End Try

            Loop

            ' Saved once after the loop, as in UNAR, so a line that failed does not block the
            ' others.
            Contact.Update()
            ActApp.RefreshLoadedViews()

        Catch ex As Exception

        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' ANAR: creates a company through the host's UI manager, records its ID, then fills it from
    ''' MiddleWareSendData.txt using the UNAR conversion rules.
    ''' </summary>
    Public Sub AddNewAccountRecord()

        Try

            ActApp.UICompanyManager.CreateCompany()

            Dim ThisAccount As Act.Framework.Companies.Company

            ' The new company is read back as the current company, so this step depends on
            ' CreateCompany leaving the new record current when it returns.
            ThisAccount = ActApp.ApplicationState.CurrentCompany

            Dim CF2 As Act.Framework.Companies.CompanyFieldDescriptor

            CF2 = ActApp.ActFramework.Companies.GetCompanyFieldDescriptor("TBL_COMPANY.NAME")

            Dim CF2Val As Object
            CF2Val = CF2.GetValue(ThisAccount)

            Dim CF3 As String
            CF3 = ThisAccount.ID.ToString()

            FileClose()
            ' The ID is written to AccountID.DAT before the fields are filled, so later account
            ' commands can find the new record even if some fields fail.
            FileOpen(1, JFP & "AccountID.DAT", OpenMode.Output)
            PrintLine(1, CF3)
            FileClose()

            Dim result As String
            Dim Value As String
            Dim FieldName As String
            Dim test As Integer

            'clear variables
            FieldName = ""
            Value = ""
            test = 0
            FileOpen(1, JFP & "MiddleWareSendData.txt", OpenMode.Input)
            Do While Not EOF(1)
                Try
                    result = LineInput(1)

                    result = Replace(result, Chr(34), "")

                    test = InStr(result, "=")

                    Value = Right(result, Len(result) - test)

                    FieldName = Left(result, test - 1)

                    If UCase(Value) = "TRUE" Or UCase(Value) = "FALSE" Then

                        If UCase(Value) = "TRUE" Then

                            ThisAccount.Fields("Company." + FieldName) = True

                        Else

                            ThisAccount.Fields("Company." + FieldName) = False

                        End If

                    Else

                        Try
                            ThisAccount.Fields("Company." + FieldName) = Value
                        Catch ex As Exception

                            Try
                                ThisAccount.Fields("Company." + FieldName) = CInt(Value)
                            Catch ex2 As Exception

                                Try
                                    ThisAccount.Fields("Company." + FieldName) = CLng(Value)
                                Catch ex4 As Exception

                                    Try
                                        ThisAccount.Fields("Company." + FieldName) = CDec(Value)
                                    Catch ex5 As Exception

                                        Try
                                            ThisAccount.Fields("Company." + FieldName) = DateValue(Value)
                                        Catch ex6 As Exception

                                        End Try

                                    End Try

                                End Try

                            End Try

                        End Try

                    End If

                Catch ex As Exception

                End Try
            Loop

            ' Saved once after the loop. A failure in Update goes to the outer Catch, and the ID
            ' already written stays in AccountID.DAT.
            ThisAccount.Update()

        Catch ex As Exception

        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' ANCR: creates a contact through the UI manager, fills it from MiddleWareSendData.txt using
    ''' the UNAR conversion rules on "Contact." fields, saves it, then writes its ID to TheirGUID.dat.
    ''' </summary>
    Public Sub AddNewContactRecord()

        Try

            ActApp.UIContactManager.CreateContact()

            Dim ThisContact As Act.Framework.Contacts.Contact

            ' Same precondition as ANAR: CreateContact must leave the new contact as the current
            ' contact.
            ThisContact = ActApp.ApplicationState.CurrentContact

            FileClose()

            Dim result As String
            Dim Value As String
            Dim FieldName As String
            Dim test As Integer

            'clear variables
            FieldName = ""
            Value = ""
            test = 0
            FileOpen(1, JFP & "MiddleWareSendData.txt", OpenMode.Input)
            Do While Not EOF(1)
                Try
                    result = LineInput(1)

                    result = Replace(result, Chr(34), "")

                    test = InStr(result, "=")

                    Value = Right(result, Len(result) - test)

                    FieldName = Left(result, test - 1)

                    If UCase(Value) = "TRUE" Or UCase(Value) = "FALSE" Then

                        If UCase(Value) = "TRUE" Then

                            ThisContact.Fields("Contact." + FieldName) = True

                        Else

                            ThisContact.Fields("Contact." + FieldName) = False

                        End If

                    Else

                        Try
                            ThisContact.Fields("Contact." + FieldName) = Value
                        Catch ex As Exception

                            Try
                                ThisContact.Fields("Contact." + FieldName) = CInt(Value)
                            Catch ex2 As Exception

                                Try
                                    ThisContact.Fields("Contact." + FieldName) = CLng(Value)
                                Catch ex4 As Exception

                                    Try
                                        ThisContact.Fields("Contact." + FieldName) = CDec(Value)
                                    Catch ex5 As Exception

                                        Try
                                            ThisContact.Fields("Contact." + FieldName) = DateValue(Value)
                                        Catch ex6 As Exception

                                        End Try

                                    End Try

                                End Try

                            End Try

                        End Try

                    End If

                Catch ex As Exception

                End Try
            Loop
            FileClose()

            ThisContact.Update()

            ' Written only after Update has succeeded. If the save throws, the Catch is reached
            ' first and TheirGUID.dat keeps its previous content.
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Output)
            PrintLine(1, ThisContact.ID.ToString)
            FileClose()

        Catch ex As Exception

        End Try
        FileClose()

    End Sub

    ''' <summary>
    ''' NOTE: adds a general note to the contact in TheirGUID.dat, taking the note text and date
    ''' from KEY=value lines in AddNote.txt.
    ''' </summary>
    Public Sub AddNoteToNominatedContact()

        Try

            FileClose()

            Dim GetLine As String
            Dim Variable As String
            Dim MyNoteDateTime As Date
            Dim TestNoteVariable As String
            Variable = ""
            TestNoteVariable = ""
            Dim MyChosenNoteType As New Act.Framework.Notes.NoteType(Act.Framework.Notes.SystemNoteType.NoteGeneral)
            Dim MyNoteRegarding As String
            Dim MyNoteDetails As String
            Dim MyNoteLen As Long
            Dim InStrPos As Integer
            Dim Test As String

            'SET INITIAL VALUES HERE
            MyNoteRegarding = "Note added using MiddleWare SDK for ACT"
            MyNoteDetails = ""
            MyNoteLen = 0
            InStrPos = 0
            Test = ""
            GetLine = ""

            Dim MyRightNow As Date
            MyRightNow = Now()

            MyNoteDateTime = Date.Now()
            MyNoteDateTime = Date.Now()

            FileOpen(1, JFP & "AddNote.txt", OpenMode.Input)
            ' Keys match in any letter case, but values keep their case. Lines without = and
            ' unknown keys are ignored, and a repeated key keeps its last value. Spaces are not
            ' trimmed, so DETAILS =x does not match DETAILS.
            Do While Not EOF(1)

                Test = LineInput(1)

                Variable = UCase(Test)

                InStrPos = InStr(Variable, "=")

                If InStrPos > 0 Then

                    Variable = Left(Variable, InStrPos - 1)

                    Test = Right(Test, Len(Test) - InStrPos)

                    Select Case Variable

                        Case "NOTEDATETIME"
                            ' CDate parses with the current culture. Text it cannot parse throws,
                            ' and the note is not created.
                            MyNoteDateTime = CDate(Test)
                            MyRightNow = MyNoteDateTime

                        Case "DETAILS"
                            MyNoteDetails = Test
                            ' Each / becomes a line break, reversing the export's flattening:
                            ' Called/Sent quote is stored as two lines.
                            MyNoteDetails = Replace(MyNoteDetails, "/", vbCrLf)

                    End Select

                End If

            Loop

            FileClose()

            'settings set up variables here-
            Dim ThisContact As Act.Framework.Contacts.Contact
            ThisContact = ActApp.ApplicationState.CurrentContact

            Dim CriteriaGuid() As Guid
            Dim MyGuid As Guid
            Dim ContactList As ContactList
            Dim RecNum As Integer
            Dim MyRecID As String
            Dim OtherAccountRec As String

            MyRecID = ""
            OtherAccountRec = ""
            RecNum = 1

            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            MyRecID = LineInput(1)
            FileClose()

            OtherAccountRec = MyRecID

            MyGuid = New Guid(OtherAccountRec)

            ReDim CriteriaGuid(RecNum)

            MyGuid = New Guid(OtherAccountRec)
            CriteriaGuid(RecNum) = MyGuid

            ContactList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            ThisContact = ContactList.Item(0)

            MyChosenNoteType = New Act.Framework.Notes.NoteType(Act.Framework.Notes.SystemNoteType.NoteGeneral)

            ' Without a NOTEDATETIME line, the note date is the moment the routine started.
            ActApp.ActFramework.Notes.CreateNote(MyChosenNoteType, MyNoteDetails, MyNoteDateTime, False, ThisContact)

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' AHNC: adds a history to the contact in TheirGUID.dat from the keys in AddHistory.txt,
    ''' attaching a file when an ATTACHMENT path is given.
    ''' </summary>
    Public Sub AddHistoryToNominatedContact()

        Try

            FileClose()

            Dim GetLine As String
            Dim Variable As String
            Dim MyHistoryDateTime As Date
            Dim TestHistoryVariable As String
            Dim MyChosenHistoryType As String
            Dim MyHistoryRegarding As String
            Dim MyHistoryDetails As String
            Dim MyHistoryLen As Long
            Dim InStrPos As Integer
            Dim Test As String
            Dim HistoryAttachmentFileName As String

            'SET INITIAL VALUES HERE
            HistoryAttachmentFileName = ""
            ' Defaults used when the file omits a key. HISTORYTYPE replaces the type name, which
            ' GetHistoryType resolves further down.
            MyChosenHistoryType = "Access"
            MyHistoryRegarding = "Added using MiddleWare SDK for ACT"
            MyHistoryDetails = ""
            MyHistoryLen = 0
            InStrPos = 0
            Test = ""
            Variable = ""
            GetLine = ""
            MyHistoryDateTime = Now()

            Dim ActionDateTime As Date
            ActionDateTime = Date.Now()

            ActionDateTime = Date.Now()

            FileOpen(1, JFP & "AddHistory.txt", OpenMode.Input)
            Do While Not EOF(1)

                Test = LineInput(1)

                Variable = UCase(Test)

                InStrPos = InStr(Variable, "=")

                If InStrPos > 0 Then

                    Variable = Left(Variable, InStrPos - 1)

                    Test = Right(Test, Len(Test) - InStrPos)

                    ' Same parsing rules as AddNote.txt. HISTDATETIME sets both the start and the
                    ' end time passed to CreateHistory, and DETAILS turns / into line breaks.
                    Select Case Variable

                        Case "ATTACHMENT"
                            HistoryAttachmentFileName = Test

                        Case "HISTORYTYPE"
                            MyChosenHistoryType = Test

                        Case "HISTDATETIME"
                            ActionDateTime = CDate(Test)
                            MyHistoryDateTime = ActionDateTime

                        Case "REGARDING"
                            MyHistoryRegarding = Test

                        Case "DETAILS"
                            MyHistoryDetails = Test
                            MyHistoryDetails = Replace(MyHistoryDetails, "/", vbCrLf)

                    End Select

                End If

            Loop

            FileClose()


            Dim ThisContact As Act.Framework.Contacts.Contact
            ThisContact = ActApp.ApplicationState.CurrentContact

            Dim CriteriaGuid() As Guid
            Dim MyGuid As Guid
            Dim ContactList As ContactList
            Dim RecNum As Integer
            Dim MyRecID As String
            Dim OtherAccountRec As String
            MyRecID = ""
            OtherAccountRec = ""
            RecNum = 1
            FileClose()

            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            MyRecID = LineInput(1)
            FileClose()

            OtherAccountRec = MyRecID
            MyGuid = New Guid(OtherAccountRec)
            ReDim CriteriaGuid(RecNum)

            MyGuid = New Guid(OtherAccountRec)
            CriteriaGuid(RecNum) = MyGuid

            ContactList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            ThisContact = ContactList.Item(0)

            Dim MyChosenType As Act.Framework.Histories.HistoryType
            MyChosenType = ActApp.ActFramework.Histories.GetHistoryType(MyChosenHistoryType)

            Dim NewHistory As Act.Framework.Histories.History

            ' Any non-empty ATTACHMENT value creates an attachment from that path, which is passed
            ' as both the name and the full path.
            If HistoryAttachmentFileName <> "" Then

                Dim FullName As String
                FullName = HistoryAttachmentFileName

                Dim MyAttachment As Act.Framework.SupplementalFiles.Attachment
                MyAttachment = ActApp.ActFramework.SupplementalFileManager.CreateAttachment(Act.Framework.SupplementalFiles.AttachmentMate.File, HistoryAttachmentFileName, FullName, False)
                NewHistory = ActApp.ActFramework.Histories.CreateHistory(ThisContact, System.Guid.Empty, MyChosenType, False, ActionDateTime, ActionDateTime, MyHistoryRegarding, MyHistoryDetails, MyAttachment)

            Else

                NewHistory = ActApp.ActFramework.Histories.CreateHistory(ThisContact, System.Guid.Empty, MyChosenType, False, ActionDateTime, ActionDateTime, MyHistoryRegarding, MyHistoryDetails, Nothing)

            End If

            ' The history is saved only here. An earlier failure, such as an unknown type name or
            ' an unparsable date, ends the routine in the Catch without creating anything.
            NewHistory.Update()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' AANC: schedules an activity for the contact in TheirGUID.dat. Type, start, length, regarding
    ''' text and alarm come from AddActivity.txt.
    ''' </summary>
    Public Sub AddActivityNominatedContact()

        Dim MyGuidInfo As String
        Dim MyChosenHistoryType As String
        Dim ActivityRegarding As String
        Dim MyActivityDetails As String
        Dim Alarm As Integer
        Dim MinutesSpan As Long
        Dim InStrPos As Integer
        Dim Test As String
        Dim Variable As String

        Try

            Dim ThisContact As Act.Framework.Contacts.Contact
            ThisContact = ActApp.ApplicationState.CurrentContact

            Dim CriteriaGuid() As Guid
            Dim MyGuid As Guid
            Dim ContactList As ContactList
            Dim RecNum As Integer
            Dim MyRecID As String
            Dim OtherAccountRec As String
            MyRecID = ""
            OtherAccountRec = ""
            RecNum = 1

            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            MyRecID = LineInput(1)
            FileClose()

            Dim ActivityAttachmentFileName As String
            ActivityAttachmentFileName = ""
            MyChosenHistoryType = ""
            MyActivityDetails = ""
            ActivityRegarding = "Added using MiddleWare SDK for ACT"
            Alarm = 0
            MinutesSpan = 0
            InStrPos = 0
            Test = ""
            Variable = ""

            'settings here ------------------------------------

            Dim MyChosenActivityType As Act.Framework.Activities.ActivityType = ActApp.ActFramework.Activities.GetActivityType("CALL")

            MyGuidInfo = ""

            'Start of Action:
            Dim ActionDateTime As Date
            Dim ActivityEndDateTime As Date
            ' Defaults: a CALL starting now and ending 15 minutes later, with the default
            ' regarding text and no alarm.
            ActionDateTime = Now()

            Dim MyRightNow As Date
            MyRightNow = Date.Now()

            'End of Action:
            ActivityEndDateTime = MyRightNow.AddMinutes(15)

            FileOpen(1, JFP & "AddActivity.txt", OpenMode.Input)
            Do While Not EOF(1)

                Test = LineInput(1)

                Variable = UCase(Test)

                InStrPos = InStr(Variable, "=")

                If InStrPos > 0 Then

                    Variable = Left(Variable, InStrPos - 1)

                    Select Case Variable

                        Case "ACTIVITYTYPE"

                            Test = Right(Test, Len(Test) - InStrPos)
                            ' Val reads a leading number, so 2 gives 2 and text without a number
                            ' gives 0. Codes 1, 2 and 3 choose CALL, MEETING and TO-DO; any other
                            ' code keeps the type already chosen. InStrPos holds the code here,
                            ' but it is recomputed for every line.
                            InStrPos = CInt(Val(Test))

                            Dim iat As Act.Framework.Activities.ActivityType() = ActApp.ActFramework.Activities.GetActivityTypes(False)
                            Select Case InStrPos

                                Case 1
                                    MyChosenActivityType = ActApp.ActFramework.Activities.GetActivityType("CALL")

                                Case 2
                                    MyChosenActivityType = ActApp.ActFramework.Activities.GetActivityType("MEETING")

                                Case 3
                                    MyChosenActivityType = ActApp.ActFramework.Activities.GetActivityType("TO-DO")

                            End Select

                        Case "START"

                            Test = Right(Test, Len(Test) - InStrPos)

                            ' START sets the start and end equal, which resets any duration set by
                            ' an earlier MINUTES line.
                            MyRightNow = CDate(Test)
                            ActionDateTime = MyRightNow
                            ActivityEndDateTime = MyRightNow

                        Case "MINUTES"

                            Test = Right(Test, Len(Test) - InStrPos)

                            MinutesSpan = CLng(Val(Test))
                            ' The end is measured from the start known at this point. START at
                            ' 10:00 followed by MINUTES=30 ends at 10:30; with the lines reversed,
                            ' START comes last and the activity ends at 10:00.
                            ActivityEndDateTime = MyRightNow.AddMinutes(MinutesSpan)

                        Case "REGARDING"

                            Test = Right(Test, Len(Test) - InStrPos)

                            ActivityRegarding = Test

                        Case "ALARM"

                            Test = Right(Test, Len(Test) - InStrPos)

                            ' Alarm lead time in minutes. A value of 0, or text without a number,
                            ' leaves the activity without an alarm.
                            Alarm = CInt(Val(Test))

                    End Select

                End If

            Loop

            FileClose()

            OtherAccountRec = MyRecID
            MyGuid = New Guid(OtherAccountRec)


            ReDim CriteriaGuid(RecNum)

            MyGuid = New Guid(OtherAccountRec)
            CriteriaGuid(RecNum) = MyGuid

            ContactList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)

            Dim NewActivity As Act.Framework.Activities.ActivityTemplate = ActApp.ActFramework.Activities.CreateActivity
            NewActivity.ActivityContacts.Add(ContactList.Item(0))

            NewActivity.Type = MyChosenActivityType
            NewActivity.StartTime = MyRightNow
            NewActivity.EndTime = ActivityEndDateTime
            NewActivity.Regarding = ActivityRegarding
            ' Only a positive value turns the alarm on; it is then given the lead time read from
            ' ALARM.
            If Alarm > 0 Then
                NewActivity.IsAlarmed = True
                NewActivity.LeadMinutes = Alarm
            End If
            NewActivity.Update()

        Catch ex As Exception


        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' GMEM: lists the members of the group in GroupID.DAT into GroupMembers.txt, one line per
    ''' contact, sorted by last name and then first name.
    ''' </summary>
    Public Sub GetMembers()

        Try

            FileClose()
            FileClose()

            Dim GroupID As String
            FileOpen(1, JFP & "GroupID.DAT", OpenMode.Input)
            GroupID = LineInput(1)
            FileClose()

            ' The output file is opened before the group lookup, so a failure leaves it empty
            ' rather than holding an older member list.
            FileOpen(1, JFP & "GroupMembers.txt", OpenMode.Output)

            Dim MyGuid As New Guid
            Dim ListOfGroups As GroupList
            Dim CriteriaGuid() As Guid
            MyGuid = New Guid(GroupID)
            ReDim CriteriaGuid(1)
            MyGuid = New Guid(GroupID)
            CriteriaGuid(1) = MyGuid
            ListOfGroups = ActApp.ActFramework.Groups.GetGroupsByID(Nothing, CriteriaGuid)

            Dim MyGroup As Act.Framework.Groups.Group
            MyGroup = ListOfGroups.Item(0)

            Dim myContacts As ContactList
            Dim q As Integer
            Dim MyContact As Act.Framework.Contacts.Contact

            Dim ScField As Act.Framework.Contacts.ContactFieldDescriptor
            ScField = ActApp.ActFramework.Contacts.GetContactFieldDescriptor("TBL_CONTACT.LASTNAME", True)

            Dim FField As Act.Framework.Contacts.ContactFieldDescriptor
            FField = ActApp.ActFramework.Contacts.GetContactFieldDescriptor("TBL_CONTACT.FIRSTNAME", True)

            Dim s As SortCriteria()
            ' Two sort keys, both ascending: last name first, with first name breaking ties.
            s = New SortCriteria(1) {New SortCriteria(ScField, System.ComponentModel.ListSortDirection.Ascending), _
                               New SortCriteria(FField, System.ComponentModel.ListSortDirection.Ascending)}


            myContacts = MyGroup.GetContacts(s)

            If myContacts IsNot Nothing Then

                Dim ResultLine4 As String
                ResultLine4 = MyGroup.Name & " has " & myContacts.Count.ToString & " contacts." + vbCrLf + vbCrLf

                For q = 0 To myContacts.Count - 1

                    MyContact = myContacts.Item(q)

                    ' Row format: Last, First, a tab, the contact ID, and a trailing tab.
                    PrintLine(1, MyContact.LastName + ", " + MyContact.FirstName + Chr(9) + MyContact.ID.ToString() + Chr(9))


                Next


            Else

            End If

        Catch ex As Exception
            FileClose()
        End Try

        FileClose()

    End Sub
    ''' <summary>
    ''' RMEM: clears the static members of the group whose ID is the first line of
    ''' RemoveGroupMembers.dat, saves the group and refreshes the views.
    ''' </summary>
    Public Sub RemoveMembersFromAGroup()

        Try

            Dim ID As String
            ID = ""
            FileClose()
            FileOpen(1, JFP & "RemoveGroupMembers.dat", OpenMode.Input)
            ' With an empty file no line is read; the Guid constructor then rejects the text, and
            ' the Catch ends the routine with the group unchanged.
            If Not EOF(1) Then
                ID = LineInput(1)
            End If
            FileClose()

            Dim MyGuid As New Guid
            Dim ListOfGroups As GroupList
            Dim CriteriaGuid() As Guid
            MyGuid = New Guid(ID)
            ReDim CriteriaGuid(1)
            MyGuid = New Guid(ID)
            CriteriaGuid(1) = MyGuid
            ListOfGroups = ActApp.ActFramework.Groups.GetGroupsByID(Nothing, CriteriaGuid)

            Dim MyGroup As Act.Framework.Groups.Group
            MyGroup = ListOfGroups.Item(0)
            MyGroup.ClearStaticContacts()
            MyGroup.Update()
            ActApp.RefreshLoadedViews()
            Application.DoEvents()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' RGFL: replaces the static members of the group in GroupID.dat with the contacts whose IDs
    ''' are listed, one per line, in GUIDList.DAT.
    ''' </summary>
    Public Sub RebuildGroupFromList()

        Try

            Dim ID As String
            ID = ""

            FileClose()
            FileOpen(1, JFP & "GroupID.dat", OpenMode.Input)
            If Not EOF(1) Then
                ID = LineInput(1)
            End If
            FileClose()

            Dim MyGuid As New Guid
            Dim ListOfGroups As GroupList
            Dim CriteriaGuid() As Guid
            MyGuid = New Guid(ID)
            ReDim CriteriaGuid(1)
            MyGuid = New Guid(ID)
            CriteriaGuid(1) = MyGuid
            ListOfGroups = ActApp.ActFramework.Groups.GetGroupsByID(Nothing, CriteriaGuid)

            Dim MyGroup As Act.Framework.Groups.Group
            MyGroup = ListOfGroups.Item(0)

            ' IDs are stored from index 1, so up to 99999 lines fit; a longer list overflows and
            ' the outer Catch leaves the group as it was.
            Dim newContactArray(99999) As String
            Dim newContactIndex As Integer
            Dim newContactGUID As String
            Dim newContactCleaned As String
            newContactIndex = 0

            newContactGUID = "" 'this is only used to clear the variable
            newContactCleaned = "" 'this is only used to clear the variable

            FileClose()

            FileOpen(1, JFP & "GUIDList.DAT", OpenMode.Input)

            Do While Not EOF(1)

                newContactGUID = LineInput(1)
                newContactIndex = newContactIndex + 1
                newContactArray(newContactIndex) = newContactGUID

            Loop

            FileClose()

            If newContactIndex > 0 Then

                Dim totalGUIDs As Integer
                totalGUIDs = newContactIndex

                Dim hGUID As String
                ' Seed value only. Each pass of the loop below overwrites it with a line from the
                ' list before any lookup is made.
                hGUID = "ef64bdb4-0be4-4b85-a627-ada37a2dffd4" 'this will be used with the new Contact GUID, so I'm passing it a value...

                Dim MyGuidNext As New Guid(hGUID)
                ' Declared with bound totalGUIDs, giving indexes 0 to totalGUIDs. The IDs fill
                ' indexes 1 to totalGUIDs, matching the one-ID layout used elsewhere.
                Dim CriteriaGuidNext(totalGUIDs) As Guid

                Dim index As Integer

                index = 0

                For index = 1 To newContactIndex

                    hGUID = newContactArray(index)

                    ' Every ID is parsed before the group is touched, so a single malformed line
                    ' throws to the outer Catch and the group keeps its old members.
                    MyGuidNext = New Guid(hGUID)
                    CriteriaGuidNext(index) = MyGuidNext

                Next

                Dim newContactProduced As Act.Framework.Contacts.ContactList

                Try

                    newContactProduced = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuidNext)

                    ' Clearing before setting leaves the group with exactly the looked-up
                    ' contacts. Update then saves the group, and the views are refreshed.
                    MyGroup.ClearStaticContacts()
                    MyGroup.SetStaticContacts(newContactProduced)

                    MyGroup.Update()
                    ActApp.RefreshLoadedViews()
                    Application.DoEvents()

                Catch ex As Exception

                End Try

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' AC2G: reads a group ID and a contact ID from the first two lines of AddGroupMember.dat and
    ''' passes the one-contact lookup result to the group's SetStaticContacts. With no Try here,
    ''' errors reach T1_Tick, which still answers DONE.
    ''' </summary>
    Public Sub AddContactToGroup()

        Dim GroupID As String
        GroupID = ""
        Dim ContactID As String
        ContactID = ""

        FileClose()
        FileOpen(1, JFP & "AddGroupMember.dat", OpenMode.Input)
        ' Both lines are read only when the file is not empty. A file with a single line makes the
        ' second LineInput fail.
        If Not EOF(1) Then
            GroupID = LineInput(1)
            ContactID = LineInput(1)
        End If
        FileClose()

        Dim MyGuid As New Guid
        Dim ListOfGroups As GroupList
        Dim CriteriaGuid() As Guid
        MyGuid = New Guid(GroupID)

        ReDim CriteriaGuid(1)

        MyGuid = New Guid(GroupID)
        CriteriaGuid(1) = MyGuid

        ListOfGroups = ActApp.ActFramework.Groups.GetGroupsByID(Nothing, CriteriaGuid)

        Dim MyGroup As Act.Framework.Groups.Group
        MyGroup = ListOfGroups.Item(0)

        Dim MyGuid2 As New Guid
        Dim ListOfContacts As ContactList
        Dim CriteriaGuid2() As Guid
        MyGuid2 = New Guid(ContactID)

        ReDim CriteriaGuid2(1)

        MyGuid2 = New Guid(ContactID)
        CriteriaGuid2(1) = MyGuid2

        ListOfContacts = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid2)

        Dim currentContact As Act.Framework.Contacts.Contact

        currentContact = ListOfContacts.Item(0)

        ' The list passed here holds the single looked-up contact. Update saves the group before
        ' the views are refreshed.
        MyGroup.SetStaticContacts(ListOfContacts)
        MyGroup.Update()
        ActApp.RefreshLoadedViews()
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' ANGN: creates a group named by the first line of NewGroupName.dat and saves it.
    ''' </summary>
    Public Sub AddNewGroupName()

        Try

            Dim newGroupName As String
            newGroupName = "NO NAME PROVIDED"

            FileClose()
            FileOpen(1, JFP & "NewGroupName.dat", OpenMode.Input)
            ' An empty file keeps the fallback name NO NAME PROVIDED.
            If Not EOF(1) Then
                newGroupName = LineInput(1)
            End If
            FileClose()

            Dim newGroup As Group

            newGroup = ActApp.ActFramework.Groups.CreateGroup()

            newGroup.Name = newGroupName
            newGroup.Update()
            ActApp.RefreshLoadedViews()
            Application.DoEvents()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' GRPS: writes every group's name and ID to Groups.dat, tab-separated, after a Name/GUID
    ''' header row.
    ''' </summary>
    Public Sub GetGroups()

        Dim Groups As GroupList
        Dim OneGroup As String
        Dim MyCounter As Long
        Dim counter2 As Long

        Try
            FileOpen(1, JFP & "Groups.dat", OpenMode.Output)

            OneGroup = "Name" + Chr(9) + "GUID" + Chr(9)

            PrintLine(1, OneGroup)

            Groups = ActApp.ActFramework.Groups.GetGroups(Nothing)

            If (Not (Groups Is Nothing)) Then

                MyCounter = Groups.Count

                counter2 = 0

                ' A 1-based counter over the 0-based list, converted to Integer for Item. When
                ' GetGroups returns Nothing, only the header is written.
                For counter2 = 1 To MyCounter

                    PrintLine(1, Groups.Item(CInt(counter2 - 1)).Name + Chr(9) + _
                                 Groups.Item(CInt(counter2 - 1)).ID.ToString + Chr(9))

                Next

            End If

        Catch ex As Exception
        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' GOCS: writes the text form of the framework's CurrentACTOLEDB value to
    ''' ACTOLEDBConnection.dat.
    ''' </summary>
    Public Sub GetOLDEDBConnectionString()
        Dim MyOLE As Object
        Dim MyOLEString As String

        Try

            MyOLE = ActApp.ActFramework.CurrentACTOLEDB
            MyOLEString = MyOLE.ToString()

            FileClose()
            FileOpen(1, JFP & "ACTOLEDBConnection.dat", OpenMode.Output)
            PrintLine(1, MyOLEString)
            FileClose()

        Catch ex As Exception
        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' CPAD: copies the LastDBFileUsed value from the current user's ACT registry key into
    ''' PadFile.txt.
    ''' </summary>
    Public Sub GetCurrentACTPadFile()

        Try

            Dim padFile As String
            padFile = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\ACT\", "LastDBFileUsed", Nothing))

            FileClose()
            FileOpen(1, JFP & "PadFile.txt", OpenMode.Output)
            PrintLine(1, padFile)
            FileClose()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' ASCC: creates a secondary contact under the current contact and fills it from the name=value
    ''' lines of MiddleWareSendData.txt.
    ''' </summary>
    Public Sub AddSecondaryContactToCurrentContact()

        Try

            Dim MyContact As Act.Framework.Contacts.Contact
            MyContact = ActApp.ApplicationState.CurrentContact

            ' The inner Try lets the views be refreshed even when creating or filling the
            ' secondary contact fails.
            Try

                Dim secondaryContact As Act.Framework.Contacts.Contact
                secondaryContact = ActApp.ActFramework.Contacts.CreateSecondaryContact(MyContact)

                FileClose()

                Dim res As String
                Dim Value As String
                Dim FieldName As String
                Dim test As Integer

                'clear variables
                FieldName = ""
                Value = ""
                test = 0
                FileOpen(1, JFP & "MiddleWareSendData.txt", OpenMode.Input)
                Do While Not EOF(1)
                    Try
                        res = LineInput(1)

                        res = Replace(res, Chr(34), "")

                        test = InStr(res, "=")

                        Value = Right(res, Len(res) - test)

                        FieldName = Left(res, test - 1)


                        ' Values are assigned as text only, with Update after every line, so each
                        ' line that succeeds is kept. A failing line is skipped silently.
                        secondaryContact.Fields("Contact." + FieldName) = Value

                        secondaryContact.Update()

                    Catch ex As Exception

                    End Try

                Loop

                FileClose()

            Catch ex As Exception
            End Try

            ActApp.RefreshLoadedViews()
            Application.DoEvents()

        Catch ex As Exception

        End Try

        FileClose()

    End Sub


    ''' <summary>
    ''' ASNC: the same as ASCC, but the parent is the contact in TheirGUID.dat.
    ''' </summary>
    Public Sub AddSecondaryContactToNominatedContact()

        Try

            Dim MyContact As Act.Framework.Contacts.Contact
            MyContact = ActApp.ApplicationState.CurrentContact

            Dim CriteriaGuid() As Guid
            Dim MyGuid As Guid
            Dim ContactList As ContactList
            Dim RecNum As Integer
            Dim MyRecID As String
            Dim OtherAccountRec As String
            MyRecID = ""
            OtherAccountRec = ""
            RecNum = 1

            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            MyRecID = LineInput(1)
            FileClose()

            OtherAccountRec = MyRecID
            MyGuid = New Guid(OtherAccountRec)
            ReDim CriteriaGuid(RecNum)

            MyGuid = New Guid(OtherAccountRec)
            CriteriaGuid(RecNum) = MyGuid

            ContactList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            MyContact = ContactList.Item(0)


            ' The parent lookup above sits outside this inner Try. If it fails, nothing is created
            ' and the refresh below is skipped.
            Try

                Dim secondaryContact As Act.Framework.Contacts.Contact
                secondaryContact = ActApp.ActFramework.Contacts.CreateSecondaryContact(MyContact)

                FileClose()

                Dim res As String
                Dim Value As String
                Dim FieldName As String
                Dim test As Integer

                'clear variables
                FieldName = ""
                Value = ""
                test = 0
                FileOpen(1, JFP & "MiddleWareSendData.txt", OpenMode.Input)
                Do While Not EOF(1)
                    Try
                        res = LineInput(1)

                        res = Replace(res, Chr(34), "")

                        test = InStr(res, "=")

                        Value = Right(res, Len(res) - test)

                        FieldName = Left(res, test - 1)


                        secondaryContact.Fields("Contact." + FieldName) = Value

                        secondaryContact.Update()

                    Catch ex As Exception

                    End Try

                Loop

                FileClose()

            Catch ex As Exception
            End Try

            ActApp.RefreshLoadedViews()
            Application.DoEvents()

        Catch ex As Exception

        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' CCLU: makes the contacts listed by ID in GUIDList.DAT, one per line, the host's current
    ''' contact list.
    ''' </summary>
    Public Sub CreateCurrentLookUp()

        Try

            Dim LookUpArray(99999) As String
            Dim LookUpIndex As Integer
            Dim LookUpRecord As String
            Dim LookUpCleaned As String
            LookUpIndex = 0

            LookUpRecord = "" 'this is only used to clear the variable
            LookUpCleaned = "" 'this is only used to clear the variable

            FileClose()

            FileOpen(1, JFP & "GUIDList.DAT", OpenMode.Input)

            Do While Not EOF(1)

                LookUpRecord = LineInput(1)
                LookUpIndex = LookUpIndex + 1
                LookUpArray(LookUpIndex) = LookUpRecord

            Loop

            FileClose()

            If LookUpIndex > 0 Then

                Dim totalGUIDs As Integer
                totalGUIDs = LookUpIndex

                Dim hGUID As String
                hGUID = "ef64bdb4-0be4-4b85-a627-ada37a2dffd4" 'this will be used with the new Contact GUID, so I'm passing it a value...

                Dim MyGuidLookup As New Guid(hGUID)
                Dim CriteriaGuidLookup(totalGUIDs) As Guid

                Dim index As Integer

                index = 0

                For index = 1 To LookUpIndex

                    hGUID = LookUpArray(index)

                    MyGuidLookup = New Guid(hGUID)
                    ' A malformed line throws here, before the list is replaced, so the current
                    ' lookup stays as it was.
                    CriteriaGuidLookup(index) = MyGuidLookup

                Next

                Dim ContactListProduced As Act.Framework.Contacts.ContactList

                Try

                    ContactListProduced = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuidLookup)

                    ' The looked-up contacts become the current list shown by the host.
                    ' SaveCurrentLookup can later write them out.
                    ActApp.ApplicationState.SetCurrentContactList(ContactListProduced, Nothing)


                Catch ex As Exception

                End Try

            End If


        Catch ex As Exception

        End Try


        FileClose()

    End Sub

    ''' <summary>
    ''' LOAD: restores a lookup saved by SaveCurrentLookup. It reads the ID column of
    ''' ShortContactList.DAT and makes those contacts the current list.
    ''' </summary>
    Public Sub LoadCurrentLookUp()

        Try

            Dim LookUpArray(99999) As String
            Dim LookUpIndex As Integer
            Dim LookUpRecord As String
            Dim LookUpGUID As Object
            Dim LookUpCleaned As String
            LookUpIndex = 0

            LookUpCleaned = "" 'this is only used to clear the variable
            LookUpRecord = "" 'this is only used to clear the variable

            FileClose()

            FileOpen(1, JFP & "ShortContactList.DAT", OpenMode.Input)

            Do While Not EOF(1)

                LookUpRecord = LineInput(1)
                LookUpGUID = Split(LookUpRecord, Chr(9))
                ' Rows are First, Last, Company and ID, each followed by a tab, so Split gives
                ' five parts, with index 3 holding the ID and the fifth part being the text after
                ' the last tab. A row with fewer than four parts throws, and the current list is
                ' not changed.
                LookUpCleaned = CStr(LookUpGUID(3))
                LookUpIndex = LookUpIndex + 1
                LookUpArray(LookUpIndex) = LookUpCleaned

            Loop

            FileClose()

            If LookUpIndex > 0 Then

                Dim totalGUIDs2 As Integer
                totalGUIDs2 = LookUpIndex

                Dim hGUID2 As String
                hGUID2 = "ef64bdb4-0be4-4b85-a627-ada37a2dffd4" 'this will be used with the new Contact GUID, so I'm passing it a value...

                Dim MyGuidLookup2 As New Guid(hGUID2)
                Dim CriteriaGuidLookup2(totalGUIDs2) As Guid
                Dim index As Integer

                index = 0

                For index = 1 To LookUpIndex

                    hGUID2 = LookUpArray(index)

                    MyGuidLookup2 = New Guid(hGUID2)
                    CriteriaGuidLookup2(index) = MyGuidLookup2

                Next

                Dim ContactListProduced2 As Act.Framework.Contacts.ContactList

                Try

                    ContactListProduced2 = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuidLookup2)

                    ActApp.ApplicationState.SetCurrentContactList(ContactListProduced2, Nothing)

                Catch ex As Exception

                End Try

            End If

        Catch ex As Exception

        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' SAVE: writes the current contact list to ShortContactList.DAT in the four-column layout that
    ''' LoadCurrentLookUp reads back.
    ''' </summary>
    Public Sub SaveCurrentLookup()

        Dim CompanyData As String
        Dim FirstNamePart As String
        Dim LastNamePart As String
        Dim FullPart As String
        Dim GuidInfo As String

        Try

            FileClose()
            FileOpen(1, JFP & "ShortContactList.DAT", OpenMode.Output)

            Dim MyContactList As ContactList
            Dim ExportIndexActual As Integer
            Dim TotalsContacts As Integer

            MyContactList = ActApp.ApplicationState.CurrentContactList
            ExportIndexActual = 0
            TotalsContacts = MyContactList.Count
            FirstNamePart = ""
            LastNamePart = ""
            CompanyData = ""
            GuidInfo = ""
            FullPart = ""

            For ExportIndexActual = 1 To TotalsContacts

                Try

                    ' Each name and company value is read in its own Try, so a failure blanks only
                    ' that column. The ID read is not guarded; a failure there ends the save with
                    ' the rows written so far.
                    FirstNamePart = MyContactList.Item(ExportIndexActual - 1).FirstName

                Catch ex As Exception

                    FirstNamePart = ""

                End Try

                Try

                    LastNamePart = MyContactList.Item(ExportIndexActual - 1).LastName


                Catch ex As Exception

                    LastNamePart = ""

                End Try

                Try

                    CompanyData = MyContactList.Item(ExportIndexActual - 1).Company

                Catch ex As Exception

                    CompanyData = ""

                End Try

                GuidInfo = MyContactList.Item(ExportIndexActual - 1).ID.ToString

                FullPart = FirstNamePart & Chr(9)

                FullPart = FullPart & LastNamePart & Chr(9)

                FullPart = FullPart & CompanyData & Chr(9)

                FullPart = FullPart & GuidInfo & Chr(9)

                PrintLine(1, FullPart)

            Next

            FileClose()

        Catch ex As Exception

        End Try

        ' Cleared after the Try, so BusySaving is reset whether or not the save succeeded.
        BusySaving = False

    End Sub

    ''' <summary>
    ''' SCNC: writes the secondary contacts of the contact in TheirGUID.dat to
    ''' ShortSecondContactList.DAT, as a fixed 16-column header followed by one row per secondary.
    ''' </summary>
    Public Sub SecondaryContactsForNominatedContact()

        Try

            Dim ThisContact As Act.Framework.Contacts.Contact

            Dim GUIDINFO As String
            Dim SCNAME As String
            Dim SCCOMPANY As String
            Dim SCPHONE As String
            Dim SCTITLE As String
            Dim SCEMAIL As String
            Dim SCMOBILE As String
            Dim SCFAX As String
            Dim SCADDRESS1 As String
            Dim SCADDRESS2 As String
            Dim SCADDRESS3 As String
            Dim SCCITY As String
            Dim SCSTATE As String
            Dim SCZIP As String
            Dim SCIDSTATUS As String
            Dim SCWEBSITE As String
            Dim SCEXTRAFIELDSA As String

            GUIDINFO = ""
            SCNAME = ""
            SCCOMPANY = ""
            SCTITLE = ""
            SCPHONE = ""
            SCFAX = ""
            SCMOBILE = ""
            SCEMAIL = ""
            SCADDRESS1 = ""
            SCADDRESS2 = ""
            SCADDRESS3 = ""
            SCCITY = ""
            SCSTATE = ""
            SCZIP = ""
            SCIDSTATUS = ""
            SCWEBSITE = ""
            SCEXTRAFIELDSA = ""

            ThisContact = ActApp.ApplicationState.CurrentContact

            Dim SecondID As String

            Dim MyRecID As String
            MyRecID = ""

            Dim GuidInfo2 As String
            GuidInfo2 = ""

            Dim MyGuid As Guid
            Dim ContactList As ContactList

            Dim RecNum As Integer

            Dim CriteriaGuid() As Guid

            RecNum = 1

            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            MyRecID = LineInput(1)
            FileClose()

            ' The header is written before the contact lookup, so a failed lookup leaves a file
            ' that holds only the header.
            FileOpen(1, JFP & "ShortSecondContactList.DAT", OpenMode.Output)

            SecondID = ""

            SecondID = SecondID & "SCGUID" & Chr(9)
            SecondID = SecondID & "NAME" & Chr(9)
            SecondID = SecondID & "COMPANY" & Chr(9)
            SecondID = SecondID & "TITLE" & Chr(9)
            SecondID = SecondID & "PHONE" & Chr(9)
            SecondID = SecondID & "FAX" & Chr(9)
            SecondID = SecondID & "MOBILE" & Chr(9)
            SecondID = SecondID & "EMAIL" & Chr(9)
            SecondID = SecondID & "ADDRESS 1" & Chr(9)
            SecondID = SecondID & "ADDRESS 2" & Chr(9)
            SecondID = SecondID & "ADDRESS 3" & Chr(9)
            SecondID = SecondID & "CITY" & Chr(9)
            SecondID = SecondID & "STATE" & Chr(9)
            SecondID = SecondID & "ZIP" & Chr(9)
            SecondID = SecondID & "ID/STATUS" & Chr(9)
            SecondID = SecondID & "WEBSITE" & Chr(9)

            PrintLine(1, SecondID)

            GuidInfo2 = MyRecID

            MyGuid = New Guid(GuidInfo2)

            ReDim CriteriaGuid(RecNum)

            MyGuid = New Guid(GuidInfo2)
            CriteriaGuid(RecNum) = MyGuid

            ContactList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)
            ThisContact = ContactList.Item(0)

            Dim ContList As ContactList
            ContList = ActApp.ActFramework.Contacts.GetSecondaryContacts(Nothing, ThisContact)

            If ContList.Count > 0 Then
                Dim counter1 As Integer
                For counter1 = 0 To ContList.Count - 1

                    GUIDINFO = ContList.Item(counter1).ID.ToString
                    SCNAME = ContList.Item(counter1).Fields("Contact.Contact")
                    SCCOMPANY = ContList.Item(counter1).Fields("Contact.Company")
                    SCTITLE = ContList.Item(counter1).Fields("Contact.Title")
                    SCPHONE = ContList.Item(counter1).Fields("Contact.Phone")
                    Try
                        ' The fax and ZIP columns each try two field names: Contact.Fax or
                        ' Contact.Zip first, then Contact.Fax Phone or Contact.ZIP Code. The other
                        ' fields have no fallback, and one that fails ends the export with the
                        ' rows written so far.
                        SCFAX = ContList.Item(counter1).Fields("Contact.Fax")
                    Catch ex1 As Exception
                        Try
                            SCFAX = ContList.Item(counter1).Fields("Contact.Fax Phone")
                        Catch ex2 As Exception
                        End Try
                    End Try
                    SCMOBILE = ContList.Item(counter1).Fields("Contact.Mobile Phone")
                    SCEMAIL = ContList.Item(counter1).Fields("Contact.E-mail")
                    SCADDRESS1 = ContList.Item(counter1).Fields("Contact.Address 1")
                    SCADDRESS2 = ContList.Item(counter1).Fields("Contact.Address 2")
                    SCADDRESS3 = ContList.Item(counter1).Fields("Contact.Address 3")
                    SCCITY = ContList.Item(counter1).Fields("Contact.City")
                    SCSTATE = ContList.Item(counter1).Fields("Contact.State")
                    Try
                        SCZIP = ContList.Item(counter1).Fields("Contact.Zip")
                    Catch ex1 As Exception
                        Try
                            SCZIP = ContList.Item(counter1).Fields("Contact.ZIP Code")
                        Catch ex3 As Exception
                        End Try
                    End Try
                    SCIDSTATUS = ContList.Item(counter1).Fields("Contact.ID/Status")
                    SCWEBSITE = ContList.Item(counter1).Fields("Contact.Web Site")

                    ' Row column order matches the header, with the ID first, and every value is
                    ' followed by a tab.
                    SCEXTRAFIELDSA = GUIDINFO & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCNAME & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCCOMPANY & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCTITLE & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCPHONE & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCFAX & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCMOBILE & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCEMAIL & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCADDRESS1 & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCADDRESS2 & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCADDRESS3 & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCCITY & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCSTATE & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCZIP & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCIDSTATUS & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCWEBSITE & Chr(9)

                    PrintLine(1, SCEXTRAFIELDSA)

                Next

            Else

            End If

        Catch ex As Exception

        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' GSCL: the same header and row layout as SCNC, written to the same file, but listing the
    ''' secondary contacts of the current contact.
    ''' </summary>
    Public Sub GetSecondaryContacts()

        Try

            Dim ThisContact As Act.Framework.Contacts.Contact

            FileClose()
            FileOpen(1, JFP & "ShortSecondContactList.DAT", OpenMode.Output)

            Dim SecondID As String
            SecondID = ""

            SecondID = SecondID & "SCGUID" & Chr(9)
            SecondID = SecondID & "NAME" & Chr(9)
            SecondID = SecondID & "COMPANY" & Chr(9)
            SecondID = SecondID & "TITLE" & Chr(9)
            SecondID = SecondID & "PHONE" & Chr(9)
            SecondID = SecondID & "FAX" & Chr(9)
            SecondID = SecondID & "MOBILE" & Chr(9)
            SecondID = SecondID & "EMAIL" & Chr(9)
            SecondID = SecondID & "ADDRESS 1" & Chr(9)
            SecondID = SecondID & "ADDRESS 2" & Chr(9)
            SecondID = SecondID & "ADDRESS 3" & Chr(9)
            SecondID = SecondID & "CITY" & Chr(9)
            SecondID = SecondID & "STATE" & Chr(9)
            SecondID = SecondID & "ZIP" & Chr(9)
            SecondID = SecondID & "ID/STATUS" & Chr(9)
            SecondID = SecondID & "WEBSITE" & Chr(9)

            PrintLine(1, SecondID)

            Dim SCEXTRAFIELDSA As String
            Dim SCNAME As String
            Dim SCCOMPANY As String
            Dim SCPHONE As String
            Dim SCTITLE As String
            Dim SCEMAIL As String
            Dim SCMOBILE As String
            Dim SCFAX As String
            Dim SCADDRESS1 As String
            Dim SCADDRESS2 As String
            Dim SCADDRESS3 As String
            Dim SCCITY As String
            Dim SCSTATE As String
            Dim SCZIP As String
            Dim SCIDSTATUS As String
            Dim SCWEBSITE As String
            Dim GUIDINFO As String

            GUIDINFO = ""
            SCNAME = ""
            SCCOMPANY = ""
            SCTITLE = ""
            SCPHONE = ""
            SCFAX = ""
            SCMOBILE = ""
            SCEMAIL = ""
            SCADDRESS1 = ""
            SCADDRESS2 = ""
            SCADDRESS3 = ""
            SCCITY = ""
            SCSTATE = ""
            SCZIP = ""
            SCIDSTATUS = ""
            SCWEBSITE = ""
            SCEXTRAFIELDSA = ""

            ThisContact = ActApp.ApplicationState.CurrentContact

            Dim ContList As ContactList
            ContList = ActApp.ActFramework.Contacts.GetSecondaryContacts(Nothing, ThisContact)

            If ContList.Count > 0 Then
                Dim counter1 As Integer
                For counter1 = 0 To ContList.Count - 1

                    GUIDINFO = ContList.Item(counter1).ID.ToString
                    SCNAME = ContList.Item(counter1).Fields("Contact.Contact")
                    SCCOMPANY = ContList.Item(counter1).Fields("Contact.Company")
                    SCTITLE = ContList.Item(counter1).Fields("Contact.Title")
                    SCPHONE = ContList.Item(counter1).Fields("Contact.Phone")
                    Try
                        SCFAX = ContList.Item(counter1).Fields("Contact.Fax")
                    Catch ex1 As Exception
                        Try
                            SCFAX = ContList.Item(counter1).Fields("Contact.Fax Phone")
                        Catch ex2 As Exception
                        End Try
                    End Try
                    SCMOBILE = ContList.Item(counter1).Fields("Contact.Mobile Phone")
                    SCEMAIL = ContList.Item(counter1).Fields("Contact.E-mail")
                    SCADDRESS1 = ContList.Item(counter1).Fields("Contact.Address 1")
                    SCADDRESS2 = ContList.Item(counter1).Fields("Contact.Address 2")
                    SCADDRESS3 = ContList.Item(counter1).Fields("Contact.Address 3")
                    SCCITY = ContList.Item(counter1).Fields("Contact.City")
                    SCSTATE = ContList.Item(counter1).Fields("Contact.State")
                    Try
                        SCZIP = ContList.Item(counter1).Fields("Contact.Zip")
                    Catch ex1 As Exception
                        Try
                            SCZIP = ContList.Item(counter1).Fields("Contact.ZIP Code")
                        Catch ex3 As Exception
                        End Try
                    End Try
                    SCIDSTATUS = ContList.Item(counter1).Fields("Contact.ID/Status")
                    SCWEBSITE = ContList.Item(counter1).Fields("Contact.Web Site")

                    SCEXTRAFIELDSA = GUIDINFO & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCNAME & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCCOMPANY & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCTITLE & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCPHONE & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCFAX & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCMOBILE & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCEMAIL & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCADDRESS1 & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCADDRESS2 & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCADDRESS3 & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCCITY & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCSTATE & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCZIP & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCIDSTATUS & Chr(9)
                    SCEXTRAFIELDSA = SCEXTRAFIELDSA & SCWEBSITE & Chr(9)

                    PrintLine(1, SCEXTRAFIELDSA)

                Next

            Else

            End If

        Catch ex As Exception
        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' EXCA: writes the current company's ID to AccountID.DAT.
    ''' </summary>
    Public Sub ExportCurrentAccountID()

        Try
            FileOpen(1, JFP & "AccountID.DAT", OpenMode.Output)
            ' The file is emptied first, so if reading the current company fails, the caller finds
            ' a blank line instead of an ID from an earlier command.
            PrintLine(1, "")
            FileClose()
        Catch ex As Exception

        End Try

        Try

            Dim Company As Act.Framework.Companies.Company
            Company = ActApp.ApplicationState.CurrentCompany

            Dim CF2 As Act.Framework.Companies.CompanyFieldDescriptor
            CF2 = ActApp.ActFramework.Companies.GetCompanyFieldDescriptor("TBL_COMPANY.NAME")
            Dim CF2Val As Object
            CF2Val = CF2.GetValue(Company)
            Dim CF3 As String
            CF3 = Company.ID.ToString()

            FileClose()
            FileOpen(1, JFP & "AccountID.DAT", OpenMode.Output)
            PrintLine(1, CF3)

            FileClose()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' ESFN: lists the display names of contact fields whose column name contains SECONDARY, in any
    ''' letter case, in SecondaryContactFields.txt.
    ''' </summary>
    Public Sub ExportSecondaryContactFieldNames()

        FileClose()
        ' Opened outside the Try, so a failure to open goes to the caller, T1_Tick, which still
        ' answers DONE.
        FileOpen(1, JFP & "SecondaryContactFields.txt", OpenMode.Output)

        Try
            Dim mytext As String
            mytext = ""

            Dim counter As Integer
            counter = 0

            ' The descriptors are handled late-bound as Object, so columnname and displayname are
            ' resolved at run time.
            Dim cfd As Object = ActApp.ActFramework.Contacts.GetContactFieldDescriptors()

            Dim fd As Object

            For Each fd In cfd

                counter = counter + 1
                mytext = fd.columnname

                If InStr(UCase(mytext), "SECONDARY") > 0 Then

                    mytext = fd.displayname

                    ' The first 10 characters of the display name are dropped. A display name
                    ' shorter than 10 characters makes Right throw, which ends the list at that
                    ' field.
                    mytext = Right(mytext, Len(mytext) - 10)

                    PrintLine(1, mytext)

                Else

                End If

            Next

        Catch ex As Exception

        End Try

        FileClose()

    End Sub

    ''' <summary>
    ''' EXAA: writes every company to FullAccountList.txt as its name, empty columns and its ID.
    ''' </summary>
    Public Sub ExportAllAccounts()

        Try

            FileClose()
            FileOpen(1, JFP & "FullAccountList.txt", OpenMode.Output)

            Dim MyCounter As Long
            Dim counter2 As Long
            Dim MyListsCompanies As CompanyList
            Dim MyAccount As Company
            Dim CompanyInfo As String
            Dim ContactInfo As String

            counter2 = 0
            MyCounter = 0

            MyListsCompanies = ActApp.ActFramework.Companies.GetCompanies(Nothing)
            MyCounter = MyListsCompanies.Count

            CompanyInfo = ""
            ' Six tabs sit between name and ID, so a company named North gives North, five empty
            ' columns, then its ID: seven columns in all, with no trailing tab.
            ContactInfo = Chr(9) + Chr(9) + Chr(9) + Chr(9) + Chr(9) + Chr(9)

            For counter2 = 1 To MyCounter

                Try
                    CompanyInfo = MyListsCompanies.Item(CInt(counter2 - 1)).Fields.Item("Company.Company")
                Catch ex As Exception
                    ' A company whose name cannot be read is still listed, under this placeholder.
                    CompanyInfo = "NO COMPANY NAME"
                End Try

                MyAccount = MyListsCompanies.Item(CInt(counter2 - 1))

                PrintLine(1, CompanyInfo + ContactInfo + MyAccount.ID.ToString)

            Next

            FileClose()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' EAFN: writes the display name of every company field to AccountFields.txt, one per line.
    ''' </summary>
    Public Sub ExportAccountFieldNames()

        Try
            FileClose()
            FileOpen(1, JFP & "AccountFields.txt", OpenMode.Output)

            Dim mytext As String
            mytext = ""

            Dim counter As Integer
            counter = 0

            Dim cfd As Object = ActApp.ActFramework.Companies.GetCompanyFieldDescriptors()

            Dim fd As Object

            For Each fd In cfd

                counter = counter + 1
                mytext = fd.columnname

                PrintLine(1, fd.displayname)

            Next

        Catch ex As Exception

        End Try

        FileClose(1)

    End Sub

    ''' <summary>
    ''' ECFN: writes contact field display names to ContactFields.txt, skipping those whose column
    ''' name contains SECONDARY, which are the ones ESFN lists.
    ''' </summary>
    Public Sub ExportContactFieldNames()

        Try

            FileClose()
            FileOpen(1, JFP & "ContactFields.txt", OpenMode.Output)

            Dim mytext As String
            mytext = ""

            Dim counter As Integer
            counter = 0

            Dim cfd As Object = ActApp.ActFramework.Contacts.GetContactFieldDescriptors()

            Dim fd As Object

            For Each fd In cfd

                counter = counter + 1
                mytext = fd.columnname

                ' InStr returns 0 when SECONDARY is absent, so only those fields are written.
                If InStr(UCase(mytext), "SECONDARY") = 0 Then

                    PrintLine(1, fd.displayname)

                End If

            Next

        Catch ex As Exception

        End Try

        FileClose(1)

    End Sub

    ''' <summary>
    ''' Exports the current contact's opportunities to CurrentOpportunities.txt and their products
    ''' to CurrentProductsOrServices.txt, with file numbers 1 and 2 open at once. The opportunity ID
    ''' is the first column of both files, so product rows can be joined to their opportunity.
    ''' </summary>
    Public Sub GetCurrentSalesOpportunityList()

        Try

            FileClose()
            FileOpen(1, JFP & "CurrentOpportunities.txt", OpenMode.Output)

            Dim TitleOne As String
            TitleOne = ""

            TitleOne = TitleOne & "OpportunityID" & Chr(9)
            TitleOne = TitleOne & "CreateDate" & Chr(9)
            TitleOne = TitleOne & "OpenDate" & Chr(9)
            TitleOne = TitleOne & "EditDate" & Chr(9)
            TitleOne = TitleOne & "DaysOpen" & Chr(9)
            TitleOne = TitleOne & "Name" & Chr(9)
            TitleOne = TitleOne & "Status" & Chr(9)
            TitleOne = TitleOne & "Reason" & Chr(9)
            TitleOne = TitleOne & "Stage" & Chr(9)
            TitleOne = TitleOne & "EstimatedCloseDate" & Chr(9)
            TitleOne = TitleOne & "ActualCloseDate" & Chr(9)
            TitleOne = TitleOne & "ProcessName" & Chr(9)
            TitleOne = TitleOne & "ProductNames" & Chr(9)
            TitleOne = TitleOne & "Amount" & Chr(9)
            TitleOne = TitleOne & "ProductTotal" & Chr(9)
            TitleOne = TitleOne & "Probability" & Chr(9)
            TitleOne = TitleOne & "WeightedTotal" & Chr(9)
            TitleOne = TitleOne & "GrossMargin" & Chr(9)
            TitleOne = TitleOne & "Associates" & Chr(9)
            TitleOne = TitleOne & "Source" & Chr(9)
            TitleOne = TitleOne & "User1" & Chr(9)
            TitleOne = TitleOne & "User2" & Chr(9)
            TitleOne = TitleOne & "User3" & Chr(9)
            TitleOne = TitleOne & "User4" & Chr(9)
            TitleOne = TitleOne & "User5" & Chr(9)
            TitleOne = TitleOne & "User6" & Chr(9)
            TitleOne = TitleOne & "User7" & Chr(9)
            TitleOne = TitleOne & "User8" & Chr(9)
            ' 29 header columns; the row built below appends its values in the same order.
            TitleOne = TitleOne & "Details" & Chr(9)

            PrintLine(1, TitleOne)

            ' The second file uses file number 2, because number 1 stays open for the opportunity
            ' rows throughout the loop.
            FileOpen(2, JFP & "CurrentProductsOrServices.txt", OpenMode.Output)

            TitleOne = "OpportunityID" & Chr(9)
            TitleOne = TitleOne & "ProductOrServiceID" & Chr(9)
            TitleOne = TitleOne & "Name" & Chr(9)
            TitleOne = TitleOne & "ItemNumber" & Chr(9)
            TitleOne = TitleOne & "Quantity" & Chr(9)
            TitleOne = TitleOne & "Cost" & Chr(9)
            TitleOne = TitleOne & "Price" & Chr(9)
            TitleOne = TitleOne & "Discount Price" & Chr(9)
            TitleOne = TitleOne & "Discount" & Chr(9)

            PrintLine(2, TitleOne)

            Try

                Dim GuidInfo2 As String
                Dim ExportResult As String
                Dim ExportField As String
                Dim ThisContact As Act.Framework.Contacts.Contact
                Dim counter1 As Integer
                Dim counter2 As Integer
                Dim CurrentOpportunities As OpportunityList
                Dim OneOpportunity As Act.Framework.Opportunities.Opportunity

                GuidInfo2 = ""
                ExportResult = ""
                ExportField = ""
                ThisContact = ActApp.ApplicationState.CurrentContact
                CurrentOpportunities = ActApp.ActFramework.Opportunities.GetOpportunities(ThisContact)

                counter2 = 0

                If CurrentOpportunities.Count > 0 Then

                    For counter1 = 0 To CurrentOpportunities.Count - 1

                        GuidInfo2 = CurrentOpportunities.Item(counter1).ID.ToString()

                        OneOpportunity = CurrentOpportunities.Item(counter1)

                        ExportResult = GuidInfo2 & Chr(9)

                        ExportField = CStr(OneOpportunity.CreateDate)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.OpenDate)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.EditDate)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.DaysOpen)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = OneOpportunity.Name
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.Status)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.Reason)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = OneOpportunity.Stage.ToString
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.EstimatedCloseDate)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.ActualCloseDate)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = OneOpportunity.Stage.Process.Name
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = OneOpportunity.ProductNames
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.Amount)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.ProductTotal)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.Probability)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.WeightedTotal)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.GrossMargin)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = OneOpportunity.Associates
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.Source)
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ExportField = CStr(OneOpportunity.OpportunityFields(Act.Framework.Opportunities.StandardOpportunityField.User1))
                        ExportResult = ExportResult & ExportField & Chr(9)

                        ' Iterates the numeric range from User2 to User8. These seven columns line
                        ' up with the header as long as those enum values are consecutive.
                        For counter2 = Act.Framework.Opportunities.StandardOpportunityField.User2 To Act.Framework.Opportunities.StandardOpportunityField.User8
                            ExportResult = ExportResult & CStr(OneOpportunity.OpportunityFields(counter2)) & Chr(9)
                        Next

                        ExportField = OneOpportunity.Details
                        ExportResult = ExportResult & ExportField & Chr(9)

                        PrintLine(1, ExportResult)

                        For Each OneProduct In OneOpportunity.GetProducts()

                            ExportResult = GuidInfo2 & Chr(9) & OneProduct.ID.ToString & Chr(9) & OneProduct.Name & Chr(9) & OneProduct.ItemNumber & Chr(9) &
                                CStr(OneProduct.Quantity) & Chr(9) & CStr(OneProduct.Cost) & Chr(9) & CStr(OneProduct.Price) & Chr(9) & CStr(OneProduct.DiscountPrice) & Chr(9) & CStr(OneProduct.Discount) & Chr(9)

                            Try
                                PrintLine(2, ExportResult)
                            Catch ex As Exception
                                ' A failed product write abandons the remaining products of this
                                ' opportunity only; the outer loop continues with the next
                                ' opportunity.
                                Exit For
                            End Try

                        Next

                    Next

                Else

                End If

                ' FileClose with no arguments closes both output files at once.
                FileClose()

            Catch ex As Exception

            End Try

        Catch ex As Exception
        End Try

        FileClose()

    End Sub
    ''' <summary>
    ''' EXCC: writes the current contact's ID to TheirGUID.dat, the file other commands read.
    ''' </summary>
    Public Sub ExportCurrentContactID()

        Try

            Dim ThisContact As Act.Framework.Contacts.Contact
            ThisContact = ActApp.ApplicationState.CurrentContact
            Dim CF1Val As Object
            Dim CF2 As Act.Framework.Contacts.ContactFieldDescriptor
            Dim CF2Val As Object
            Dim CF1 As Act.Framework.Contacts.ContactFieldDescriptor

            CF1 = ActApp.ActFramework.Contacts.GetContactFieldDescriptor("TBL_CONTACT.FULLNAME")
            CF1Val = CF1.GetValue(ThisContact)

            CF2 = ActApp.ActFramework.Contacts.GetContactFieldDescriptor("TBL_CONTACT.COMPANYNAME")
            CF2Val = CF2.GetValue(ThisContact)

            Dim CF3 As String
            CF3 = ThisContact.ID.ToString()

            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Output)
            PrintLine(1, CF3)

            FileClose()

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' APOP: shows the company named in AccountID.DAT in the host's UI and refreshes the views.
    ''' </summary>
    Public Sub PopNominatedAccount()

        Try

            Dim Company As Act.Framework.Companies.Company

            Company = ActApp.ApplicationState.CurrentCompany

            Dim MyRecID As String
            MyRecID = ""
            Dim OtherAccountRec As String
            OtherAccountRec = ""

            Dim MyGuid As New Guid
            Dim CompList As CompanyList
            Dim CriteriaGuid() As Guid

            Dim RecNum As Integer
            RecNum = 1

            FileClose()
            FileOpen(1, JFP & "AccountID.DAT", OpenMode.Input)
            MyRecID = LineInput(1)
            FileClose()

            OtherAccountRec = MyRecID
            MyGuid = New Guid(OtherAccountRec)
            ReDim CriteriaGuid(RecNum)

            MyGuid = New Guid(OtherAccountRec)
            CriteriaGuid(RecNum) = MyGuid
            CompList = ActApp.ActFramework.Companies.GetCompaniesByID(Nothing, CriteriaGuid)
            Company = CompList.Item(0)

            ' ShowCompany displays the looked-up record. The Company variable set just above is
            ' not used afterwards.
            ActApp.UICompanyManager.ShowCompany(CompList.Item(0))
            ActApp.RefreshLoadedViews()
            Application.DoEvents()

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' CPOP: shows the contact named in TheirGUID.dat in the host's UI. The variable test doubles
    ''' as the array bound and as index 1.
    ''' </summary>
    Public Sub PopNominatedContact()

        Try

            Dim res As String
            res = ""

            Dim test As Integer
            test = 0

            Dim SecondaryContactID As String
            SecondaryContactID = "ef64bdb4-0be4-4b85-a627-ada37a2dffd4"

            FileClose()
            FileOpen(1, JFP & "TheirGUID.dat", OpenMode.Input)
            res = LineInput(1)
            FileClose()

            Try

                test = 1

                SecondaryContactID = res
                Dim MyGuid As New Guid
                Dim ContList As ContactList
                Dim CriteriaGuid() As Guid

                MyGuid = New Guid(SecondaryContactID)
                ReDim CriteriaGuid(test)
                MyGuid = New Guid(SecondaryContactID)
                CriteriaGuid(test) = MyGuid
                ContList = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, CriteriaGuid)

                ' Any failure in the lookup or display is swallowed, so the caller sees DONE
                ' either way.
                ActApp.UIContactManager.ShowContact(ContList.Item(0))

                ActApp.RefreshLoadedViews()
                Application.DoEvents()

            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Posts a LOAD job to the plug-in itself: it writes LOAD into JobControl.txt so that the next
    ''' tick runs LoadCurrentLookUp.
    ''' </summary>
    Public Sub ReLoadSavedContactList()

        ' Set first, so ticks delivered during the DoEvents calls below return early and cannot
        ' read or overwrite the flag while this write is in progress.
        Working = True

        Dim RetryCount As Integer
        Dim FSBC As String
        RetryCount = 0
        FSBC = "LOAD"

        Do Until Working = False

            Try

                FileClose()

                FileOpen(1, JFP & "JobControl.txt", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)

                FilePut(1, FSBC, 1)

                FileClose()

                ' Cleared after a successful write, which lets the next tick read LOAD and
                ' dispatch it.
                Working = False

            Catch ex As Exception

                FileClose()

                Thread.Sleep(250)

                Application.DoEvents()

                RetryCount = RetryCount + 1

                ' Gives up on the seventh failed attempt, after about 7 × 250 = 1750 ms of
                ' sleeping, and shows a message. Working is cleared so polling resumes.
                If RetryCount > 6 Then

                    MsgBox("UNABLE TO LOAD PREVIOUS CURRENT LOOKUP AT THIS TIME.", MsgBoxStyle.Exclamation, "SORRY")

                    Working = False

                End If

            End Try

            FileClose()

        Loop

        FileClose()

    End Sub

    ''' <summary>
    ''' Starts ACTBrowser.exe from the job folder in a normal, focused window. Shell returns without
    ''' waiting for the program to exit.
    ''' </summary>
    Public Sub V8Browser()

        Shell(JFP & "ACTBrowser.exe", AppWinStyle.NormalFocus)

    End Sub

    Public Sub V8ScreenPopper()

        Shell(JFP & "CopyrightMessage.exe", AppWinStyle.NormalFocus)

    End Sub
    ''' <summary>
    ''' Core of the job protocol: reads the first four characters of JobControl.txt, runs the
    ''' routine that matches the code, then writes DONE back.
    ''' </summary>
    Public Sub T1_Tick(ByVal sender As Object, ByVal e As EventArgs)

        Thread.Sleep(0)

        Application.DoEvents()

        ' Working is set while a command or ReLoadSavedContactList is running. DoEvents and
        ' message boxes inside those can deliver further ticks on the same thread, and this check
        ' stops those ticks from starting a second command.
        If Working = True Then

            Exit Sub

        End If

        Dim fsbcFlag As String
        Dim FSBC As String

        fsbcFlag = "?"

        FileClose(0)

        FileOpen(1, JFP & "JobControl.txt", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)

        ' Reads four characters from the start and uppercases them, so codes match in any letter
        ' case: gmem runs GetMembers. The file must hold at least four characters; AfterLogon's
        ' DONE write ensures this for a new file.
        fsbcFlag = UCase(InputString(1, 4))

        ' All files are closed before dispatch, so each command starts with file number 1 free.
        FileClose()

        ' DONE is the idle state: nothing is dispatched, and the caller is free to write the next
        ' code.
        If fsbcFlag = "DONE" Then

            Working = False

            Exit Sub

        End If

        ' Set before dispatch so that re-entrant ticks stay out until DONE has been written back.
        Working = True

        ' A command that throws is answered DONE like any other, so Working is cleared and
        ' polling goes on.
        Try

            ' An unknown code matches no Case and still gets DONE written, so the caller is
            ' answered even for a code with no routine.
            Select Case fsbcFlag

                Case "RMEM"

                    RemoveMembersFromAGroup()

                Case "AC2G"

                    AddContactToGroup()


                Case "RGFL"

                    RebuildGroupFromList()

                Case "ANGN"

                    AddNewGroupName()

                Case "GMEM"

                    GetMembers()

                Case "GRPS"

                    GetGroups()

                Case "GOCS"

                    GetOLDEDBConnectionString()

                Case "SCNC"

                    SecondaryContactsForNominatedContact()

                Case "MYID"

                    GetMyID()

                Case "APOP"

                    PopNominatedAccount()

                Case "EXAA"

                    ExportAllAccounts()

                Case "EFCL"

                    ExportFieldsContactLookup()

                Case "EFCC"

                    ExportFieldsCurrentContact()

                Case "EFNC"

                    ExportFieldsNominatedContact()

                Case "EFNA"

                    ExportFieldsNominatedAccount()

                Case "CPAD"

                    GetCurrentACTPadFile()

                Case "ASCC"

                    AddSecondaryContactToCurrentContact()

                Case "ASNC"

                    AddSecondaryContactToNominatedContact()

                Case "UNSR"

                    UpdateNominatedSecondaryContactRecord()

                Case "UNAR"

                    UpdateNominatedAccountRecord()

                Case "LC2A"

                    LinkContact2Account()

                Case "SLCA"

                    StaticLinkContact2Account()

                Case "UNCR"

                    UpdateNominatedContactRecord()

                Case "EAFN"

                    ExportAccountFieldNames()

                Case "ESFN"

                    ExportSecondaryContactFieldNames()

                Case "ECFN"

                    ExportContactFieldNames()

                Case "NOTE"

                    AddNoteToNominatedContact()

                Case "EXCA"

                    ExportCurrentAccountID()

                Case "AHNC"

                    AddHistoryToNominatedContact()

                Case "AANC"

                    AddActivityNominatedContact()

                Case "GSCL"

                    GetSecondaryContacts()

                Case "EXCC"

                    ExportCurrentContactID()

                Case "CCLU"

                    CreateCurrentLookUp()

                Case "LOAD"

                    LoadCurrentLookUp()

                Case "SAVE"

                    SaveCurrentLookup()

                Case "CPOP"

                    PopNominatedContact()

                Case "ANCR"

                    AddNewContactRecord()

                Case "ANAR"

                    AddNewAccountRecord()

            End Select

        Catch ex As Exception

        End Try

        ' DONE is four characters, the same length as every code, so it fully overwrites the code
        ' that was read.
        FSBC = "DONE"

        ' Retries every 250 ms until DONE is written, with no limit. Working stays True meanwhile,
        ' so re-entrant ticks do nothing until the write succeeds.
        Do Until Working = False

            Try

                FileClose()

                FileOpen(1, JFP & "JobControl.txt", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)

                FilePut(1, FSBC, 1)

                FileClose()

                Working = False

            Catch ex As Exception

                FileClose()

                Thread.Sleep(250)

                Application.DoEvents()

            End Try

            FileClose()

        Loop

    End Sub

    '--- END ROUTINES -----------------------------------------------------------------------------------------------------------------


End Class
