' Stand-in for the CRM host's SDK (not the host itself): one database kept in a plain XML file,
' opened by the stand-in application and written back after every save.
Imports System.Globalization
Imports System.IO
Imports Microsoft.Win32

Namespace Act.Framework.Database

    ''' <summary>The open database file. Save writes the whole document back to it.</summary>
    Public Class ActDatabase
        ''' <summary>
        ''' This stub never raises BeforeDatabaseLock, unlike the SDK's database, which raises it
        ''' before it locks the database.
        ''' </summary>
        Public Event BeforeDatabaseLock(ByVal sender As Object, ByVal LockInfo As DatabaseLockInformation)
        Friend ReadOnly Path As String
        Friend ReadOnly Doc As XDocument

        Friend Sub New(ByVal file As String)
            Path = System.IO.Path.GetFullPath(file)
            Doc = XDocument.Load(Path)
            Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\ACT", "LastDBFileUsed", Path)
        End Sub

        Friend Sub Save()
            Doc.Save(Path)
        End Sub

        Friend Function Records(ByVal kind As String) As IEnumerable(Of XElement)
            Return Doc.Root.Elements(kind)
        End Function

        Friend Function Find(ByVal kind As String, ByVal id As Guid) As XElement
            Return Records(kind).FirstOrDefault(Function(e) New Guid(e.@id) = id)
        End Function

        ''' <summary>The records of the listed IDs, in order; an ID that matches none is skipped.</summary>
        Friend Function ByIDs(ByVal kind As String, ByVal ids() As Guid) As IEnumerable(Of XElement)
            Return ids.Select(Function(id) Find(kind, id)).Where(Function(e) e IsNot Nothing)
        End Function
    End Class

    Public Class DatabaseLockInformation
    End Class

End Namespace

