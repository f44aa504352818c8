Imports CoServer
Imports RALNETEC.DataAccess
Imports Xunit

Public Class OrganisationTests
    <Fact>
    Sub OrganisationIsCreatedFoundUpdatedAndDeleted()
        Dim lsName As String = Unique("Jaipur")
        Dim liOrgId As Integer = NewOrganisation(lsName)
        ' GetOrganisationByID answers an Organisation object filled with the stored fields,
        ' including the password that NewOrganisation stored.
        Dim lOrg As Organisation = New Organisation().GetOrganisationByID(liOrgId)
        Assert.Equal(lsName, lOrg.OrgNm)
        Assert.Equal("secret", lOrg.Password)
        lOrg.City = "Pune"
        lOrg.UpdateOrganisation()
        Assert.Null(lOrg.VErr)
        Assert.Equal("Pune", CType(New Organisation().GetOrganisationByID(liOrgId), Organisation).City)
        ' A department still pointing at the organisation makes DeleterOrganisation fail with code
        ' 1 and the generic text. Once that department row is removed, the delete succeeds and the
        ' organisation can no longer be found.
        Dim liDept As Integer = NewDepartmentId(liOrgId)
        lOrg.DeleterOrganisation()
        Assert.Equal(1, lOrg.VErr.Code)
        Assert.Equal("UnKnown Error", lOrg.VErr.Description)
        clsDataAccessFunctions.DeleteData("DELETE FROM Department WHERE DeptID = " & liDept)
        lOrg.DeleterOrganisation()
        Assert.Null(lOrg.VErr)
        Assert.Null(New Organisation().GetOrganisationByID(liOrgId))
    End Sub

    <Fact>
    Sub SearchesFilterByClassNameAndStatusAndRankByPosition()
        Dim lsTag As String = Unique("pur")
        Dim liLater As Integer = NewOrganisation("Jai" & lsTag)
        ' The search matches whatever the case, and it ranks a name that starts with the tag ahead
        ' of one that contains it later.
        Dim liFirst As Integer = NewOrganisation(UCase(lsTag) & "nia")
        Dim lOrg As New Organisation
        Dim ldt As DataTable = lOrg.GetOrganisation(lsTag)
        Assert.Equal({liFirst, liLater}, ldt.AsEnumerable().Select(Function(r) CInt(r("OrgId"))).ToArray())
        Assert.Equal(0, lOrg.GetOrganisation(lsTag, "1").Rows.Count)
        ' This overload takes the class, an id list, "0", the sort column OrgNm and False. Here it
        ' answers both organisations in the order that is asserted.
        ldt = lOrg.GetOrganisation(CoLogin.ORGANISATION, liFirst & "," & liLater, , "0", "OrgNm", False)
        Assert.Equal({liFirst, liLater}, ldt.AsEnumerable().Select(Function(r) CInt(r("OrgId"))).ToArray())
        ' The person class with the organisation's id answers no rows, which shows that the class
        ' limits the search.
        Assert.Equal(0, lOrg.GetOrganisation(CoLogin.PERSON, CStr(liFirst)).Rows.Count)
        Assert.ThrowsAny(Of Exception)(Function() lOrg.GetOrganisation(CoLogin.ORGANISATION, , , , "OrgNm; DROP TABLE Person"))
        ' With City set to NULL, the read by id raises instead of answering the organisation.
        clsDataAccessFunctions.UpdateData("UPDATE Organisation SET City = NULL WHERE OrgId = " & liFirst)
        Assert.ThrowsAny(Of Exception)(Function() lOrg.GetOrganisationByID(liFirst))
    End Sub
End Class
