Imports CoServer
Imports RALNETEC.DataAccess
Imports RALNETEC.DataAccess.clsEnums
Imports Xunit

''' <summary>Designations and their hierarchy.</summary>
Public Class DesignationTests
    ''' <summary>
    ''' One fixed stamp is used for CreatedOn and ModifiedOn so that the read-back can compare it
    ''' exactly.
    ''' </summary>
    Private Shared ReadOnly mdtStamp As New Date(2026, 3, 4, 10, 20, 30)

    ''' <summary>
    ''' The short name is the name with an S in front. A retirement age of 58 lets the range filter
    ''' test match 57 to 59.
    ''' </summary>
    Private Shared Function NewDesignation(ByVal piOrgId As Integer, Optional ByVal piParentId As Integer = 0) As Designation
        Dim lsName As String = Unique("Desig")
        Dim lDesig As New Designation With {.DesignationName = lsName, .DesignationShortName = "S" & lsName, .OrgID = piOrgId,
                                            .ParentID = piParentId, .RetirementAge = 58, .CreatedOn = mdtStamp, .ModifiedOn = mdtStamp}
        lDesig.CreateDesignation()
        Assert.Null(lDesig.VErr)
        ' CreateDesignation leaves the new DesignationID on the object, so callers use it
        ' directly.
        Return lDesig
    End Function

    ''' <summary>
    ''' The ids are sorted ascending, so asserts using this helper compare membership, not list
    ''' order.
    ''' </summary>
    Private Shared Function Ids(ByVal pdt As DataTable, Optional ByVal psColumn As String = "DesignationID") As Integer()
        Return pdt.AsEnumerable().Select(Function(r) CInt(r(psColumn))).OrderBy(Function(i) i).ToArray()
    End Function

    <Fact>
    Sub DesignationIsCreatedFoundUpdatedAndDeleted()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lTop As Designation = NewDesignation(liOrgId)
        ' The cadre's LeafID becomes the designation's CadreID, which later blocks the cadre's
        ' delete.
        Dim lCadre As New VRecordCadre With {.OrgID = liOrgId, .CadreName = Unique("Ministerial"), .CadreShortName = Unique("MIN")}
        lCadre.CreateCadre()
        Dim lDesig As New Designation With {.DesignationName = Unique("Clerk's"), .DesignationShortName = Unique("CLK"), .OrgID = liOrgId,
                                            .ParentID = lTop.DesignationID, .ClassID = 3, .CadreID = lCadre.LeafID, .IsTechnical = True, .RetirementAge = 60,
                                            .PostCategory = 2, .AuthorityType = Designation.enAuthorityType.Official, .CreatedOn = mdtStamp, .ModifiedOn = mdtStamp}
        lDesig.CreateDesignation()
        Assert.Null(lDesig.VErr)
        Assert.True(lDesig.DesignationID > 0)

        Dim lRead As Designation = New Designation().GetDesignationByID(lDesig.DesignationID)
        Assert.Equal(lDesig.DesignationName, lRead.DesignationName)
        Assert.Equal(lTop.DesignationID, lRead.ParentID)
        Assert.True(lRead.IsTechnical)
        Assert.Equal(Designation.enAuthorityType.Official, lRead.AuthorityType)
        Assert.Equal(mdtStamp, lRead.CreatedOn)
        ' GetDesignationByName answers the id as a string and an empty string when the
        ' organisation does not match.
        Assert.Equal(CStr(lDesig.DesignationID), lRead.GetDesignationByName(lDesig.DesignationName, lDesig.DesignationShortName, liOrgId))
        Assert.Equal("", lRead.GetDesignationByName(lDesig.DesignationName, , liOrgId + 1000))

        ' Level comes from the closure rows; the lists filter by ids, level, technical flag and sort.
        Dim ldt As DataTable = lRead.GetDesignations(liOrgId, lTop.DesignationID & "," & lDesig.DesignationID, , , , , , , , , , , 1)
        Assert.Equal({lDesig.DesignationID}, Ids(ldt))
        ' Level counts from the top as 1: lDesig has one parent above it, so it is at level 2.
        ' pDesgName holds that parent's name.
        Assert.Equal(2, CInt(ldt.Rows(0)("DesignationLevel")))
        Assert.Equal(lTop.DesignationName, CStr(ldt.Rows(0)("pDesgName")))
        ldt = lRead.GetDesignations(liOrgId, lTop.DesignationID & "," & lDesig.DesignationID, psDesignationLevel:="1")
        Assert.Equal({lTop.DesignationID}, Ids(ldt))
        ' A wrong organisation hides the row even when its id is given.
        Assert.Equal(0, lRead.GetDesignations(liOrgId + 1000, CStr(lTop.DesignationID)).Rows.Count)

        ' A person holding the designation, and the system code that the maker's data sets.
        Dim liPerson As Integer = NewPerson(Unique("emp"), "pw", ", DesignID", ", " & lDesig.DesignationID)
        Dim ldtPerson As DataTable = lRead.GetDesignationByPersonId(CStr(liPerson)).Tables(0)
        Assert.Equal(lDesig.DesignationID, CInt(ldtPerson.Rows(0)("DesignationID")))
        ' SysCode is written straight to the table, then looked up with the organisation.
        clsDataAccessFunctions.UpdateData("UPDATE Designation SET SysCode = 'SYS" & lDesig.DesignationID & "' WHERE DesignationID = " & lDesig.DesignationID)
        Assert.Equal(CStr(lDesig.DesignationID), lRead.GetDesignationBySysCode("SYS" & lDesig.DesignationID, liOrgId))
        ' The person link is cleared here; otherwise the final delete would be refused with code
        ' 14.
        clsDataAccessFunctions.UpdateData("UPDATE Person SET DesignID = NULL WHERE PersonId = " & liPerson)

        lRead.DesignationName = Unique("Head Clerk")
        lRead.ModifiedOn = mdtStamp.AddDays(1)
        lRead.UpdateDesignation()
        Assert.Null(lRead.VErr)
        Assert.Equal(lRead.DesignationName, CType(New Designation().GetDesignationByID(lDesig.DesignationID), Designation).DesignationName)
        ' Reloading the cadre gives an object whose delete sees that the designation still uses
        ' it, which gives code 24.
        lCadre = lCadre.GetCadreByID(lCadre.LeafID)
        lCadre.DeleteCadre()
        Assert.Equal(24, lCadre.VErr.Code)

        lRead.DeleteDesignation()
        Assert.Null(lRead.VErr)
        Assert.Null(New Designation().GetDesignationByID(lDesig.DesignationID))
    End Sub

    <Fact>
    Sub CreateAndUpdateErrorsGiveTheirCodes()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lFirst As Designation = NewDesignation(liOrgId)
        Dim lSecond As Designation = NewDesignation(liOrgId)

        ' Changing only the letter case still counts as the same name, which gives code 5.
        Dim lDup As New Designation With {.DesignationName = UCase(lFirst.DesignationName), .DesignationShortName = Unique("x"), .OrgID = liOrgId}
        lDup.CreateDesignation()
        Assert.Equal(5, lDup.VErr.Code)
        lDup = New Designation With {.DesignationName = Unique("x"), .DesignationShortName = lFirst.DesignationShortName, .OrgID = liOrgId}
        lDup.CreateDesignation()
        Assert.Equal(6, lDup.VErr.Code)
        Assert.Equal("Shortname already exist", lDup.VErr.Description)

        ' Keeping its own names is no duplicate; taking another's is.
        lSecond.UpdateDesignation()
        Assert.Null(lSecond.VErr)
        lSecond.DesignationShortName = lFirst.DesignationShortName
        lSecond.UpdateDesignation()
        Assert.Equal(6, lSecond.VErr.Code)
        ' A later success on the same object leaves no error behind.
        lSecond.DesignationShortName = Unique("x")
        ' After the clash, a fresh short name lets the same object update, and VErr returns to
        ' null.
        lSecond.UpdateDesignation()
        Assert.Null(lSecond.VErr)

        ' A ParentID with no designation behind it gives code 10; an unknown OrgID below gives
        ' code 3.
        Dim lBad As New Designation With {.DesignationName = Unique("x"), .DesignationShortName = Unique("x"), .OrgID = liOrgId, .ParentID = -5}
        lBad.CreateDesignation()
        Assert.Equal(10, lBad.VErr.Code)
        lBad = New Designation With {.DesignationName = Unique("x"), .DesignationShortName = Unique("x"), .OrgID = -5}
        lBad.CreateDesignation()
        Assert.Equal(3, lBad.VErr.Code)
        ' The refused create stored nothing, so the name lookup answers an empty string.
        Assert.Equal("", New Designation().GetDesignationByName(lBad.DesignationName, , 0))
    End Sub

    <Fact>
    Sub ListsTakeNumbersAndColumnNamesAndReportAFailure()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lDesig As Designation = NewDesignation(liOrgId)
        ' Retirement age 58 lies within "57, 59", and a table-qualified column name is accepted as
        ' the sort.
        Assert.Equal({lDesig.DesignationID}, Ids(lDesig.GetDesignations(liOrgId, CStr(lDesig.DesignationID), psRetirementAgeBetWeen:="57, 59", psSortOn:="Des.DesignationName")))
        ' An id list holding a non-number must throw.
        Assert.ThrowsAny(Of Exception)(Function() lDesig.GetDesignations(liOrgId, psCadreID:="1,x"))
        ' A sort that carries its own direction must throw.
        Assert.ThrowsAny(Of Exception)(Function() lDesig.GetDesignations(liOrgId, psSortOn:="DesignationName DESC"))
        ' A person id that is not a number must throw.
        Assert.ThrowsAny(Of Exception)(Function() lDesig.GetDesignationByPersonId("x"))
    End Sub

    <Fact>
    Sub ReferencedDesignationIsNotDeletedAndSaysWhy()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lParent As Designation = NewDesignation(liOrgId)
        Dim lChild As Designation = NewDesignation(liOrgId, lParent.DesignationID)
        ' The child below makes the parent's delete fail with code 24.
        lParent.DeleteDesignation()
        Assert.Equal(24, lParent.VErr.Code)

        NewPerson(Unique("emp"), "pw", ", DesignID", ", " & lChild.DesignationID)
        ' The person holding the child blocks its delete with code 14, and the row remains.
        lChild.DeleteDesignation()
        Assert.Equal(14, lChild.VErr.Code)
        Assert.Equal("Reference with Person", lChild.VErr.Description)
        Assert.NotNull(New Designation().GetDesignationByID(lChild.DesignationID))
    End Sub

    <Fact>
    Sub HierarchyAnswersRelativesLevelsAndRefusesCycles()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lA As Designation = NewDesignation(liOrgId)
        Dim lB As Designation = NewDesignation(liOrgId, lA.DesignationID)
        Dim lC As Designation = NewDesignation(liOrgId, lB.DesignationID)
        Dim lD As Designation = NewDesignation(liOrgId)
        Dim lDesig As New Designation

        ' For C, GetChild answers C's ancestors; 0 takes every level, and False leaves C itself
        ' out.
        Assert.Equal({lA.DesignationID, lB.DesignationID}, Ids(lDesig.GetRelative(CStr(lC.DesignationID), TypeofHierarchy.GetChild, 0, False)))
        ' Levels count the start as 1, so level 2 picks C's nearest ancestor, B, alone.
        Assert.Equal({lB.DesignationID}, Ids(lDesig.GetRelative(CStr(lC.DesignationID), TypeofHierarchy.GetChild, 2, False)))
        ' From A, GetParent with level 3 finds C two steps down, and A itself is kept because the
        ' last flag is left at its default.
        Assert.Equal({lA.DesignationID, lC.DesignationID}, Ids(lDesig.GetRelative(CStr(lA.DesignationID), TypeofHierarchy.GetParent, 3)))
        ' Both joins ancestors and descendants, so from B the result is A, B and C.
        Assert.Equal({lA.DesignationID, lB.DesignationID, lC.DesignationID}, Ids(lDesig.GetRelative(CStr(lB.DesignationID), TypeofHierarchy.Both, 0)))
        ' GetParentDesgIDs lists the nearest parent first: B and then A.
        Assert.Equal(lB.DesignationID & "," & lA.DesignationID, lDesig.GetParentDesgIDs(lC.DesignationID))

        ' The result is True when the second id is the first itself or lies below it, because such
        ' a parent would make a loop.
        Assert.True(lDesig.ChkCyclicRef(lA.DesignationID, lC.DesignationID))
        Assert.True(lDesig.ChkCyclicRef(lB.DesignationID, lB.DesignationID))
        Assert.False(lDesig.ChkCyclicRef(lC.DesignationID, lA.DesignationID))
        Assert.False(lDesig.ChkCyclicRef(lA.DesignationID, lD.DesignationID))

        ' Moving B under D carries its subtree: C goes down one level and its parents follow.
        lB.ParentID = lD.DesignationID
        lB.UpdateDesignation()
        lB.ParentID = lA.DesignationID
        lB.UpdateDesignation()
        ' Now A goes under D, which makes the chain D, A, B, C.
        lA.ParentID = lD.DesignationID
        lA.UpdateDesignation()
        Assert.Null(lA.VErr)
        ' The default sort in descending order gives C, A, D, and C now sits at level 4.
        Dim ldt As DataTable = lDesig.GetDesignations(liOrgId, lA.DesignationID & "," & lC.DesignationID & "," & lD.DesignationID, pbSortOrder:=False)
        Assert.Equal({lC.DesignationID, lA.DesignationID, lD.DesignationID}, ldt.AsEnumerable().Select(Function(r) CInt(r("DesignationID"))).ToArray())
        Assert.Equal(4, CInt(ldt.Rows(0)("DesignationLevel")))
        ' C's ancestors now include D, reached through the moved A.
        Assert.Equal({lA.DesignationID, lB.DesignationID, lD.DesignationID}, Ids(lDesig.GetRelative(CStr(lC.DesignationID), TypeofHierarchy.GetChild, 0, False)))
        ' With D as level 1, level 4 from D reaches only C.
        Assert.Equal({lC.DesignationID}, Ids(lDesig.GetRelative(CStr(lD.DesignationID), TypeofHierarchy.GetParent, 4, False)))
        ' C is now below D, so making C the parent of D would form a loop.
        Assert.True(lDesig.ChkCyclicRef(lD.DesignationID, lC.DesignationID))
    End Sub
End Class