Namespace Act.Framework

    ''' <summary>The framework over one database: its managers and its connection text.</summary>
    Public Class ActFramework
        Public ReadOnly Property Database As Database.ActDatabase
        Public ReadOnly Property Companies As Companies.CompanyManager
        Public ReadOnly Property Contacts As Contacts.ContactManager
        Public ReadOnly Property Groups As Groups.GroupManager
        Public ReadOnly Property Notes As Notes.NoteManager
        Public ReadOnly Property Histories As Histories.HistoryManager
        Public ReadOnly Property Activities As Activities.ActivityManager
        Public ReadOnly Property Opportunities As Opportunities.OpportunityManager
        Public ReadOnly Property SupplementalFileManager As SupplementalFiles.SupplementalFileManager
        Friend ReadOnly Descriptors As New List(Of FieldDescriptor)

        Public Sub New(ByVal file As String)
            Database = New Database.ActDatabase(file)
            For Each f In Database.Records("field")
                Descriptors.Add(If(f.@entity = "Company", CType(New Companies.CompanyFieldDescriptor(f), FieldDescriptor), New Contacts.ContactFieldDescriptor(f)))
            Next
            Companies = New Companies.CompanyManager(Me)
            Contacts = New Contacts.ContactManager(Me)
            Groups = New Groups.GroupManager(Me)
            Notes = New Notes.NoteManager(Me)
            Histories = New Histories.HistoryManager(Me)
            Activities = New Activities.ActivityManager(Me)
            Opportunities = New Opportunities.OpportunityManager(Me)
            SupplementalFileManager = New SupplementalFiles.SupplementalFileManager()
        End Sub

        Public ReadOnly Property CurrentACTOLEDB As Object
            Get
                Return "Data Source=" & Database.Path
            End Get
        End Property

        ''' <summary>A field by "Entity.Display name" (any case); an unknown name throws.</summary>
        Friend Function Descriptor(ByVal entity As String, ByVal name As String) As FieldDescriptor
            Dim d = Descriptors.FirstOrDefault(Function(x) String.Equals(entity, x.Entity, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(entity & "." & x.DisplayName, name, StringComparison.OrdinalIgnoreCase))
            If d Is Nothing Then Throw New ArgumentException("No such field: " & name)
            Return d
        End Function

        Friend Function ByColumn(ByVal column As String) As FieldDescriptor
            Dim d = Descriptors.FirstOrDefault(Function(x) String.Equals(x.ColumnName, column, StringComparison.OrdinalIgnoreCase))
            If d Is Nothing Then Throw New ArgumentException("No such column: " & column)
            Return d
        End Function
    End Class

    ''' <summary>
    ''' One field of the schema. Its type decides what it takes: Number takes numbers, Date a date,
    ''' YesNo a Boolean, Text anything; any other value throws.
    ''' </summary>
    Public Class FieldDescriptor
        Public ReadOnly Property Entity As String
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property ColumnName As String
        Public ReadOnly Property FieldType As String

        Friend Sub New(ByVal f As XElement)
            Entity = f.@entity
            DisplayName = f.@name
            ColumnName = f.@column
            FieldType = f.@type
        End Sub

        Private Function Cell(ByVal record As MutableEntities.MutableEntity) As XElement
            Return record.Work.Elements("v").FirstOrDefault(Function(v) v.@n = DisplayName)
        End Function

        Public Function GetValue(ByVal record As MutableEntities.MutableEntity) As Object
            Dim v = Cell(record)
            If v Is Nothing OrElse v.Value = "" Then Return ""
            Select Case FieldType
                Case "Number" : Return Decimal.Parse(v.Value, CultureInfo.InvariantCulture)
                Case "Date" : Return Date.Parse(v.Value, CultureInfo.InvariantCulture)
                Case "YesNo" : Return Boolean.Parse(v.Value)
            End Select
            Return v.Value
        End Function

        Friend Sub SetValue(ByVal record As MutableEntities.MutableEntity, ByVal value As Object)
            Dim text As String
            Select Case FieldType
                Case "Number"
                    If Not (TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Decimal OrElse TypeOf value Is Double) Then Throw New InvalidCastException(DisplayName & " takes a number")
                    text = Convert.ToDecimal(value).ToString(CultureInfo.InvariantCulture)
                Case "Date"
                    If Not TypeOf value Is Date Then Throw New InvalidCastException(DisplayName & " takes a date")
                    text = CDate(value).ToString("s", CultureInfo.InvariantCulture)
                Case "YesNo"
                    If Not TypeOf value Is Boolean Then Throw New InvalidCastException(DisplayName & " takes yes or no")
                    text = value.ToString()
                Case Else
                    text = Convert.ToString(value, CultureInfo.InvariantCulture)
            End Select
            Dim v = Cell(record)
            If v Is Nothing Then record.Work.Add(New XElement("v", New XAttribute("n", DisplayName), text)) Else v.Value = text
        End Sub
    End Class

    ''' <summary>Fields("Contact.Phone") reads and writes a record's field by its display name.</summary>
    Public Class FieldCollection
        Private ReadOnly Owner As MutableEntities.MutableEntity

        Friend Sub New(ByVal owner As MutableEntities.MutableEntity)
            Me.Owner = owner
        End Sub

        Default Public Property Item(ByVal name As String) As Object
            Get
                Return Owner.Framework.Descriptor(Owner.Work.Name.LocalName, name).GetValue(Owner)
            End Get
            Set(ByVal value As Object)
                Owner.Framework.Descriptor(Owner.Work.Name.LocalName, name).SetValue(Owner, value)
            End Set
        End Property
    End Class

End Namespace

Namespace Act.Framework.MutableEntities

    ''' <summary>
    ''' A record: changes go to a working copy and are kept only by Update, which writes the copy
    ''' into the database and saves the file. A new record has no saved copy until then.
    ''' </summary>
    Public MustInherit Class MutableEntity
        Friend ReadOnly Framework As ActFramework
        Friend Saved As XElement
        Friend ReadOnly Work As XElement

        Friend Sub New(ByVal framework As ActFramework, ByVal kind As String, ByVal saved As XElement)
            Me.Framework = framework
            Me.Saved = saved
            Work = If(saved Is Nothing, New XElement(kind, New XAttribute("id", Guid.NewGuid())), New XElement(saved))
        End Sub

        Public ReadOnly Property ID As Guid
            Get
                Return New Guid(Work.@id)
            End Get
        End Property

        Public ReadOnly Property Fields As FieldCollection
            Get
                Return New FieldCollection(Me)
            End Get
        End Property

        Public Sub Update()
            If Saved Is Nothing Then
                Saved = New XElement(Work)
                Framework.Database.Doc.Root.Add(Saved)
            Else
                Saved.ReplaceAll(Work.Attributes(), Work.Nodes())
            End If
            Framework.Database.Save()
        End Sub

        ''' <summary>Adds the listed contacts to the static members, once each.</summary>
        Friend Sub AddMembers(ByVal list As Contacts.ContactList)
            For Each c In list
                If Not Members.Contains(c.ID) Then Work.Add(New XElement("member", New XAttribute("id", c.ID)))
            Next
        End Sub

        Friend ReadOnly Property Members As List(Of Guid)
            Get
                Return Work.Elements("member").Select(Function(m) New Guid(m.@id)).ToList()
            End Get
        End Property
    End Class

End Namespace
