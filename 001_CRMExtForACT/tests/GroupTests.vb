Imports Xunit

''' <summary>
''' Checks the group commands. Membership is judged from the member elements saved in the group's
''' record in the database file, so a change only counts once it is written.
''' </summary>
Public Class GroupTests

    ''' <summary>
    ''' Returns the member IDs in their stored order, read fresh from the file each time.
    ''' </summary>
    Private Shared Function Members(ByVal h As Host, ByVal group As String) As String()
        Return h.Saved(group).Elements("member").Select(Function(m) m.@id).ToArray()
    End Function

    <Fact>
    Public Sub RMEM_EmptiesTheGroup()
        Host.Run(Sub(h)
                     h.Command("RMEM", "RemoveGroupMembers.dat", Host.Customers)
                     Assert.Empty(Members(h, Host.Customers))
                 End Sub)
    End Sub

    ''' <summary>
    ''' Suppliers starts with no members. The first call, whose contact ID is not a GUID, still ends
    ''' DONE but adds nothing, so Alice ends up as the only member.
    ''' </summary>
    <Fact>
    Public Sub AC2G_AddsTheContact()
        Host.Run(Sub(h)
                     h.Command("AC2G", "AddGroupMember.dat", Host.Suppliers & "|not-an-id")
                     h.Command("AC2G", "AddGroupMember.dat", Host.Suppliers & "|" & Host.Alice)
                     Assert.Equal({Host.Alice}, Members(h, Host.Suppliers))
                 End Sub)
    End Sub

    <Fact>
    Public Sub RGFL_ReplacesTheMembersWithTheList()
        Host.Run(Sub(h)
                     h.Command("RGFL", "GroupID.dat", Host.Customers, "GUIDList.DAT", Host.Alice & "|" & Host.Cara)
                     Assert.Equal({Host.Alice, Host.Cara}, Members(h, Host.Customers))
                 End Sub)
    End Sub

    ''' <summary>
    ''' Customers holds Bob, Dan and Cara. One bad ID in the list stops the whole replacement, so
    ''' the old members stay, not just the valid half of the list.
    ''' </summary>
    <Fact>
    Public Sub RGFL_WithOneMalformedID_LeavesTheGroupAsItWas()
        Host.Run(Sub(h)
                     h.Command("RGFL", "GroupID.dat", Host.Customers, "GUIDList.DAT", Host.Alice & "|not-an-id")
                     Assert.Equal({Host.Bob, Host.Dan, Host.Cara}, Members(h, Host.Customers))
                 End Sub)
    End Sub

    <Fact>
    Public Sub ANGN_CreatesTheNamedGroup()
        Host.Run(Sub(h)
                     h.Command("ANGN", "NewGroupName.dat", "Prospects")
                     Assert.Single(h.Records("group"), Function(g) g.@name = "Prospects")
                 End Sub)
    End Sub

    ''' <summary>
    ''' The rows are sorted by last name and then first name: the two Adams come before Carter, and
    ''' Cara before Dan. There is no header line.
    ''' </summary>
    <Fact>
    Public Sub GMEM_ListsMembersByLastThenFirstName()
        Host.Run(Sub(h)
                     h.Command("GMEM", "GroupID.DAT", Host.Customers)
                     Assert.Equal({"Adams, Cara" & vbTab & Host.Cara & vbTab, "Adams, Dan" & vbTab & Host.Dan & vbTab, "Carter, Bob" & vbTab & Host.Bob & vbTab}, h.Output("GroupMembers.txt"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' GRPS writes a Name and GUID header, then one line for each group.
    ''' </summary>
    <Fact>
    Public Sub GRPS_ListsEveryGroupUnderAHeader()
        Host.Run(Sub(h)
                     h.Command("GRPS")
                     Assert.Equal({"Name" & vbTab & "GUID" & vbTab, "Customers" & vbTab & Host.Customers & vbTab, "Suppliers" & vbTab & Host.Suppliers & vbTab}, h.Output("Groups.dat"))
                 End Sub)
    End Sub
End Class
