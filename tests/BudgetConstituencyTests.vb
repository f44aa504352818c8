Imports CoServer
Imports RALNETEC.DataAccess
Imports Xunit

''' <summary>
''' Each test makes its own organisation and unique numbers or names through the shared helpers,
''' then checks VErr: it is Nothing after an action that succeeds, or holds a numeric Code after one
''' that is refused.
''' </summary>
Public Class BudgetConstituencyTests
    ''' <summary>A caller's budget record: VRecordBudget is a base for the library's callers.</summary>
    Private Class CallerBudget
        Inherits VRecordBudget
        ''' <summary>
        ''' Only forwards to the base's CreateBudget, the way a caller's own subclass would, so that
        ''' LeafID and VErr can be read afterwards.
        ''' </summary>
        Public Sub Create()
            CreateBudget()
        End Sub
    End Class

    ''' <summary>
    ''' Makes a GrantNo type named "Head " plus the number, with no parent unless piParent is given.
    ''' The object is returned even when creation is refused, so callers can read its VErr (as at
    ''' 566, 570 and 571).
    ''' </summary>
    Private Function NewBudgetType(ByVal piOrgId As Integer, ByVal psNumber As String, Optional ByVal piParent As Integer = 0) As VRBudgetBudgetType
        Dim lType As New VRBudgetBudgetType With {.OrgID = piOrgId, .BudgetTypeNumber = psNumber, .BudgetTypeName = "Head " & psNumber,
                                                 .BudgetType = VRBudgetBudgetType.enBudgetType.GrantNo, .ParentID = piParent}
        lType.CreateBudgetType()
        Return lType
    End Function

    ''' <summary>
    ''' Makes a VIDHAN_SABHA type with ConstituencyTypeNo 3 and returns it even when creation is
    ''' refused, so callers can read its VErr.
    ''' </summary>
    Private Function NewConstituencyType(ByVal piOrgId As Integer, ByVal psName As String) As VRConstituencyConstituencyType
        Dim lType As New VRConstituencyConstituencyType With {.OrgID = piOrgId, .ConstituencyTypeName = psName, .ConstituencyTypeNo = 3,
                                                              .ConstituencyType = VRConstituencyConstituencyType.CONSTITUENCY_TYPE.VIDHAN_SABHA}
        lType.CreateConstituencyType()
        Return lType
    End Function

    <Fact>
    Sub BudgetTypeIsCreatedFoundUpdatedAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lsNumber As String = Unique("G")
        Dim lType As VRBudgetBudgetType = NewBudgetType(liOrg, lsNumber)
        Assert.Null(lType.VErr)
        Dim lRead As VRBudgetBudgetType = New VRBudgetBudgetType().GetBudgetTypeByID(lType.BudgetHeadID)
        Assert.Equal("Head " & lsNumber, lRead.BudgetTypeName)
        lRead.BudgetTypeName = "Renamed"
        lRead.UpdateBudgetType()
        Assert.Null(lRead.VErr)
        ' The list from GetBudgetType carries BudgetTypeName in the column BudgetHeadName; the
        ' third argument selects by number.
        Assert.Equal("Renamed", CStr(lType.GetBudgetType(liOrg, , lsNumber).Rows(0)("BudgetHeadName")))
        ' Clears Remarks straight in the table so that 554 can show that reading by ID still works
        ' when that column is NULL.
        clsDataAccessFunctions.UpdateData("UPDATE Record$Budget_BudgetTypes SET Remarks = NULL WHERE BudgetHeadID = " & lType.BudgetHeadID)
        Assert.Equal("Renamed", New VRBudgetBudgetType().GetBudgetTypeByID(lType.BudgetHeadID).BudgetTypeName)
        ' For a number that already exists, GetBudgetTypeByNumber answers that type's ID as text.
        Assert.Equal(CStr(lType.BudgetHeadID), lType.GetBudgetTypeByNumber(lsNumber))
        lRead.DeleteBudgetType()
        Assert.Null(lRead.VErr)
        ' After the delete, a filter on the deleted ID gives an empty table, not Nothing.
        Assert.Equal(0, lType.GetBudgetType(liOrg, CStr(lType.BudgetHeadID)).Rows.Count)
    End Sub

    <Fact>
    Sub BudgetTypeRulesAndFilters()
        Dim liOrg As Integer = NewOrganisation()
        Dim lParent As VRBudgetBudgetType = NewBudgetType(liOrg, Unique("P"))
        Dim lChild As VRBudgetBudgetType = NewBudgetType(liOrg, Unique("C"), lParent.BudgetHeadID)
        ' Uniqueness is per organisation and number: creating with the child's number gives 5, and
        ' 569 shows that renumbering onto the parent's number gives the same code.
        Assert.Equal(5, NewBudgetType(liOrg, lChild.BudgetTypeNumber).VErr.Code)
        lChild.BudgetTypeNumber = lParent.BudgetTypeNumber
        lChild.UpdateBudgetType()
        Assert.Equal(5, lChild.VErr.Code)
        ' A parent ID with no type behind it gives 7, and an organisation that does not exist
        ' gives 3.
        Assert.Equal(7, NewBudgetType(liOrg, Unique("X"), 999999).VErr.Code)
        Assert.Equal(3, NewBudgetType(999999, Unique("X")).VErr.Code)
        ' Deleting a type that still has a child is refused with code 7, the same code and text as
        ' a missing parent.
        lParent.DeleteBudgetType()
        Assert.Equal(7, lParent.VErr.Code)
        Assert.Equal("No such budget type present", lParent.VErr.Description)

        ' The fifth argument selects by parent, so only the child comes back. With the child made
        ' as GrantNo, the SchemeCode filter at 579 finds nothing.
        Dim ldt As DataTable = lParent.GetBudgetType(liOrg, , , , CStr(lParent.BudgetHeadID))
        Assert.Equal(lChild.BudgetHeadID, CInt(ldt.Rows(0)("BudgetHeadID")))
        Assert.Equal(1, ldt.Rows.Count)
        Assert.Equal(0, lParent.GetBudgetType(liOrg, , , , , , VRBudgetBudgetType.enBudgetType.SchemeCode).Rows.Count)
        ' A filter or sort argument that carries a ';' and a second statement makes GetBudgetType
        ' answer Nothing instead of a table.
        Assert.Null(lParent.GetBudgetType(liOrg, "1;DELETE FROM Person"))
        Assert.Null(lParent.GetBudgetType(liOrg, , , , , , , "BudgetHeadName; DROP TABLE Person"))

        ' With organisation 1 in place, GetBudgetTypeByNumber given a number that no type holds
        ' creates a MinorHeadNo type named Minor and answers its new ID, which 586 reads back.
        EnsureOrganisationOne()
        Dim lsNew As String = Unique("N")
        Dim lsId As String = lParent.GetBudgetTypeByNumber(lsNew, , VRBudgetBudgetType.enBudgetType.MinorHeadNo, "Minor")
        Assert.Equal(lsNew, New VRBudgetBudgetType().GetBudgetTypeByID(CLng(lsId)).BudgetTypeNumber)
        ' A number that another office holds under another type: the new head of this office is answered.
        Dim lOther As New VRBudgetBudgetType With {.OrgID = 1, .BudgetTypeNumber = Unique("H"), .BudgetTypeName = "", .BudgetType = VRBudgetBudgetType.enBudgetType.GrantNo, .CreatedOfficeId = NewOffice()}
        lOther.CreateBudgetType()
        Dim liOffice As Integer = NewOffice()
        lsId = lParent.GetBudgetTypeByNumber(lOther.BudgetTypeNumber, liOffice)
        Assert.Equal(liOffice, New VRBudgetBudgetType().GetBudgetTypeByID(CLng(lsId)).CreatedOfficeId)
        ' An unknown number with 999999 as the fifth argument ends in an exception, not in a VErr
        ' code.
        Assert.ThrowsAny(Of Exception)(Function() lParent.GetBudgetTypeByNumber(Unique("N"), , , , 999999))
    End Sub

    <Fact>
    Sub CallersBudgetRecordIsCreatedUpdatedAndDeleted()
        Dim lBudget As New CallerBudget
        lBudget.Create()
        ' CreateBudget sets LeafID to the new record's key.
        Assert.True(lBudget.LeafID > 0)
        ' The budget row shares its key with a row of Vidya (BudgetID = VidId). COUNT(*) comes
        ' back from PostgreSQL as a Long, hence 1L at 602.
        Dim lsCount As String = "SELECT COUNT(*) FROM Record$Budget B JOIN Vidya V ON V.VidId = B.BudgetID WHERE B.BudgetID = " & lBudget.LeafID
        Assert.Equal(1L, clsDataAccessFunctions.GetValue(lsCount))
        ' UpdateBudget writes TypeID into Vidya.VidTypId, which reads back as a Short, hence 12S.
        lBudget.TypeID = 12
        lBudget.UpdateBudget()
        Assert.Null(lBudget.VErr)
        Assert.Equal(12S, clsDataAccessFunctions.GetValue("SELECT VidTypId FROM Vidya WHERE VidId = " & lBudget.LeafID))
        lBudget.DeleteBudget()
        Assert.Null(lBudget.VErr)
        ' After the delete the Vidya row is gone too. GetValue answers Nothing when no row
        ' matches.
        Assert.Null(clsDataAccessFunctions.GetValue("SELECT VidId FROM Vidya WHERE VidId = " & lBudget.LeafID))
    End Sub

    <Fact>
    Sub RefusedBudgetDeleteAndFailedUpdateLeaveTheRecordAsItWas()
        ' This instance starts with an empty flow list, so it holds none of the flows that are
        ' added later.
        Dim lBudget As New CallerBudget With {.RecordFlows = New ArrayList}
        lBudget.Create()
        ' Another caller adds a flow that this instance does not hold, so the record's delete is refused.
        Dim lOther As New CallerBudget With {.LeafID = lBudget.LeafID, .RecordFlowRequired = True}
        lOther.RecordFlows.Add(RecordTests.NewFlow("IN-1"))
        lOther.UpdateBudget()
        Assert.Null(lOther.VErr)
        ' The delete from the instance that does not hold the flow is refused with code 1, and the
        ' Record$Budget row stays, as 623 counts.
        lBudget.DeleteBudget()
        Assert.Equal(1, lBudget.VErr.Code)
        Assert.Equal(1L, clsDataAccessFunctions.GetValue("SELECT COUNT(*) FROM Record$Budget WHERE BudgetID = " & lBudget.LeafID))

        ' The instance that holds the flow can delete the record. A later update of the gone
        ' record with a new flow then fails with code 1.
        lOther.DeleteBudget()
        Assert.Null(lOther.VErr)
        lOther.RecordFlows.Add(RecordTests.NewFlow("IN-2"))
        lOther.UpdateBudget()
        Assert.Equal(1, lOther.VErr.Code)
    End Sub

    <Fact>
    Sub ConstituencyTypeIsCreatedFoundUpdatedAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lsName As String = Unique("Pune North")
        Dim lType As VRConstituencyConstituencyType = NewConstituencyType(liOrg, lsName)
        Assert.Null(lType.VErr)
        ' Reading by ID answers a filled instance; 653 shows it answers Nothing once the type is
        ' deleted.
        Dim lRead As VRConstituencyConstituencyType = lType.GetConstituencytypeByID(lType.ConstituencyTypeID)
        Assert.Equal(lsName, lRead.ConstituencyTypeName)
        lRead.DistrictNames = "Pune"
        lRead.ConstituencyTypeNo = 8
        Dim liOffice As Integer = NewOffice()
        lRead.ParentID = liOffice
        lRead.UpdateConstituencyType()
        Assert.Null(lRead.VErr)
        ' The new ParentID, an office, is stored and read back by ID.
        Assert.Equal(liOffice, CType(lType.GetConstituencytypeByID(lType.ConstituencyTypeID), VRConstituencyConstituencyType).ParentID)
        ' The fourth argument selects by name. The list shows DistrictNames as District and
        ' ConstituencyTypeNo as ConstituencyNo.
        Dim ldt As DataTable = lType.GetConstituencyType(liOrg, , , lsName)
        Assert.Equal("Pune", CStr(ldt.Rows(0)("District")))
        Assert.Equal(8, CInt(ldt.Rows(0)("ConstituencyNo")))
        ' For an existing name and kind, GetConstituencyTypeByName answers the type's ID as text.
        Assert.Equal(CStr(lType.ConstituencyTypeID), lType.GetConstituencyTypeByName(lsName, VRConstituencyConstituencyType.CONSTITUENCY_TYPE.VIDHAN_SABHA, 0))
        lRead.DeleteConstituencyType()
        Assert.Null(lRead.VErr)
        Assert.Null(lType.GetConstituencytypeByID(lType.ConstituencyTypeID))
        ' The type's ID is also a Vidya VidId, and the delete removes that row too.
        Assert.Null(clsDataAccessFunctions.GetValue("SELECT VidId FROM Vidya WHERE VidId = " & lType.ConstituencyTypeID))
    End Sub

    <Fact>
    Sub ConstituencyMemberIsCreatedFoundUpdatedAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lType As VRConstituencyConstituencyType = NewConstituencyType(liOrg, Unique("Ward"))
        Dim lMember As New VRConstituencyConstituencyMember With {.OrgID = liOrg, .ConstituencyTypeID = lType.ConstituencyTypeID,
            .ConstituencyMemberName = "A. Member", .ConstituencyMemberCode = "M1", .AppointmentDate = New Date(2024, 1, 1), .EndDate = New Date(2029, 1, 1)}
        lMember.CreateConstituencyMember()
        Assert.Null(lMember.VErr)
        ' The third argument selects members by type ID, and the column ConstituencyName carries
        ' the type's name.
        Dim ldt As DataTable = lMember.GetConstituencyMember(liOrg, , CStr(lType.ConstituencyTypeID))
        Assert.Equal(lType.ConstituencyTypeName, CStr(ldt.Rows(0)("ConstituencyName")))
        lMember.ConstituencyMemberCode = "M2"
        lMember.UpdateConstituencyMember()
        Dim lRead As VRConstituencyConstituencyMember = lMember.GetConstituencyMemberByID(lMember.ConstituencyMemberID)
        Assert.Equal("M2", lRead.ConstituencyMemberCode)
        ' Changing only the code leaves EndDate as it was created.
        Assert.Equal(New Date(2029, 1, 1), lRead.EndDate)
        ' With MemberCode set to NULL straight in the table, reading the member by ID throws,
        ' unlike the NULL Remarks of a budget type at 553.
        clsDataAccessFunctions.UpdateData("UPDATE Record$Constituency_Member SET MemberCode = NULL WHERE MemberID = " & lRead.ConstituencyMemberID)
        Assert.ThrowsAny(Of Exception)(Function() lMember.GetConstituencyMemberByID(lMember.ConstituencyMemberID))
        lRead.DeleteConstituencyMember()
        Assert.Null(lRead.VErr)
        ' After the delete, reading by ID answers Nothing, and 677 shows the member's Vidya row is
        ' gone.
        Assert.Null(lMember.GetConstituencyMemberByID(lMember.ConstituencyMemberID))
        Assert.Null(clsDataAccessFunctions.GetValue("SELECT VidId FROM Vidya WHERE VidId = " & lMember.ConstituencyMemberID))
    End Sub

    <Fact>
    Sub ConstituencyRulesAndFilters()
        Dim liOrg As Integer = NewOrganisation()
        Dim lType As VRConstituencyConstituencyType = NewConstituencyType(liOrg, Unique("Ward"))
        ' A duplicate name in the organisation gives 1 on create, but renaming another type onto
        ' it gives 5 on update (689). A missing organisation gives 3.
        Assert.Equal(1, NewConstituencyType(liOrg, lType.ConstituencyTypeName).VErr.Code)
        Assert.Equal(3, NewConstituencyType(999999, Unique("Ward")).VErr.Code)
        Dim lRenamed As VRConstituencyConstituencyType = lType.GetConstituencytypeByID(NewConstituencyType(liOrg, Unique("Ward")).ConstituencyTypeID)
        lRenamed.ConstituencyTypeName = lType.ConstituencyTypeName
        lRenamed.UpdateConstituencyType()
        Assert.Equal(5, lRenamed.VErr.Code)
        Dim lMember As New VRConstituencyConstituencyMember With {.OrgID = liOrg, .ConstituencyTypeID = lType.ConstituencyTypeID, .ConstituencyMemberName = "B", .ConstituencyMemberCode = "B1"}
        lMember.CreateConstituencyMember()
        ' A type that still has a member is refused with 37. A member whose type ID does not exist
        ' is refused with 4 (696).
        lType.DeleteConstituencyType()
        Assert.Equal(37, lType.VErr.Code)
        Dim lOrphan As New VRConstituencyConstituencyMember With {.OrgID = liOrg, .ConstituencyTypeID = 999999, .ConstituencyMemberName = "C"}
        lOrphan.CreateConstituencyMember()
        Assert.Equal(4, lOrphan.VErr.Code)

        ' The member's type has ConstituencyTypeNo 3. The sixth argument "3" finds the member, and
        ' "1" finds none.
        Assert.Equal(1, lMember.GetConstituencyMember(liOrg, , , , , "3").Rows.Count)
        Assert.Equal(0, lMember.GetConstituencyMember(liOrg, , , , , "1").Rows.Count)
        ' Arguments that carry a ';' and a second statement give Nothing, as does an unrecognised
        ' sixth argument to GetConstituencyType at 702.
        Assert.Null(lMember.GetConstituencyMember(liOrg, "1;DELETE FROM Person"))
        Assert.Null(lMember.GetConstituencyMember(liOrg, , , , , , "CM.MemberName; DROP TABLE Person"))
        Assert.Null(lType.GetConstituencyType(liOrg, , , , , "Nonsense"))

        EnsureOrganisationOne()
        Dim lsNew As String = Unique("Created")
        ' With organisation 1 in place, an unknown name creates a type and its new ID is answered,
        ' which 707 reads back.
        Dim lsId As String = lType.GetConstituencyTypeByName(lsNew, 2, 0)
        Assert.Equal(lsNew, CType(lType.GetConstituencytypeByID(CLng(lsId)), VRConstituencyConstituencyType).ConstituencyTypeName)
    End Sub
End Class
