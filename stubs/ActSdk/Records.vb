' Stand-in for the CRM host's SDK (not the host itself): companies, contacts and groups, kept in
' the stand-in's database file.
Imports Act.Framework.MutableEntities

Namespace Act.Framework.Companies

    Public Class Company
        Inherits MutableEntity

        Friend Sub New(ByVal framework As ActFramework, ByVal saved As XElement)
            MyBase.New(framework, "company", saved)
        End Sub

        Public Sub SetStaticContacts(ByVal list As Contacts.ContactList)
            AddMembers(list)
        End Sub
    End Class

    Public Class CompanyList
        Inherits List(Of Company)
    End Class

    Public Class CompanyFieldDescriptor
        Inherits FieldDescriptor

        Friend Sub New(ByVal f As XElement)
            MyBase.New(f)
        End Sub
    End Class

    Public Class CompanyManager
        Private ReadOnly Framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        Private Function Wrap(ByVal records As IEnumerable(Of XElement)) As CompanyList
            Dim list As New CompanyList
            list.AddRange(records.Select(Function(e) New Company(Framework, e)))
            Return list
        End Function

        ''' <summary>
        ''' The sort argument is ignored, so the companies come back in the order of the IDs given,
        ''' not sorted as the SDK sorts them.
        ''' </summary>
        Public Function GetCompaniesByID(ByVal sort As Object, ByVal ids() As Guid) As CompanyList
            Return Wrap(Framework.Database.ByIDs("company", ids))
        End Function

        Public Function GetCompanies(ByVal sort As Object) As CompanyList
            Return Wrap(Framework.Database.Records("company"))
        End Function

        Public Function GetCompanyFieldDescriptor(ByVal column As String) As CompanyFieldDescriptor
            Return CType(Framework.ByColumn(column), CompanyFieldDescriptor)
        End Function

        Public Function GetCompanyFieldDescriptors() As CompanyFieldDescriptor()
            Return Framework.Descriptors.OfType(Of CompanyFieldDescriptor)().ToArray()
        End Function
    End Class

End Namespace

Namespace Act.Framework.Contacts

    ''' <summary>A contact; a secondary contact names its primary in the attribute parent.</summary>
    Public Class Contact
        Inherits MutableEntity

        Friend Sub New(ByVal framework As ActFramework, ByVal saved As XElement)
            MyBase.New(framework, "contact", saved)
        End Sub

        Private Function Column(ByVal name As String) As String
            Return CStr(Framework.ByColumn(name).GetValue(Me))
        End Function

        Public ReadOnly Property FullName As String
            Get
                Return Column("TBL_CONTACT.FULLNAME")
            End Get
        End Property

        Public ReadOnly Property FirstName As String
            Get
                Return Column("TBL_CONTACT.FIRSTNAME")
            End Get
        End Property

        Public ReadOnly Property LastName As String
            Get
                Return Column("TBL_CONTACT.LASTNAME")
            End Get
        End Property

        Public ReadOnly Property Company As String
            Get
                Return Column("TBL_CONTACT.COMPANYNAME")
            End Get
        End Property

        Public ReadOnly Property CompanyID As Guid
            Get
                Return If(Work.@company Is Nothing, Guid.Empty, New Guid(Work.@company))
            End Get
        End Property

        ''' <summary>Links the contact to the company and takes its name into the Company field.</summary>
        Public Sub SetCompanyLink(ByVal company As Companies.Company)
            Work.SetAttributeValue("company", company.ID)
            Framework.ByColumn("TBL_CONTACT.COMPANYNAME").SetValue(Me, Framework.ByColumn("TBL_COMPANY.NAME").GetValue(company))
        End Sub
    End Class

    Public Class ContactList
        Inherits List(Of Contact)
    End Class

    Public Class ContactFieldDescriptor
        Inherits FieldDescriptor

        Friend Sub New(ByVal f As XElement)
            MyBase.New(f)
        End Sub
    End Class

    Public Class ContactManager
        Private ReadOnly Framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        Friend Function Wrap(ByVal records As IEnumerable(Of XElement)) As ContactList
            Dim list As New ContactList
            list.AddRange(records.Select(Function(e) New Contact(Framework, e)))
            Return list
        End Function

        ''' <summary>
        ''' The sort argument is ignored here and in GetSecondaryContacts, so the order is that of
        ''' the IDs or of the file, not the SDK's sorted order.
        ''' </summary>
        Public Function GetContactsByID(ByVal sort As Object, ByVal ids() As Guid) As ContactList
            Return Wrap(Framework.Database.ByIDs("contact", ids))
        End Function

        Public Function GetSecondaryContacts(ByVal sort As Object, ByVal contact As Contact) As ContactList
            Return Wrap(Framework.Database.Records("contact").Where(Function(e) e.@parent = contact.ID.ToString()))
        End Function

        ''' <summary>A new secondary contact of the given one, kept once it is updated.</summary>
        Public Function CreateSecondaryContact(ByVal contact As Contact) As Contact
            Dim secondary As New Contact(Framework, Nothing)
            secondary.Work.SetAttributeValue("parent", contact.ID)
            Return secondary
        End Function

        ''' <summary>The logged-on user's own contact, named by the database's attribute me.</summary>
        Public Function GetMyRecord() As Contact
            Return New Contact(Framework, Framework.Database.Find("contact", New Guid(Framework.Database.Doc.Root.@me)))
        End Function

        ''' <summary>
        ''' withSecurity is ignored, so the descriptor is returned whatever the user's field access,
        ''' unlike the SDK, which applies field security when it is True.
        ''' </summary>
        Public Function GetContactFieldDescriptor(ByVal column As String, Optional ByVal withSecurity As Boolean = False) As ContactFieldDescriptor
            Return CType(Framework.ByColumn(column), ContactFieldDescriptor)
        End Function

        Public Function GetContactFieldDescriptors() As ContactFieldDescriptor()
            Return Framework.Descriptors.OfType(Of ContactFieldDescriptor)().ToArray()
        End Function
    End Class

