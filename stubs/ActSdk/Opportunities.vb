' Stand-in for the CRM host's SDK (not the host itself): opportunities and their products, read
' from the stand-in's database file; totals are worked out from the products.
Imports System.Globalization
Imports Act.Framework.Contacts

Namespace Act.Framework.Opportunities

    Public Enum StandardOpportunityField
        User1
        User2
        User3
        User4
        User5
        User6
        User7
        User8
    End Enum

    Public Class OpportunityProcess
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class OpportunityStage
        Public ReadOnly Property Name As String
        Public ReadOnly Property Process As OpportunityProcess

        Friend Sub New(ByVal name As String, ByVal process As String)
            Me.Name = name
            Me.Process = New OpportunityProcess(process)
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>One product or service of an opportunity; Discount is a percentage off Price.</summary>
    Public Class Product
        Private ReadOnly Record As XElement

        Friend Sub New(ByVal record As XElement)
            Me.Record = record
        End Sub

        Private Function Number(ByVal name As String) As Decimal
            Return Decimal.Parse(Record.Attribute(name).Value, CultureInfo.InvariantCulture)
        End Function

        Public ReadOnly Property ID As Guid
            Get
                Return New Guid(Record.@id)
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Record.@name
            End Get
        End Property
        Public ReadOnly Property ItemNumber As String
            Get
                Return Record.@item
            End Get
        End Property
        Public ReadOnly Property Quantity As Decimal
            Get
                Return Number("quantity")
            End Get
        End Property
        Public ReadOnly Property Cost As Decimal
            Get
                Return Number("cost")
            End Get
        End Property
        Public ReadOnly Property Price As Decimal
            Get
                Return Number("price")
            End Get
        End Property
        Public ReadOnly Property Discount As Decimal
            Get
                Return Number("discount")
            End Get
        End Property
        Public ReadOnly Property DiscountPrice As Decimal
            Get
                Return Price * (100 - Discount) / 100
            End Get
        End Property
    End Class

    Public Class Opportunity
        Private ReadOnly Record As XElement

        Friend Sub New(ByVal record As XElement)
            Me.Record = record
        End Sub

        Private Function Text(ByVal name As String) As String
            Return If(Record.Attribute(name)?.Value, "")
        End Function

        ''' <summary>The date, or Nothing where none is set.</summary>
        Private Function DateOf(ByVal name As String) As Object
            If Text(name) = "" Then Return Nothing
            Return Date.Parse(Text(name), CultureInfo.InvariantCulture)
        End Function

        Public ReadOnly Property ID As Guid
            Get
                Return New Guid(Record.@id)
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Text("name")
            End Get
        End Property
        Public ReadOnly Property Status As String
            Get
                Return Text("status")
            End Get
        End Property
        Public ReadOnly Property Reason As String
            Get
                Return Text("reason")
            End Get
        End Property
        Public ReadOnly Property Source As String
            Get
                Return Text("source")
            End Get
        End Property
        Public ReadOnly Property Associates As String
            Get
                Return Text("associates")
            End Get
        End Property
        Public ReadOnly Property Details As String
            Get
                Return Text("details")
            End Get
        End Property
        Public ReadOnly Property Stage As OpportunityStage
            Get
                Return New OpportunityStage(Text("stage"), Text("process"))
            End Get
        End Property
        Public ReadOnly Property CreateDate As Object
            Get
                Return DateOf("created")
            End Get
        End Property
        Public ReadOnly Property OpenDate As Object
            Get
                Return DateOf("opened")
            End Get
        End Property
        Public ReadOnly Property EditDate As Object
            Get
                Return DateOf("edited")
            End Get
        End Property
        Public ReadOnly Property EstimatedCloseDate As Object
            Get
                Return DateOf("estimatedclose")
            End Get
        End Property
        Public ReadOnly Property ActualCloseDate As Object
            Get
                Return DateOf("actualclose")
            End Get
        End Property

        ''' <summary>Days from opening to the actual close, or to today while it is open.</summary>
        Public ReadOnly Property DaysOpen As Integer
            Get
                Return (If(ActualCloseDate Is Nothing, Date.Today, CDate(ActualCloseDate)) - CDate(OpenDate)).Days
            End Get
        End Property

        Public ReadOnly Property Probability As Integer
            Get
                Return CInt(Text("probability"))
            End Get
        End Property

        Public ReadOnly Property OpportunityFields(ByVal field As StandardOpportunityField) As String
            Get
                Return Text("user" & (field + 1))
            End Get
        End Property

        Public Function GetProducts() As List(Of Product)
            Return Record.Elements("product").Select(Function(p) New Product(p)).ToList()
        End Function

        Public ReadOnly Property ProductNames As String
            Get
                Return String.Join(", ", GetProducts().Select(Function(p) p.Name))
            End Get
        End Property

        Public ReadOnly Property ProductTotal As Decimal
            Get
                Return GetProducts().Sum(Function(p) p.Quantity * p.DiscountPrice)
            End Get
        End Property

        ''' <summary>The amount the opportunity is worth: its products' total.</summary>
        Public ReadOnly Property Amount As Decimal
            Get
                Return ProductTotal
            End Get
        End Property

        Public ReadOnly Property WeightedTotal As Decimal
            Get
                Return ProductTotal * Probability / 100
            End Get
        End Property

        Public ReadOnly Property GrossMargin As Decimal
            Get
                Return ProductTotal - GetProducts().Sum(Function(p) p.Quantity * p.Cost)
            End Get
        End Property
    End Class

    Public Class OpportunityList
        Inherits List(Of Opportunity)
    End Class

    Public Class OpportunityManager
        Private ReadOnly Framework As ActFramework

        Friend Sub New(ByVal framework As ActFramework)
            Me.Framework = framework
        End Sub

        ''' <summary>The opportunities of the given contact.</summary>
        Public Function GetOpportunities(ByVal contact As Contact) As OpportunityList
            Dim list As New OpportunityList
            list.AddRange(Framework.Database.Records("opportunity").Where(Function(e) e.@contact = contact.ID.ToString()).Select(Function(e) New Opportunity(e)))
            Return list
        End Function
    End Class

End Namespace
