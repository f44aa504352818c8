Imports CoServer
Imports RALNETEC.DataAccess
Imports Xunit

Public Class DeputationTests
    ''' <summary>Creates a deputation through the class and answers its DeputationID.</summary>
    Private Function NewDeputation(ByVal piOrgId As Integer, ByVal piDeptId As Integer, ByVal psOffice As String, Optional ByVal piCreatedOfficeId As Integer = 0) As Integer
        ' CreatedOn and ModifiedOn are set from outside, and the read test checks that the given
        ' CreatedOn is stored.
        Dim lDep As New Deputation With {.OfficeName = psOffice, .DepartmentID = piDeptId, .OrgID = piOrgId, .CreatedOfficeId = piCreatedOfficeId,
                                         .CreatedOn = New Date(2026, 3, 1), .ModifiedOn = New Date(2026, 3, 2)}
        lDep.CreateDeputation()
        Assert.Null(lDep.VErr)
        ' The new id is found again by office name inside the organisation, taking the first
        ' matching row.
        Return CInt(lDep.GetDeputation(piOrgId, psOfficeName:=psOffice).Rows(0)("DeputationID"))
    End Function

    <Fact>
    Sub DeputationIsCreatedReadUpdatedAndDeleted()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liDeptId As Integer = NewDepartmentId(liOrgId)
        Dim lsOffice As String = Unique("Collectorate")
        Dim liOffice As Integer = NewOffice()
        Dim liId As Integer = NewDeputation(liOrgId, liDeptId, lsOffice, liOffice)
        ' GetDeputationByID answers a new filled Deputation and answers Nothing once the row is
        ' gone.
        Dim lDep As Deputation = New Deputation().GetDeputationByID(liId)
        Assert.Equal(lsOffice, lDep.OfficeName)
        Assert.Equal(liDeptId, lDep.DepartmentID)
        Assert.Equal(liOffice, lDep.CreatedOfficeId)
        Assert.Equal(New Date(2026, 3, 1), lDep.CreatedOn)
        ' The name carries an apostrophe, and the reread must return it unchanged.
        lDep.OfficeName = lsOffice & "'s annex"
        lDep.UpdateDeputation()
        Assert.Null(lDep.VErr)
        ' A fresh object is read back so that the check sees the stored row, not lDep's own
        ' fields.
        Assert.Equal(lsOffice & "'s annex", CType(New Deputation().GetDeputationByID(liId), Deputation).OfficeName)
        lDep.DeleteDeputation()
        Assert.Null(lDep.VErr)
        Assert.Null(New Deputation().GetDeputationByID(liId))
    End Sub

    <Fact>
    Sub AMissingOrganisationOrAPersonOnDeputationGiveTheirCodes()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liDeptId As Integer = NewDepartmentId(liOrgId)
        ' The same OrgID offset as in the department tests gives code 3 on create.
        Dim lNoOrg As New Deputation With {.OfficeName = Unique("Nowhere"), .DepartmentID = liDeptId, .OrgID = liOrgId + 100000}
        lNoOrg.CreateDeputation()
        Assert.Equal(3L, lNoOrg.VErr.Code)
        Dim liId As Integer = NewDeputation(liOrgId, liDeptId, Unique("Office"))
        Dim lDep As Deputation = New Deputation().GetDeputationByID(liId)
        ' An update pointing at a missing organisation is refused with the same code 3.
        lDep.OrgID = liOrgId + 100000
        lDep.UpdateDeputation()
        Assert.Equal(3L, lDep.VErr.Code)
        ' Restoring the real OrgID on the same object lets the update pass and clears VErr.
        lDep.OrgID = liOrgId
        lDep.UpdateDeputation()
        Assert.Null(lDep.VErr)
        ' A person whose DeputationID is this row blocks the delete with code 14.
        NewPerson(Unique("deputed"), "pw", ", DeputationID", ", " & liId)
        Dim lInUse As New Deputation With {.DeputationID = liId}
        lInUse.DeleteDeputation()
        Assert.Equal(14L, lInUse.VErr.Code)
        Assert.Equal("Reference with Person", lInUse.VErr.Description)
        ' The refused delete left the row readable.
        Assert.NotNull(New Deputation().GetDeputationByID(liId))
    End Sub

    <Fact>
    Sub ListFiltersByIdOfficeAndDepartmentAndRefusesABadSort()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liDept1 As Integer = NewDepartmentId(liOrgId)
        Dim liDept2 As Integer = NewDepartmentId(liOrgId)
        Dim lsTag As String = Unique("D")
        Dim liA As Integer = NewDeputation(liOrgId, liDept1, "A" & lsTag)
        Dim liBB As Integer = NewDeputation(liOrgId, liDept2, "B" & lsTag)
        Dim liCC As Integer = NewDeputation(liOrgId, liDept2, "C" & lsTag)
        Dim lDep As New Deputation
        ' Ids keeps the row order, so the sort direction can be checked.
        Dim Ids = Function(ldt As DataTable) ldt.AsEnumerable().Select(Function(r) CInt(r("DeputationID"))).ToArray()
        ' With no filter, the default order lists A, BB and CC as they were created.
        Assert.Equal({liA, liBB, liCC}, Ids(lDep.GetDeputation(liOrgId)))
        ' The department filter keeps the two deputations of the second department, and False
        ' reverses their order.
        Assert.Equal({liCC, liBB}, Ids(lDep.GetDeputation(liOrgId, psDeptID:=CStr(liDept2), pbSortOrder:=False)))
        ' The second argument is a list of DeputationIDs.
        Assert.Equal({liA, liCC}, Ids(lDep.GetDeputation(liOrgId, liA & "," & liCC)))
        ' The ids belong to another organisation, so nothing matches.
        Assert.Empty(Ids(lDep.GetDeputation(NewOrganisation(), liA & "," & liCC)))
        ' A sort text that adds a statement must throw, and the count below shows nothing was
        ' deleted.
        Assert.ThrowsAny(Of Exception)(Function() lDep.GetDeputation(liOrgId, psSortOn:="OfficeName; DELETE FROM Deputation"))
        Assert.Equal(3, lDep.GetDeputation(liOrgId).Rows.Count)
    End Sub
End Class
