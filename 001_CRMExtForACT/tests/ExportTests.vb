Imports Xunit

''' <summary>
''' Checks the commands that export records or field names as tab-separated text into the job
''' folder. Each cell, including the last, is followed by a tab, and a field list is given one name
''' per line. Rows are matched as whole lines, so any change to column order or separators shows up
''' here.
''' </summary>
Public Class ExportTests
    ''' <summary>
    ''' GUID asks for the record's ID. Nope names no field, so it keeps its header cell but gives an
    ''' empty data cell.
    ''' </summary>
    Private Const Fields = "GUID|Contact|Phone|Nope"

    ''' <summary>
    ''' Lakeside's name and ID are separated by six tabs, putting the ID in the seventh column with
    ''' the columns between empty.
    ''' </summary>
    <Fact>
    Public Sub EXAA_ListsEveryCompanyWithItsIDInTheSeventhColumn()
        Host.Run(Sub(h)
                     h.Command("EXAA")
                     Assert.Equal("Lakeside Foods" & New String(vbTab(0), 6) & Host.Lakeside, h.Output("FullAccountList.txt")(1))
                 End Sub)
    End Sub

    ''' <summary>
    ''' The five lines are the header plus the lookup's contacts, Alice first. Her empty Nope cell
    ''' shows as two tabs in a row at the end.
    ''' </summary>
    <Fact>
    Public Sub EFCL_ExportsTheListedFieldsOfEveryContactInTheLookup()
        Host.Run(Sub(h)
                     h.Command("EFCL", "ExportTheseContactFields.txt", Fields)
                     Dim lines = h.Output("ContactExport.txt")
                     Assert.Equal(5, lines.Length)
                     Assert.Equal("GUID" & vbTab & "Contact" & vbTab & "Phone" & vbTab & "Nope" & vbTab, lines(0))
                     Assert.Equal(Host.Alice & vbTab & "Alice Moss" & vbTab & "0161 555 0101" & vbTab & vbTab, lines(1))
                 End Sub)
    End Sub

    ''' <summary>
    ''' The first call has no field list in the folder yet and must still end DONE. The second
    ''' exports Alice, the current contact after logon.
    ''' </summary>
    <Fact>
    Public Sub EFCC_ExportsTheCurrentContact()
        Host.Run(Sub(h)
                     h.Command("EFCC")
                     h.Command("EFCC", "ExportTheseContactFields.txt", Fields)
                     Assert.Equal(Host.Alice & vbTab & "Alice Moss" & vbTab & "0161 555 0101" & vbTab & vbTab, h.Output("ContactExport.txt")(1))
                 End Sub)
    End Sub

    <Fact>
    Public Sub EFNC_ExportsTheNominatedContact()
        Host.Run(Sub(h)
                     h.Command("EFNC", "ExportTheseContactFields.txt", "Contact|E-mail", "TheirGUID.dat", Host.Bob)
                     Assert.Equal("Bob Carter" & vbTab & "bob@lakeside.example" & vbTab, h.Output("ContactExport.txt")(1))
                 End Sub)
    End Sub

    ''' <summary>
    ''' The lower-case guid still gives the ID, while the header keeps the spelling given.
    ''' </summary>
    <Fact>
    Public Sub EFNA_ExportsTheNominatedCompany()
        Host.Run(Sub(h)
                     h.Command("EFNA", "ExportTheseAccountFields.txt", "Company|City|guid", "AccountID.DAT", Host.Lakeside)
                     Assert.Equal({"Company" & vbTab & "City" & vbTab & "guid" & vbTab, "Lakeside Foods" & vbTab & "Leeds" & vbTab & Host.Lakeside & vbTab}, h.Output("AccountExport.txt"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub EAFN_ListsTheCompanyFieldNames()
        Host.Run(Sub(h)
                     h.Command("EAFN")
                     Assert.Equal({"Company", "Phone", "City", "Employees", "Founded", "Active"}, h.Output("AccountFields.txt"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' ESFN lists the secondary fields without their "Secondary " prefix. ECFN lists the other 20
    ''' contact fields, and a prefixed name must not appear among them.
    ''' </summary>
    <Fact>
    Public Sub ESFN_ListsSecondaryFieldsWithoutTheirPrefix_AndECFN_TheRest()
        Host.Run(Sub(h)
                     h.Command("ESFN")
                     h.Command("ECFN")
                     Assert.Equal({"Phone", "E-mail"}, h.Output("SecondaryContactFields.txt"))
                     Assert.Equal(20, h.Output("ContactFields.txt").Length)
                     Assert.DoesNotContain("Secondary Phone", h.Output("ContactFields.txt"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' This export is called directly on the plug-in rather than through a code. Cells are looked
    ''' up by header name, so only the header's order ties each value to its column.
    ''' </summary>
    <Fact>
    Public Sub GetCurrentSalesOpportunityList_WritesRowsInHeaderOrderAndTheirProducts()
        Host.Run(Sub(h)
                     h.Plugin.GetCurrentSalesOpportunityList()
                     Dim lines = h.Output("CurrentOpportunities.txt")
                     Dim header = lines(0).Split(vbTab(0)), row = lines(1).Split(vbTab(0))
                     Assert.Equal(header.Length, row.Length)
                     Dim cell = Function(name As String) row(Array.IndexOf(header, name))
                     Assert.Equal({"Spanners 2027", "280", "140", "100", "Harbour Tools Ltd", "Referral", "North", "Key account", "Annual order"},
                                  {"Name", "Amount", "WeightedTotal", "GrossMargin", "Associates", "Source", "User1", "User2", "Details"}.Select(cell))
                     ' Three lines are written: a header and two product rows. Each product row
                     ' starts with its opportunity's first cell, which ties it to the opportunity
                     ' row.
                     Dim products = h.Output("CurrentProductsOrServices.txt")
                     Assert.Equal(3, products.Length)
                     Assert.Equal(row(0) & vbTab & "f0000000-0000-0000-0000-000000000001" & vbTab & "Spanner set" & vbTab & "SP-10" & vbTab & "10" & vbTab & "12" & vbTab & "20" & vbTab & "18" & vbTab & "10" & vbTab, products(1))
                 End Sub)
    End Sub
End Class
