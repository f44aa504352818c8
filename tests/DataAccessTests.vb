Imports RALNETEC.DataAccess
Imports Xunit

Public Class DataAccessTests
    <Fact>
    Sub NestedTransactionLeavesTheCommitToTheOuterOne()
        Dim lsName As String = Unique("Nested")
        ' The True flag makes this caller the owner of the transaction; CreateOrganisation's
        ' writes join it instead of committing on their own, which the rollback below shows.
        Dim lbOuter As Boolean = clsDataAccessFunctions.BeginTrans("DataSource")
        Assert.True(lbOuter)
        Dim lOrg As New CoServer.Organisation With {.OrgNm = lsName, .LoginNm = lsName}
        lOrg.CreateOrganisation()
        Assert.Equal(1, lOrg.GetOrganisation(lsName).Rows.Count)
        ' RollBackTrans undoes the insert and also clears the owner flag handed to it, as the next
        ' assert checks.
        clsDataAccessFunctions.RollBackTrans(lbOuter, "DataSource")
        Assert.False(lbOuter)
        Assert.Equal(0, lOrg.GetOrganisation(lsName).Rows.Count)
    End Sub

    <Fact>
    Sub UniqueViolationReachesTheCallerAsTheConstraintName()
        Dim liOrgId As Integer = NewOrganisation()
        ' Reinserting an existing OrgId breaks the key, and the caller sees only the constraint
        ' name as the message.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() clsDataAccessFunctions.AddData("INSERT INTO Organisation (OrgId) VALUES (" & liOrgId & ")"))
        Assert.Equal("PK_Organisation", ex.Message)
    End Sub
End Class