End Namespace

Namespace Act.Framework.Groups

    Public Class Group
        Inherits MutableEntity

        Friend Sub New(ByVal framework As ActFramework, ByVal saved As XElement)
            MyBase.New(framework, "group", saved)
        End Sub

        Public Property Name As String
            Get
                Return Work.@name
            End Get
            Set(ByVal value As String)
                Work.@name = value
            End Set
        End Property

        ''' <summary>The static members, ordered by the criteria in turn.</summary>
        Public Function GetContacts(ByVal criteria() As Act.Shared.Collections.SortCriteria) As Contacts.ContactList
            Dim found = Framework.Contacts.GetContactsByID(Nothing, Members.ToArray())
            Dim sorted As IOrderedEnumerable(Of Contacts.Contact) = Nothing
            For Each c In criteria
                Dim key As Func(Of Contacts.Contact, String) = Function(x) CStr(c.Field.GetValue(x))
                Dim down = c.Direction = System.ComponentModel.ListSortDirection.Descending
                If sorted Is Nothing Then
                    sorted = If(down, found.OrderByDescending(key, StringComparer.CurrentCultureIgnoreCase), found.OrderBy(key, StringComparer.CurrentCultureIgnoreCase))
                Else
                    sorted = If(down, sorted.ThenByDescending(key, StringComparer.CurrentCultureIgnoreCase), sorted.ThenBy(key, StringComparer.CurrentCultureIgnoreCase))
                End If
            Next
            If sorted Is Nothing Then Return found
            Dim list As New Contacts.ContactList
            list.AddRange(sorted)
            Return list
        End Function

        Public Sub ClearStaticContacts()
            Work.Elements("member").Remove()
        End Sub

        Public Sub SetStaticContacts(ByVal list As Contacts.ContactList)
            AddMembers(list)
        End Sub
    End Class

    Public Class GroupList
        Inherits List(Of Group)
    End Class

    Public Class GroupManager
        Private ReadOnly Framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        Private Function Wrap(ByVal records As IEnumerable(Of XElement)) As GroupList
            Dim list As New GroupList
            list.AddRange(records.Select(Function(e) New Group(Framework, e)))
            Return list
        End Function

        ''' <summary>
        ''' The sort argument is ignored here and in GetGroups, so groups come back in ID or file
        ''' order rather than sorted as in the SDK.
        ''' </summary>
        Public Function GetGroupsByID(ByVal sort As Object, ByVal ids() As Guid) As GroupList
            Return Wrap(Framework.Database.ByIDs("group", ids))
        End Function

        Public Function GetGroups(ByVal sort As Object) As GroupList
            Return Wrap(Framework.Database.Records("group"))
        End Function

        Public Function CreateGroup() As Group
            Return New Group(Framework, Nothing)
        End Function
    End Class

End Namespace

Namespace Act.Shared.Collections

    Public Class SortCriteria
        Friend ReadOnly Field As Act.Framework.FieldDescriptor
        Friend ReadOnly Direction As System.ComponentModel.ListSortDirection

        Public Sub New(ByVal field As Act.Framework.FieldDescriptor, ByVal direction As System.ComponentModel.ListSortDirection)
            Me.Field = field
            Me.Direction = direction
        End Sub
    End Class

End Namespace
