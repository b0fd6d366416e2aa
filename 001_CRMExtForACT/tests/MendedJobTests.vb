Imports Xunit

Public Class MendedJobTests

    <Fact>
    Public Sub UNSR_UpdatesASecondaryOfTheNominatedContact()
        Host.Run(Sub(h)
                     h.Command("UNSR", "TheirGUID.dat", Host.Bob, "SecondaryContactID.dat", Host.BethSecondary, "UpdateTheseFields.txt", "Phone=0113 555 0999")
                     Assert.Equal("0113 555 0999", h.Value(Host.BethSecondary, "Phone"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub ANCR_CreatesAndSavesTheContact()
        Host.Run(Sub(h)
                     h.Command("ANCR", "MiddleWareSendData.txt", "Contact=Eve Stone|Credit Limit=300")
                     Dim id = h.Output("TheirGUID.dat")(0)
                     Assert.Equal({"Eve Stone", "300"}, {h.Value(id, "Contact"), h.Value(id, "Credit Limit")})
                 End Sub)
    End Sub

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
                     Dim products = h.Output("CurrentProductsOrServices.txt")
                     Assert.Equal(3, products.Length)
                     Assert.Equal(row(0) & vbTab & "f0000000-0000-0000-0000-000000000001" & vbTab & "Spanner set" & vbTab & "SP-10" & vbTab & "10" & vbTab & "12" & vbTab & "20" & vbTab & "18" & vbTab & "10" & vbTab, products(1))
                 End Sub)
    End Sub

    <Fact>
    Public Sub AANC_WithoutStart_StartsNowAndEndsMinutesLater()
        Host.Run(Sub(h)
                     Dim before = Date.Now.AddSeconds(-1)
                     h.Command("AANC", "TheirGUID.dat", Host.Bob, "AddActivity.txt", "ACTIVITYTYPE=2|MINUTES=30|REGARDING=Call back today")
                     Dim a = h.Records("activity").Single(), start = Date.Parse(a.@start)
                     Assert.InRange(start, before, Date.Now)
                     Assert.Equal(start.AddMinutes(30), Date.Parse(a.@end))
                 End Sub)
    End Sub
End Class
