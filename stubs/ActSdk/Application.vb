' Stand-in for the CRM host's SDK (not the host itself): the application a plug-in is handed, with
' what is current, the command registry and the menu bars. It shows no window.
Imports Act.Framework
Imports Act.Framework.Companies
Imports Act.Framework.Contacts

Namespace Act

    Public Delegate Sub CommandHandler()

    Public Enum RegisterType
        Menu
    End Enum

End Namespace

Namespace Act.UI

    Public Interface IPlugin
        Sub OnLoad(ByVal App As ActApplication)
        Sub OnUnLoad()
    End Interface

    ''' <summary>The host over one database file. Logon and Logoff raise the events a plug-in hears.</summary>
    Public Class ActApplication
        Public Event AfterLogon As EventHandler
        Public Event BeforeLogoff As EventHandler
        Public ReadOnly Property ActFramework As ActFramework
        Public ReadOnly Property ApplicationState As ApplicationState
        Public ReadOnly Property UICompanyManager As UICompanyManager
        Public ReadOnly Property UIContactManager As UIContactManager
        Public ReadOnly Property Explorer As New Explorer
        Friend ReadOnly Commands As New Dictionary(Of String, CommandHandler)

        Public Sub New(ByVal databaseFile As String)
            ActFramework = New ActFramework(databaseFile)
            ApplicationState = New ApplicationState(ActFramework)
            UICompanyManager = New UICompanyManager(ActFramework, ApplicationState)
            UIContactManager = New UIContactManager(ActFramework, ApplicationState)
        End Sub

        Public Sub Logon()
            RaiseEvent AfterLogon(Me, EventArgs.Empty)
        End Sub

        Public Sub Logoff()
            RaiseEvent BeforeLogoff(Me, EventArgs.Empty)
        End Sub

        Public Sub RegisterCommand(ByVal urn As String, ByVal handler As CommandHandler, ByVal type As RegisterType)
            Commands(urn) = handler
        End Sub

        Public Sub RevokeCommand(ByVal urn As String)
            Commands.Remove(urn)
        End Sub

        ''' <summary>The stand-in draws no views, so there is nothing to refresh.</summary>
        Public Sub RefreshLoadedViews()
        End Sub
    End Class

    ''' <summary>What is current: at logon the user's own contact, its company and all primary contacts.</summary>
    Public Class ApplicationState
        Public Property CurrentCompany As Company
        Public Property CurrentContact As Contact
        Public ReadOnly Property CurrentContactList As ContactList

        Friend Sub New(ByVal framework As ActFramework)
            CurrentContact = framework.Contacts.GetMyRecord()
            CurrentCompany = framework.Companies.GetCompaniesByID(Nothing, {CurrentContact.CompanyID}).FirstOrDefault()
            CurrentContactList = framework.Contacts.Wrap(framework.Database.Records("contact").Where(Function(e) e.@parent Is Nothing))
        End Sub

        Public Sub SetCurrentContactList(ByVal list As ContactList, ByVal sort As Object)
            _CurrentContactList = list
        End Sub
    End Class

    Public Class UICompanyManager
        Private ReadOnly Framework As ActFramework
        Private ReadOnly State As ApplicationState

        Friend Sub New(ByVal framework As ActFramework, ByVal state As ApplicationState)
            Me.Framework = framework
            Me.State = state
        End Sub

        ''' <summary>Makes a new, unsaved company current.</summary>
        Public Sub CreateCompany()
            State.CurrentCompany = New Company(Framework, Nothing)
        End Sub

        Public Sub ShowCompany(ByVal company As Company)
            State.CurrentCompany = company
        End Sub
    End Class

    Public Class UIContactManager
        Private ReadOnly Framework As ActFramework
        Private ReadOnly State As ApplicationState

        Friend Sub New(ByVal framework As ActFramework, ByVal state As ApplicationState)
            Me.Framework = framework
            Me.State = state
        End Sub

        ''' <summary>Makes a new, unsaved contact current.</summary>
        Public Sub CreateContact()
            State.CurrentContact = New Contact(Framework, Nothing)
        End Sub

        Public Sub ShowContact(ByVal contact As Contact)
            State.CurrentContact = contact
        End Sub
    End Class

    Public Class Explorer
        Public ReadOnly Property CommandBarCollection As New Core.CommandBarCollection
    End Class

End Namespace

Namespace Act.UI.Core

    ''' <summary>The command bars by name; a bar is made when first asked for.</summary>
    Public Class CommandBarCollection
        Private ReadOnly Bars As New Dictionary(Of String, CommandBar)

        Default Public ReadOnly Property Item(ByVal name As String) As CommandBar
            Get
                If Not Bars.ContainsKey(name) Then Bars(name) = New CommandBar(name)
                Return Bars(name)
            End Get
        End Property
    End Class

    ''' <summary>A bar is the root of its menu tree; the root's URN is the bar's name.</summary>
    Public Class CommandBar
        Public ReadOnly Property ControlCollection As ControlCollection

        Friend Sub New(ByVal name As String)
            ControlCollection = New ControlCollection(New CommandBarControl(name, name))
        End Sub
    End Class

    Public Class ControlCollection
        Private ReadOnly Root As CommandBarControl

        Friend Sub New(ByVal root As CommandBarControl)
            Me.Root = root
        End Sub

        ''' <summary>The control with this URN at any depth, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal urn As String) As CommandBarControl
            Get
                Return Root.Find(urn)
            End Get
        End Property
    End Class

    Public Class CommandBarControl
        Public Enum ItemDisplayStyle
            ImageAndText
        End Enum

        Public Property DisplayStyle As ItemDisplayStyle
        Friend ReadOnly Text As String
        Friend ReadOnly Urn As String
        Private ReadOnly SubItems As New List(Of CommandBarControl)

        Friend Sub New(ByVal text As String, ByVal urn As String)
            Me.Text = text
            Me.Urn = urn
        End Sub

        Public Sub AddSubItem(ByVal item As CommandBarControl)
            SubItems.Add(item)
        End Sub

        Public Sub RemoveSubItem(ByVal item As CommandBarControl)
            SubItems.Remove(item)
        End Sub

        Friend Function Find(ByVal wanted As String) As CommandBarControl
            If Urn = wanted Then Return Me
            Return SubItems.Select(Function(s) s.Find(wanted)).FirstOrDefault(Function(s) s IsNot Nothing)
        End Function
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl

        ''' <summary>
        ''' This stub keeps only the text and URN and drops the tooltip, image, shortcut and tag, so
        ''' a button shows no icon or tip here, unlike a real toolbar control, which displays them.
        ''' </summary>
        Public Sub New(ByVal text As String, ByVal toolTip As String, ByVal image As Object, ByVal urn As String, ByVal shortcut As Object, ByVal tag As Object)
            MyBase.New(text, urn)
        End Sub
    End Class

End Namespace
