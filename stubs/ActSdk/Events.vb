' Stand-in for the CRM host's SDK (not the host itself): notes, histories, activities, attachments
' and opportunities, kept in the stand-in's database file.
Imports System.Globalization
Imports Act.Framework.Contacts

Namespace Act.Framework.Notes

    Public Enum SystemNoteType
        NoteGeneral
    End Enum

    Public Class NoteType
        Friend ReadOnly Kind As SystemNoteType

        Public Sub New(ByVal kind As SystemNoteType)
            Me.Kind = kind
        End Sub
    End Class

    Public Class NoteManager
        Private ReadOnly Framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        ''' <summary>Adds the note to the contact and saves the database.</summary>
        Public Sub CreateNote(ByVal type As NoteType, ByVal text As String, ByVal noteDate As Date, ByVal isPrivate As Boolean, ByVal contact As Contact)
            Framework.Database.Doc.Root.Add(New XElement("note", New XAttribute("contact", contact.ID), New XAttribute("type", type.Kind),
                New XAttribute("date", noteDate.ToString("s", CultureInfo.InvariantCulture)), New XAttribute("private", isPrivate), text))
            Framework.Database.Save()
        End Sub
    End Class

End Namespace

Namespace Act.Framework.SupplementalFiles

    Public Enum AttachmentMate
        File
    End Enum

    Public Class Attachment
        Friend ReadOnly Path As String

        Friend Sub New(ByVal path As String)
            Me.Path = path
        End Sub
    End Class

    Public Class SupplementalFileManager
        ''' <summary>
        ''' The mate, name and copy arguments are ignored here, and no file is copied: the
        ''' attachment only keeps the given path, whereas the SDK's manager copies the file into the
        ''' database's attachment store when copy is True.
        ''' </summary>
        Public Function CreateAttachment(ByVal mate As AttachmentMate, ByVal name As String, ByVal path As String, ByVal copy As Boolean) As Attachment
            Return New Attachment(path)
        End Function
    End Class

End Namespace

Namespace Act.Framework.Histories

    Public Class HistoryType
        Friend ReadOnly Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A history record, kept by Update.</summary>
    Public Class History
        Private ReadOnly Framework As ActFramework
        Private ReadOnly Record As XElement

        Friend Sub New(ByVal framework As ActFramework, ByVal record As XElement)
            Me.Framework = framework
            Me.Record = record
        End Sub

        Public Sub Update()
            Framework.Database.Doc.Root.Add(Record)
            Framework.Database.Save()
        End Sub
    End Class

    Public Class HistoryManager
        Private ReadOnly Framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        ''' <summary>A history type of the database by name; an unknown name throws.</summary>
        Public Function GetHistoryType(ByVal name As String) As HistoryType
            If Not Framework.Database.Records("historytype").Any(Function(t) t.@name = name) Then Throw New ArgumentException("No such history type: " & name)
            Return New HistoryType(name)
        End Function

        Public Function CreateHistory(ByVal contact As Contact, ByVal group As Guid, ByVal type As HistoryType, ByVal isPrivate As Boolean, ByVal startTime As Date, ByVal endTime As Date,
                                      ByVal regarding As String, ByVal details As String, ByVal attachment As SupplementalFiles.Attachment) As History
            Dim record As New XElement("history", New XAttribute("contact", contact.ID), New XAttribute("type", type.Name),
                New XAttribute("start", startTime.ToString("s", CultureInfo.InvariantCulture)), New XAttribute("end", endTime.ToString("s", CultureInfo.InvariantCulture)),
                New XAttribute("regarding", regarding), details)
            If attachment IsNot Nothing Then record.Add(New XAttribute("attachment", attachment.Path))
            Return New History(Framework, record)
        End Function
    End Class

End Namespace

Namespace Act.Framework.Activities

    Public Class ActivityType
        Friend ReadOnly Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A new activity, filled by its caller and kept by Update.</summary>
    Public Class ActivityTemplate
        Private ReadOnly Framework As ActFramework
        Public ReadOnly Property ActivityContacts As New List(Of Contact)
        Public Property Type As ActivityType
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property Regarding As String
        Public Property IsAlarmed As Boolean
        Public Property LeadMinutes As Integer

        Friend Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        Public Sub Update()
            Framework.Database.Doc.Root.Add(New XElement("activity", New XAttribute("type", Type.Name),
                New XAttribute("start", StartTime.ToString("s", CultureInfo.InvariantCulture)), New XAttribute("end", EndTime.ToString("s", CultureInfo.InvariantCulture)),
                New XAttribute("regarding", Regarding), New XAttribute("alarm", IsAlarmed), New XAttribute("lead", LeadMinutes),
                ActivityContacts.Select(Function(c) New XElement("member", New XAttribute("id", c.ID)))))
            Framework.Database.Save()
        End Sub
    End Class

    Public Class ActivityManager
        Private ReadOnly Framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        ''' <summary>An activity type of the database by name; an unknown name throws.</summary>
        Public Function GetActivityType(ByVal name As String) As ActivityType
            If Not Framework.Database.Records("activitytype").Any(Function(t) t.@name = name) Then Throw New ArgumentException("No such activity type: " & name)
            Return New ActivityType(name)
        End Function

        ''' <summary>
        ''' includeHidden is ignored, so every activity type of the file is returned, hidden or not,
        ''' unlike the SDK, which leaves hidden types out when it is False.
        ''' </summary>
        Public Function GetActivityTypes(ByVal includeHidden As Boolean) As ActivityType()
            Return Framework.Database.Records("activitytype").Select(Function(t) New ActivityType(t.@name)).ToArray()
        End Function

        Public Function CreateActivity() As ActivityTemplate
            Return New ActivityTemplate(Framework)
        End Function
    End Class

End Namespace
