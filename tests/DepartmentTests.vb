Imports CoServer
Imports RALNETEC.DataAccess
Imports Xunit

Public Class DepartmentTests
    ''' <summary>Creates a department through the class and answers its DeptID.</summary>
    Private Function NewDepartment(ByVal piOrgId As Integer, ByVal psName As String, Optional ByVal piParentId As Integer = 0, Optional ByVal pbtType As Byte = 1,
                                   Optional ByVal psCode As String = Nothing, Optional ByVal pbtStatus As Byte = 1, Optional ByVal piHeadId As Integer = 0) As Integer
        ' Short name and code are built from the name: a name N gives short name NS and code NC
        ' unless a code is passed. The duplicate tests below rely on these suffixes.
        Dim lDept As New Department With {.OrgID = piOrgId, .DepartmentName = psName, .DepartmentShortName = psName & "S", .DepartmentCode = If(psCode, psName & "C"),
                                          .DepartmentType = pbtType, .ParentID = piParentId, .Status = pbtStatus, .DepartmentHeadID = piHeadId, .DepartmentHead = "Head"}
        lDept.CreateDepartment()
        Assert.Null(lDept.VErr)
        ' The lookup filters by name and type, so a department of the same name under another type
        ' is not picked up; Rows(0) expects the new row to be the only match.
        Return CInt(lDept.GetDepartments(piOrgId, psDepartmentName:=psName, psDepartmentType:=CStr(pbtType)).Rows(0)("DeptID"))
    End Function

    <Fact>
    Sub DepartmentIsCreatedReadUpdatedAndDeleted()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lsName As String = Unique("Finance")
        Dim liDeptId As Integer = NewDepartment(liOrgId, lsName)
        Dim lDept As New Department
        ' GetDepartmentByID fills this object in place, so the later update and delete act on the
        ' loaded row.
        lDept.GetDepartmentByID(liDeptId)
        Assert.Equal(lsName, lDept.DepartmentName)
        Assert.Equal(lsName & "C", lDept.DepartmentCode)
        Assert.Equal("Head", lDept.DepartmentHead)
        Assert.Equal(liOrgId, lDept.OrgID)
        ' Only the ministry changes, and UpdateDepartment writes the whole object back; the fresh
        ' reload below proves the value was stored.
        lDept.DepartmentMinistry = "Revenue"
        lDept.UpdateDepartment()
        Assert.Null(lDept.VErr)
        Dim lRead As New Department
        lRead.GetDepartmentByID(liDeptId)
        Assert.Equal("Revenue", lRead.DepartmentMinistry)
        lRead.DeleteDepartment()
        Assert.Null(lRead.VErr)
        ' The second argument is a list of DeptIDs, so an empty result means the deleted row is
        ' gone.
        Assert.Equal(0, lRead.GetDepartments(liOrgId, CStr(liDeptId)).Rows.Count)
    End Sub

    <Fact>
    Sub DuplicatesAndAMissingOrganisationGiveTheirCodes()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lsName As String = Unique("Audit")
        Dim liDeptId As Integer = NewDepartment(liOrgId, lsName)
        Dim lsOther As String = Unique("Other")
        ' Each case clashes on exactly one of name, short name or code while the other two are
        ' fresh. The cases expect codes 5, 6 and 46 in that order, each with its own text.
        For Each lDup In {New With {.Name = lsName, .Short = lsOther, .Code = lsOther, .Err = 5L, .Text = "Name already exist"},
                           New With {.Name = lsOther, .Short = lsName & "S", .Code = lsOther, .Err = 6L, .Text = "Shortname already exist"},
                           New With {.Name = lsOther, .Short = lsOther, .Code = lsName & "C", .Err = 46L, .Text = "Duplicate Department Code"}}
            Dim lNew As New Department With {.OrgID = liOrgId, .DepartmentType = 1, .DepartmentName = lDup.Name, .DepartmentShortName = lDup.Short, .DepartmentCode = lDup.Code}
            lNew.CreateDepartment()
            Assert.Equal(lDup.Err, lNew.VErr.Code)
            Assert.Equal(lDup.Text, lNew.VErr.Description)
        Next
        ' The same names under another type, and an update that keeps its own names, are no duplicates.
        NewDepartment(liOrgId, lsName, pbtType:=2)
        Dim lSelf As New Department
        lSelf.GetDepartmentByID(liDeptId)
        ' The row is written back unchanged, so the duplicate checks must leave out the
        ' department's own row.
        lSelf.UpdateDepartment()
        Assert.Null(lSelf.VErr)
        ' An update onto another department's name is refused.
        Dim liSecond As Integer = NewDepartment(liOrgId, Unique("Second"))
        Dim lSecond As New Department
        lSecond.GetDepartmentByID(liSecond)
        ' The short name now equals the first department's short name, which was built by the
        ' helper's S suffix.
        lSecond.DepartmentShortName = lsName & "S"
        lSecond.UpdateDepartment()
        Assert.Equal(6L, lSecond.VErr.Code)
        ' Adding 100000 gives an OrgID with no organisation behind it, and the create answers code
        ' 3 instead of inserting.
        Dim lNoOrg As New Department With {.OrgID = liOrgId + 100000, .DepartmentName = Unique("NoOrg"), .DepartmentType = 1}
        lNoOrg.CreateDepartment()
        Assert.Equal(3L, lNoOrg.VErr.Code)
    End Sub

    <Fact>
    Sub ADepartmentStillReferencedCannotBeDeletedAndSaysWhy()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liParent As Integer = NewDepartment(liOrgId, Unique("Parent"))
        Dim liChild As Integer = NewDepartment(liOrgId, Unique("Child"), liParent)
        ' Only the id is set, which is all DeleteDepartment needs for its reference checks.
        Dim lParent As New Department With {.DepartmentID = liParent}
        ' The child names this department as its ParentID, so the delete stops with code 13.
        lParent.DeleteDepartment()
        Assert.Equal(13L, lParent.VErr.Code)
        Assert.Equal("Reference with department", lParent.VErr.Description)
        ' A deputation that points at the child blocks that delete with code 26.
        Dim lDeputation As New Deputation With {.OfficeName = Unique("Office"), .DepartmentID = liChild, .OrgID = liOrgId}
        lDeputation.CreateDeputation()
        Dim lChild As New Department With {.DepartmentID = liChild}
        lChild.DeleteDepartment()
        Assert.Equal(26L, lChild.VErr.Code)
        Assert.Equal("Cannot delete department as there is a reference with deputation", lChild.VErr.Description)
        Dim liOther As Integer = NewDepartment(liOrgId, Unique("Staffed"))
        ' The extra column and value make the new person belong to this department, which gives
        ' code 14 on delete.
        NewPerson(Unique("clerk"), "pw", ", DeptID", ", " & liOther)
        Dim lOther As New Department With {.DepartmentID = liOther}
        lOther.DeleteDepartment()
        Assert.Equal(14L, lOther.VErr.Code)
        ' All three refused deletes left their rows in place.
        Assert.Equal(3, lOther.GetDepartments(liOrgId, liParent & "," & liChild & "," & liOther).Rows.Count)
    End Sub

    <Fact>
    Sub ALaterSuccessClearsVErrAndACreatedDepartmentCanBeDeleted()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lsName As String = Unique("Stores")
        Dim liDeptId As Integer = NewDepartment(liOrgId, lsName)
        ' The name repeats an existing department, so the create fails with code 5 and leaves VErr
        ' set on this object.
        Dim lDept As New Department With {.OrgID = liOrgId, .DepartmentType = 1, .DepartmentName = lsName, .DepartmentShortName = Unique("S"), .DepartmentCode = Unique("C")}
        lDept.CreateDepartment()
        Assert.Equal(5L, lDept.VErr.Code)
        ' Loading the existing row into the same object and updating it must clear the earlier
        ' error.
        lDept.GetDepartmentByID(liDeptId)
        lDept.UpdateDepartment()
        Assert.Null(lDept.VErr)
        Dim lNew As New Department With {.OrgID = liOrgId, .DepartmentType = 1, .DepartmentName = Unique("New"), .DepartmentShortName = Unique("S"), .DepartmentCode = Unique("C")}
        ' The delete runs on the object just created without a reload, so the create must leave
        ' the new DeptID on it.
        lNew.CreateDepartment()
        lNew.DeleteDepartment()
        Assert.Null(lNew.VErr)
        Assert.Equal(0, lNew.GetDepartments(liOrgId, psDepartmentName:=lNew.DepartmentName).Rows.Count)
    End Sub

    <Fact>
    Sub ADepartmentOfNoOrganisationLoadsAndABadRowIsReported()
        ' The head id 77 is set so that the load after the OrgID change can be checked against it.
        Dim liDeptId As Integer = NewDepartment(NewOrganisation(), Unique("Shared"), piHeadId:=77)
        ' A NULL OrgID loads as 0, and the head id comes back as a Long.
        clsDataAccessFunctions.UpdateData("UPDATE Department SET OrgID = NULL WHERE DeptID = " & liDeptId)
        Dim lDept As New Department
        lDept.GetDepartmentByID(liDeptId)
        Assert.Equal(0, lDept.OrgID)
        Assert.Equal(77L, lDept.DepartmentHeadID)
        ' A NULL CreatedOn makes the load throw instead of yielding a default.
        clsDataAccessFunctions.UpdateData("UPDATE Department SET CreatedOn = NULL WHERE DeptID = " & liDeptId)
        Assert.ThrowsAny(Of Exception)(Sub() lDept.GetDepartmentByID(liDeptId))
        ' The row is removed directly because its state no longer fits the class's own delete
        ' path.
        clsDataAccessFunctions.DeleteData("DELETE FROM Department WHERE DeptID = " & liDeptId)
    End Sub

    <Fact>
    Sub ListFiltersByEachFieldAndRefusesABadSort()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lsTag As String = Unique("L")
        Dim liParent As Integer = NewDepartment(liOrgId, "A" & lsTag)
        Dim liDeptB As Integer = NewDepartment(liOrgId, "B" & lsTag, liParent, pbtStatus:=2, piHeadId:=77)
        Dim liDeptC As Integer = NewDepartment(liOrgId, "C" & lsTag, liParent, pbtType:=2)
        Dim lDept As New Department
        Dim lsAll As String = liParent & "," & liDeptB & "," & liDeptC
        ' This Ids keeps the row order, so the asserts below also check sorting.
        Dim Ids = Function(ldt As DataTable) ldt.AsEnumerable().Select(Function(r) CInt(r("DeptID"))).ToArray()
        ' Sorting DeptName in descending order lists the names starting C, B and A, in that order.
        Assert.Equal({liDeptC, liDeptB, liParent}, Ids(lDept.GetDepartments(liOrgId, lsAll, psSortOn:="DeptName", pbSortOrder:=False)))
        ' Both B and C were created under the parent, so the parent filter returns exactly those
        ' two.
        Assert.Equal({liDeptB, liDeptC}, Ids(lDept.GetDepartments(liOrgId, lsAll, psParentID:=CStr(liParent))))
        Assert.Equal({liDeptC}, Ids(lDept.GetDepartments(liOrgId, lsAll, psDepartmentType:="2")))
        Assert.Equal({liDeptB}, Ids(lDept.GetDepartments(liOrgId, lsAll, psStatus:="2")))
        Assert.Equal({liDeptB}, Ids(lDept.GetDepartments(liOrgId, lsAll, psDeptHeadIDs:="77")))
        ' The helper added S to the name, so the short name "C" tag "S" finds department C alone.
        Assert.Equal({liDeptC}, Ids(lDept.GetDepartments(liOrgId, psDepartmentShortName:="C" & lsTag & "S")))
        ' ParentName carries the parent's DeptName on the child's row.
        Assert.Equal("A" & lsTag, CStr(lDept.GetDepartments(liOrgId, CStr(liDeptB)).Rows(0)("ParentName")))
        ' The same ids under another organisation give no rows.
        Assert.Empty(Ids(lDept.GetDepartments(NewOrganisation(), lsAll)))
        ' A sort column or id list that carries a second statement must throw before anything
        ' runs.
        Assert.ThrowsAny(Of Exception)(Function() lDept.GetDepartments(liOrgId, lsAll, psSortOn:="DeptName; DELETE FROM Department"))
        Assert.ThrowsAny(Of Exception)(Function() lDept.GetDepartments(liOrgId, "1; DELETE FROM Department"))
        ' All three rows are still present, so neither of the refused calls deleted anything.
        Assert.Equal(3, lDept.GetDepartments(liOrgId, lsAll).Rows.Count)
    End Sub
End Class
