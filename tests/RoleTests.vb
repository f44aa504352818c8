Imports CoServer
Imports RALNETEC.DataAccess
Imports Xunit

''' <summary>
''' Exercises Role against a live database, with each test building its own organisation and
''' uniquely named roles so runs do not collide.
''' </summary>
Public Class RoleTests
    ''' <summary>Creates a role through the class and answers it with its RoleID set.</summary>
    Private Function NewRole(ByVal piOrgId As Integer, ByVal psName As String) As Role
        ' Fixed dates keep the row fully populated, so a later read has no null date column to
        ' convert.
        Dim lRole As New Role With {.RoleName = psName, .ConsoleName = "Main", .Remarks = "", .OrgID = piOrgId, .DefaultPage = "home.aspx",
                                    .CreatedOn = New Date(2026, 1, 5), .ModifiedOn = New Date(2026, 1, 5)}
        ' CreateRole is expected to fill RoleID; a VErr of Nothing is how success is signalled.
        lRole.CreateRole()
        Assert.Null(lRole.VErr)
        Return lRole
    End Function

    <Fact>
    Sub RoleIsCreatedFoundUpdatedAndDeleted()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lsName As String = Unique("Clerk")
        Dim liId As Integer = NewRole(liOrgId, lsName).RoleID
        Assert.True(liId > 0)
        Dim lRole As New Role
        Assert.Equal(liId, lRole.GetRoleIDByName(lsName))
        ' An unknown name answers 0 rather than failing, and the apostrophe checks that the name
        ' is quoted correctly in the lookup.
        Assert.Equal(0, lRole.GetRoleIDByName(Unique("O'Neil")))
        lRole = lRole.GetRoleByID(liId)
        Assert.Equal(lsName, lRole.RoleName)
        Assert.Equal("home.aspx", lRole.DefaultPage)
        lRole.Remarks = "Front desk"
        lRole.UpdateRole()
        Assert.Null(lRole.VErr)
        ' Reading through a fresh Role proves the remark reached the table, not just the object in
        ' memory.
        Assert.Equal("Front desk", CType(New Role().GetRoleByID(liId), Role).Remarks)
        lRole.DeleteRole()
        Assert.Null(lRole.VErr)
        ' A deleted role reads back as Nothing.
        Assert.Null(New Role().GetRoleByID(liId))
    End Sub

    <Fact>
    Sub ConsolesAreSavedWithTheRoleAndReadBackUnderTheirParents()
        Dim lRole As New Role With {.RoleName = Unique("Officer"), .OrgID = NewOrganisation(), .ConsoleName = "Main", .Remarks = "", .DefaultPage = ""}
        ' The last argument links a console to its parent's index, so 1.1 and 1.2 hang under 1.
        ' The top entry's final number, 3, comes back as Privilege.
        lRole.AddConsole("Masters", "1", "", "Masters", "m.png", "All masters", 1, 3)
        lRole.AddConsole("Religion", "1.1", "religion.aspx", "Religion", "", "", 2, 1, "1")
        lRole.AddConsole("Scale", "1.2", "scale.aspx", "Scale", "", "", 3, 1, "1")
        lRole.CreateRole()
        Assert.Null(lRole.VErr)
        Dim ldt As DataTable = lRole.GetConsoleInfo(CStr(lRole.RoleID))
        Assert.Equal({"Masters", "Religion", "Scale"}, ldt.AsEnumerable().Select(Function(r) CStr(r("ItemName"))).ToArray())
        Dim liTop As Integer = CInt(ldt.Rows(0)("ConsoleId"))
        ' The top console has parent 0, and both children carry the top's generated ConsoleId.
        Assert.Equal({0, liTop, liTop}, ldt.AsEnumerable().Select(Function(r) CInt(r("ParentId"))).ToArray())
        ' Count1 counts the children, here Religion and Scale.
        Assert.Equal(2, CInt(ldt.Rows(0)("Count1")))
        Assert.Equal("scale.aspx", CStr(ldt.Rows(2)("URL")))
        Assert.Equal(3, CInt(ldt.Rows(0)("Privilege")))
        ' Religion is row 1 whether ConsoleIndex sorts up or down, since 1.1 lies between 1 and
        ' 1.2.
        Assert.Equal("Religion", CStr(lRole.GetConsoleInfo(CStr(lRole.RoleID), "ConsoleIndex", False).Rows(1)("ItemName")))
        ' An update writes the consoles added since and replaces the stored ones.
        Dim lUpdate As Role = New Role().GetRoleByID(lRole.RoleID)
        lUpdate.AddConsole("Reports", "2", "reports.aspx", "Reports", "", "", 1, 1)
        lUpdate.UpdateRole()
        Assert.Null(lUpdate.VErr)
        ' Only Reports remains, so UpdateRole replaces the stored consoles rather than appending
        ' to them.
        Assert.Equal({"Reports"}, lRole.GetConsoleInfo(CStr(lRole.RoleID)).AsEnumerable().Select(Function(r) CStr(r("ItemName"))).ToArray())
        ' A role id carrying SQL text must raise rather than widen the filter.
        Assert.ThrowsAny(Of Exception)(Function() lRole.GetConsoleInfo(lRole.RoleID & ") OR (1=1"))
        lUpdate.DeleteRole()
        Assert.Null(lUpdate.VErr)
        ' Deleting the role also leaves no consoles for it.
        Assert.Equal(0, lRole.GetConsoleInfo(CStr(lRole.RoleID)).Rows.Count)
    End Sub

    <Fact>
    Sub DuplicateNameMissingOrganisationMissingOfficeAndAPersonsRoleGiveTheirCodes()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lsName As String = Unique("Cashier")
        NewRole(liOrgId, lsName)
        ' Expected codes are 5 for a name matching an existing one in upper case, 3 for an
        ' organisation that does not exist, and 2 for an office that does not exist.
        For Each lBad In {New With {.Name = UCase(lsName), .Org = liOrgId, .Office = 0, .Err = 5L},
                          New With {.Name = Unique("R"), .Org = liOrgId + 100000, .Office = 0, .Err = 3L},
                          New With {.Name = Unique("R"), .Org = liOrgId, .Office = 999999, .Err = 2L}}
            Dim lRole As New Role With {.RoleName = lBad.Name, .OrgID = lBad.Org, .CreatedOfficeId = lBad.Office}
            lRole.CreateRole()
            Assert.Equal(lBad.Err, lRole.VErr.Code)
        Next
        Dim lOther As Role = NewRole(liOrgId, Unique("Typist"))
        lOther.RoleName = lsName
        lOther.UpdateRole()
        Assert.Equal(5L, lOther.VErr.Code)
        Assert.Equal("Name already exist", lOther.VErr.Description)
        ' A Person row pointing at the role makes the delete refuse with code 14.
        NewPerson(Unique("typist"), "pw", ", RoleID", ", " & lOther.RoleID)
        lOther.DeleteRole()
        Assert.Equal(14L, lOther.VErr.Code)
    End Sub

    <Fact>
    Sub AFaultyRowAConsoleThatCannotBeSavedAndAnUnreachableDatabaseAreReported()
        Dim lRole As Role = NewRole(NewOrganisation(), Unique("Gone"))
        ' A null CreatedOn makes reading the row throw.
        clsDataAccessFunctions.UpdateData("UPDATE Role SET CreatedOn = NULL WHERE RoleID = " & lRole.RoleID)
        Assert.ThrowsAny(Of Exception)(Function() lRole.GetRoleByID(lRole.RoleID))
        lRole.DeleteRole()
        ' Updating the deleted role with a console is reported as code 1.
        lRole.AddConsole("Masters", "1", "", "Masters", "", "", 1, 1)
        lRole.UpdateRole()
        Assert.Equal(1L, lRole.VErr.Code)
        Dim lsSource As String = Environment.GetEnvironmentVariable("DataSource")
        ' Port=1 makes the connection fail. Finally restores the variable so later tests, which
        ' run one at a time, reach the database again.
        Environment.SetEnvironmentVariable("DataSource", lsSource & ";Port=1")
        Try
            Dim lOffline As New Role
            lOffline.UpdateRole()
            Assert.Equal(1L, lOffline.VErr.Code)
        Finally
            Environment.SetEnvironmentVariable("DataSource", lsSource)
        End Try
    End Sub

    <Fact>
    Sub ListFiltersByIdAndNameAndRefusesABadSort()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lsTag As String = Unique("R")
        Dim liA As Integer = NewRole(liOrgId, "A" & lsTag).RoleID
        Dim liBB As Integer = NewRole(liOrgId, "B" & lsTag).RoleID
        Dim lRole As New Role
        Dim Ids = Function(ldt As DataTable) ldt.AsEnumerable().Select(Function(r) CInt(r("RoleID"))).ToArray()
        ' Sorting on RoleName with False puts B before A.
        Assert.Equal({liBB, liA}, Ids(lRole.GetRoles(liOrgId, liA & "," & liBB, , "RoleName", False)))
        Assert.Equal({liBB}, Ids(lRole.GetRoles(liOrgId, , "B" & lsTag)))
        ' Ids from another organisation match nothing, so the list is scoped to the organisation.
        Assert.Empty(Ids(lRole.GetRoles(NewOrganisation(), liA & "," & liBB)))
        ' SQL text in the sort or the id list must throw.
        Assert.ThrowsAny(Of Exception)(Function() lRole.GetRoles(liOrgId, , , "RoleName; DELETE FROM Role"))
        Assert.ThrowsAny(Of Exception)(Function() lRole.GetRoles(liOrgId, "1) OR (1=1"))
        ' Both roles still exist after the rejected calls.
        Assert.Equal(2, lRole.GetRoles(liOrgId, liA & "," & liBB).Rows.Count)
    End Sub
End Class
