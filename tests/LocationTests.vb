Imports CoServer
Imports RALNETEC.DataAccess
Imports Xunit

Public Class LocationTests
    ''' <summary>A location type: GetLocations lists only locations whose type is an object category.</summary>
    Private Function NewLocationType(ByVal piOrgId As Integer) As Integer
        Dim lCat As New ObjectCategory With {.CategoryName = Unique("Office"), .CategoryShortName = Unique("O"), .Description = "", .OrgID = piOrgId}
        lCat.CreateObjectCategory()
        ' CategoryID is filled by CreateObjectCategory and then used as a LocationType.
        Return lCat.CategoryID
    End Function

    Private Function NewLocation(ByVal piOrgId As Integer, ByVal piType As Integer, Optional ByVal piParent As Integer = 0, Optional ByVal psName As String = Nothing) As VRecordLocation
        Dim lsName As String = If(psName, Unique("Office"))
        ' The short name equals the name, so the duplicate test can reuse either one.
        Dim lLoc As New VRecordLocation With {.LocationName = lsName, .LocationShortName = lsName, .LocationType = piType, .OrgID = piOrgId,
            .GroupType = VRecordLocation.GROUP_TYPE.OFFICE, .ParentLocationID = piParent, .Status = VRecordLocation.STATUS_TYPE.CREATE}
        lLoc.CreateLocation()
        Assert.Null(lLoc.VErr)
        Return lLoc
    End Function

    Private Function Load(ByVal piId As Integer) As VRecordLocation
        Dim lLoc As New VRecordLocation
        ' GetLocationById fills this object, and a missing id leaves LocationID at 0.
        lLoc.GetLocationById(piId)
        Return lLoc
    End Function

    Private Function Ids(ByVal pdt As DataTable) As Integer()
        ' The ids are sorted, so asserts on this helper compare membership only.
        Return pdt.AsEnumerable().Select(Function(r) CInt(r("LocationID"))).OrderBy(Function(i) i).ToArray()
    End Function

    Private Function HistoryNames(ByVal piId As Integer) As String()
        ' History is ordered by its own ID, oldest first, so the arrays below read in write order.
        Return clsDataAccessFunctions.GetData("SELECT LocationName FROM Record$LocationHist WHERE LocationID = " & piId & " ORDER BY ID").Tables(0) _
            .AsEnumerable().Select(Function(r) CStr(r(0))).ToArray()
    End Function

    <Fact>
    Sub LocationIsCreatedWithHistoryAndConstituenciesUpdatedAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lWard As New VRConstituencyConstituencyType With {.OrgID = liOrg, .ConstituencyTypeName = Unique("Ward"), .ConstituencyType = 3}
        lWard.CreateConstituencyType()
        Dim lsName As String = Unique("Collectorate")
        ' AddConstituency joins the constituency type's id and, after "$", the type value 3 that
        ' the ward was given.
        Dim lNew As New VRecordLocation With {.LocationName = lsName, .LocationShortName = "COLL", .LocationType = NewLocationType(liOrg), .OrgID = liOrg,
            .Address = "Station Road", .FormationDate = New Date(2020, 4, 1), .Status = VRecordLocation.STATUS_TYPE.CREATE, .AddConstituency = lWard.ConstituencyTypeID & "$3"}
        lNew.CreateLocation()
        Assert.Null(lNew.VErr)
        Dim lLoc As VRecordLocation = Load(lNew.LocationID)
        Assert.Equal({lsName, "Station Road", "COLL"}, {lLoc.LocationName, lLoc.Address, lLoc.LocationShortName})
        Assert.Equal(New Date(2020, 4, 1), lLoc.FormationDate)
        ' The office's constituency row carries the ward type's name.
        Assert.Equal(lWard.ConstituencyTypeName, CStr(lLoc.GetOfficeConstituency(CStr(lLoc.LocationID)).Rows(0)("ConstituencyName")))

        ' An update appends a history row; ACTUAL_UPDATE overwrites the latest one.
        lLoc.LocationName = lsName & " East"
        ' UPDATE keeps the old history row and adds one with the new name.
        lLoc.Status = VRecordLocation.STATUS_TYPE.UPDATE
        lLoc.UpdateLocation()
        Assert.Null(lLoc.VErr)
        Assert.Equal({lsName, lsName & " East"}, HistoryNames(lLoc.LocationID))
        ' The row is reloaded so the next update starts from the stored state.
        lLoc = Load(lLoc.LocationID)
        lLoc.LocationName = lsName & " West"
        ' ACTUAL_UPDATE rewrites the latest history row, so there are still two names and the last
        ' one changes.
        lLoc.Status = VRecordLocation.STATUS_TYPE.ACTUAL_UPDATE
        lLoc.UpdateLocation()
        Assert.Equal({lsName, lsName & " West"}, HistoryNames(lLoc.LocationID))
        ' GetValue returns the count as a Long, and no history row for this location has a mapping
        ' id.
        Assert.Equal(0L, clsDataAccessFunctions.GetValue("SELECT COUNT(*) FROM Record$LocationHist WHERE LocMapID IS NOT NULL AND LocationID = " & lLoc.LocationID))
        Assert.Equal(lsName & " West", Load(lLoc.LocationID).LocationName)
        lLoc = Load(lLoc.LocationID)
        ' A constituency entry without its "$type" part rolls the update back.
        lLoc.AddConstituency = "12"
        lLoc.UpdateLocation()
        Assert.Equal(1, lLoc.VErr.Code)
        ' An empty AddConstituency skips the constituency step, so the update goes through.
        lLoc.AddConstituency = ""
        ' The jurisdiction is stored as the same comma list and read back unchanged.
        lLoc.Jurisdiction = "901,902"
        lLoc.UpdateLocation()
        Assert.Null(lLoc.VErr)
        Assert.Equal("901,902", Load(lLoc.LocationID).Jurisdiction)
        ' A NULL FormationOrderRef makes the load throw.
        clsDataAccessFunctions.UpdateData("UPDATE Record$Location SET FormationOrderRef = NULL WHERE LocationID = " & lLoc.LocationID)
        Assert.ThrowsAny(Of Exception)(Function() Load(lLoc.LocationID))

        ' Departments of other tests may name this ID as their head: MstPost writes a post's ID there.
        clsDataAccessFunctions.UpdateData("UPDATE Department SET DeptHeadID = 0 WHERE DeptHeadID = " & lLoc.LocationID)
        ' A successful delete also removes the location's history rows.
        lLoc.DeleteLocation()
        Assert.Null(lLoc.VErr)
        Assert.Empty(HistoryNames(lLoc.LocationID))
        ' A missing location loads as LocationID 0, not as an error.
        Assert.Equal(0, Load(lLoc.LocationID).LocationID)
    End Sub

    <Fact>
    Sub DuplicatesMissingOrganisationAndReferencesGiveTheirCodes()
        Dim liOrg As Integer = NewOrganisation()
        Dim liType As Integer = NewLocationType(liOrg)
        Dim lParent As VRecordLocation = NewLocation(liOrg, liType)
        Dim lChild As VRecordLocation = NewLocation(liOrg, liType, lParent.LocationID)
        ' GroupType 1 is given as a number here instead of through the enum.
        Dim lDup As New VRecordLocation With {.LocationName = lParent.LocationName, .LocationShortName = Unique("S"), .LocationType = liType, .OrgID = liOrg, .GroupType = 1}
        lDup.CreateLocation()
        Assert.Equal(5, lDup.VErr.Code)
        lDup = New VRecordLocation With {.LocationName = Unique("N"), .LocationShortName = lParent.LocationShortName, .LocationType = liType, .OrgID = liOrg, .GroupType = 1}
        lDup.CreateLocation()
        Assert.Equal(6, lDup.VErr.Code)
        ' This OrgID matches no organisation, so the create answers code 3.
        lDup = New VRecordLocation With {.LocationName = Unique("N"), .LocationShortName = Unique("S"), .LocationType = liType, .OrgID = 999999}
        lDup.CreateLocation()
        Assert.Equal(3, lDup.VErr.Code)

        ' A location with a child under it cannot be deleted, and the delete answers 38.
        lParent.DeleteLocation()
        Assert.Equal(38, lParent.VErr.Code)
        ' A person whose PostID is the child's id blocks its delete with code 44.
        Dim liPerson As Integer = NewPerson(Unique("clerk"), "pw", ", PostID", ", " & lChild.LocationID)
        lChild.DeleteLocation()
        Assert.Equal(44, lChild.VErr.Code)
        ' Clearing the PostID lets the next delete reach the department-head check.
        clsDataAccessFunctions.UpdateData("UPDATE Person SET PostID = 0 WHERE PersonId = " & liPerson)
        ' A department naming the location as its head blocks the delete with code 45.
        clsDataAccessFunctions.AddData("INSERT INTO Department (DeptName, OrgID, DeptHeadID) VALUES ('Works', " & liOrg & ", " & lChild.LocationID & ")")
        lChild.DeleteLocation()
        Assert.Equal(45, lChild.VErr.Code)
        Assert.Equal("Cannot delete this post. There is a reference with Department Head.", lChild.VErr.Description)
        Assert.Equal(lChild.LocationName, Load(lChild.LocationID).LocationName)
        Dim lOffice As VRecordLocation = NewLocation(liOrg, liType)
        ' A holiday tied to the office blocks its delete with code 30.
        Dim lHoliday As New VRecordHoliday With {.OrgID = liOrg, .HolidayDate = #1/26/2038#, .LocationID = lOffice.LocationID, .LocationName = "", .CityName = "", .Description = ""}
        lHoliday.CreateHoliday()
        lOffice.DeleteLocation()
        Assert.Equal(30, lOffice.VErr.Code)
        Dim lHeadOffice As VRecordLocation = NewLocation(liOrg, liType)
        ' A budget type created by this office blocks its delete with code 40.
        Dim lHead As New VRBudgetBudgetType With {.OrgID = liOrg, .BudgetTypeNumber = Unique("H"), .BudgetTypeName = "Head", .CreatedOfficeId = lHeadOffice.LocationID}
        lHead.CreateBudgetType()
        lHeadOffice.DeleteLocation()
        Assert.Equal(40, lHeadOffice.VErr.Code)
        Assert.Equal("Cannot delete record as there is a reference with BudgetType", lHeadOffice.VErr.Description)
    End Sub

    <Fact>
    Sub LocationsAreFoundByFiltersNameAndDivision()
        Dim liOrg As Integer = NewOrganisation()
        Dim liType As Integer = NewLocationType(liOrg)
        Dim lsTag As String = Unique("Taluka")
        Dim lTop As VRecordLocation = NewLocation(liOrg, liType, , "Top" & lsTag)
        Dim lA As VRecordLocation = NewLocation(liOrg, liType, lTop.LocationID, "A" & lsTag)
        Dim lB As VRecordLocation = NewLocation(liOrg, liType, lTop.LocationID, "B" & lsTag)
        Dim lLoc As New VRecordLocation
        ' The fifth argument filters by parent, so only the two children are returned.
        Assert.Equal({lA.LocationID, lB.LocationID}, Ids(lLoc.GetLocations(liOrg, , , , CStr(lTop.LocationID))))
        ' The type, sort column, descending flag and name text give the order Top, B, A, since T
        ' sorts above B and A.
        Dim ldt As DataTable = lLoc.GetLocations(liOrg, , CStr(liType), , , , , , , "Loc.LocationName", False, lsTag)
        Assert.Equal({"Top" & lsTag, "B" & lsTag, "A" & lsTag}, ldt.AsEnumerable().Select(Function(r) CStr(r("LocationName"))).ToArray())
        ' OptLevel is 1 for the top location and 2 for each child under it.
        Assert.Equal({1, 2, 2}, ldt.AsEnumerable().Select(Function(r) CInt(r("OptLevel"))).ToArray())
        ' With True the text must equal the whole name, so the full top name finds it and the bare
        ' tag finds nothing.
        Assert.Equal({lTop.LocationID}, Ids(lLoc.GetLocations(liOrg, , , , , , , , , , , "Top" & lsTag, True)))
        Assert.Empty(Ids(lLoc.GetLocations(liOrg, , , , , , , , , , , lsTag, True)))
        Assert.Empty(Ids(lLoc.GetLocations(NewOrganisation(), CStr(lA.LocationID))))
        ' A bad sort or id list makes GetLocations answer Nothing instead of throwing.
        Assert.Null(lLoc.GetLocations(liOrg, , , , , , , , , "LocationName; DROP TABLE Person"))
        Assert.Null(lLoc.GetLocations(liOrg, "1) OR (1=1"))

        ' Searching under the top location answers A's id as a string.
        Assert.Equal(CStr(lA.LocationID), lLoc.GetLocationByName(lA.LocationName, , , lTop.LocationID))
        EnsureOrganisationOne()
        ' The name does not exist, so GetLocationByName creates it and answers the new id. The
        ' seven-letter short name is stored with only its first five letters.
        Dim lsNewId As String = lLoc.GetLocationByName("C" & lsTag, "CTALUKA", liType, lTop.LocationID)
        Assert.Equal("CTALU", Load(CInt(lsNewId)).LocationShortName)

        ' A circle's divisions are its children of type 4; a division answers itself.
        Dim lCircle As VRecordLocation = NewLocation(liOrg, VRecordLocation.LOCATION_TYPE.CIRCLE)
        Dim lDivision As VRecordLocation = NewLocation(liOrg, VRecordLocation.LOCATION_TYPE.DIVISION, lCircle.LocationID)
        NewLocation(liOrg, VRecordLocation.LOCATION_TYPE.SUB_DIVISION, lCircle.LocationID)
        ' The sub-division under the circle is not a division, so only the division is returned.
        Assert.Equal({lDivision.LocationID}, Ids(lLoc.GetDivisions(liOrg, lCircle.LocationID)))
        ' Passing a division answers that division itself.
        Assert.Equal({lDivision.LocationID}, Ids(lLoc.GetDivisions(liOrg, lDivision.LocationID)))
    End Sub

    <Fact>
    Sub MappingIsReusedWhenEveryFieldMatches()
        Dim lLoc As New VRecordLocation
        Dim lsPin As String = Unique("411")
        ' Each part joins an id and a name with "$", and the call answers a mapping id above 0.
        Dim liFirst As Long = lLoc.GetLocationMappingID("27$Maharashtra", "5$Pune", "1$Haveli", "9$Pune", "3$Wagholi", "2$Haveli", "8$Wagholi", "4$Wagholi", "91$India", "+91", "020", lsPin)
        Assert.True(liFirst > 0)
        ' The same values in every field reuse the existing mapping.
        Assert.Equal(liFirst, lLoc.GetLocationMappingID("27$Maharashtra", "5$Pune", "1$Haveli", "9$Pune", "3$Wagholi", "2$Haveli", "8$Wagholi", "4$Wagholi", "91$India", "+91", "020", lsPin))
        ' Only the village part differs, and that alone yields a new mapping id.
        Dim liOther As Long = lLoc.GetLocationMappingID("27$Maharashtra", "5$Pune", "1$Haveli", "9$Pune", "3$Lohegaon", "2$Haveli", "8$Wagholi", "4$Wagholi", "91$India", "+91", "020", lsPin)
        Assert.NotEqual(liFirst, liOther)
        ' The two ids are read back together, and the row is picked by its ID.
        Dim lRow As DataRow = lLoc.GetLocationsOfMappingID(liFirst & "," & liOther).Select("ID = " & liOther)(0)
        ' The name half of each "$" pair becomes the name column, and the id half becomes the id
        ' column.
        Assert.Equal({"Lohegaon", "Maharashtra", lsPin}, {CStr(lRow("VillageName")), CStr(lRow("StateName")), CStr(lRow("PinCode"))})
        Assert.Equal(27, CInt(lRow("StateID")))
    End Sub

    <Fact>
    Sub JurisdictionJoinsTheLocationsUnderWithTheirStoredLists()
        Dim liOrg As Integer = NewOrganisation()
        Dim liType As Integer = NewLocationType(liOrg)
        Dim lOther As VRecordLocation = NewLocation(liOrg, liType)
        Dim lTop As VRecordLocation = NewLocation(liOrg, liType)
        ' The middle location stores the other location's id as its own jurisdiction list.
        Dim lMid As New VRecordLocation With {.LocationName = Unique("Circle"), .LocationShortName = Unique("C"), .LocationType = liType, .OrgID = liOrg,
            .ParentLocationID = lTop.LocationID, .Jurisdiction = CStr(lOther.LocationID)}
        lMid.CreateLocation()
        Dim lLow As VRecordLocation = NewLocation(liOrg, liType, lMid.LocationID)
        ' The circle's own, the division under it and its stored list; not the zone above it.
        Dim lsList As String = lLow.GetJurisdiction(liOrg, CStr(lMid.LocationID))
        ' Order is ignored: the answer holds the other location, the middle one and the one below
        ' it.
        Assert.Equal({lOther.LocationID, lMid.LocationID, lLow.LocationID}, lsList.Split(","c).Select(Function(s) CInt(s)).OrderBy(Function(i) i))
        ' The division stores no list of its own.
        Dim ldt As DataTable = lLow.GetJurisdictionDS(liOrg, lTop.LocationID)
        ' From the top, the set includes everything beneath it and the other location reached
        ' through the middle one's list.
        Assert.Equal({lOther.LocationID, lTop.LocationID, lMid.LocationID, lLow.LocationID}, Ids(ldt))
        ' The middle row's Jurisdiction column starts with its own id and then its stored list,
        ' and it is trimmed before comparing.
        Assert.Equal(lMid.LocationID & "," & lOther.LocationID, CStr(ldt.Select("LocationID = " & lMid.LocationID)(0)("Jurisdiction")).Trim())
        ' A location with no list shows only its own id.
        Assert.Equal(CStr(lLow.LocationID), CStr(ldt.Select("LocationID = " & lLow.LocationID)(0)("Jurisdiction")))
        ' A bad id text gives an empty string instead of a list.
        Assert.Equal("", lLow.GetJurisdiction(liOrg, "1;DROP TABLE Person"))
    End Sub

    <Fact>
    Sub HierarchyAnswersRelativesRefusesCyclesAndFollowsAMove()
        Dim liOrg As Integer = NewOrganisation()
        Dim liType As Integer = NewLocationType(liOrg)
        Dim lTop As VRecordLocation = NewLocation(liOrg, liType)
        Dim lMid As VRecordLocation = NewLocation(liOrg, liType, lTop.LocationID)
        Dim lLow As VRecordLocation = NewLocation(liOrg, liType, lMid.LocationID)
        Dim lOther As VRecordLocation = NewLocation(liOrg, liType)
        ' Each direction includes the starting location itself: GetParent goes down from the top,
        ' and GetChild goes up from the lowest.
        Assert.Equal({lTop.LocationID, lMid.LocationID, lLow.LocationID}, Ids(lTop.GetRelative(CStr(lTop.LocationID), clsEnums.TypeofHierarchy.GetParent, 0)))
        Assert.Equal({lTop.LocationID, lMid.LocationID, lLow.LocationID}, Ids(lTop.GetRelative(CStr(lLow.LocationID), clsEnums.TypeofHierarchy.GetChild, 0)))
        ' The result is True when the second location lies below the first.
        Assert.True(lTop.ChkCyclicRef(lTop.LocationID, lLow.LocationID))
        Assert.False(lTop.ChkCyclicRef(lLow.LocationID, lTop.LocationID))

        Dim lMove As VRecordLocation = Load(lMid.LocationID)
        lMove.ParentLocationID = lOther.LocationID
        ' Moving the middle location carries the lowest one with it.
        lMove.UpdateLocation()
        Assert.Null(lMove.VErr)
        Assert.Equal({lMid.LocationID, lLow.LocationID, lOther.LocationID}, Ids(lTop.GetRelative(CStr(lOther.LocationID), clsEnums.TypeofHierarchy.GetParent, 0)))
        ' After the move, the top location has nothing below it.
        Assert.Equal({lTop.LocationID}, Ids(lTop.GetRelative(CStr(lTop.LocationID), clsEnums.TypeofHierarchy.GetParent, 0)))
        ' The lowest location is still at level 3, because the new parent is itself at the top:
        ' other is 1, middle is 2 and lowest is 3.
        Assert.Equal(3, CInt(lTop.GetLocations(liOrg, CStr(lLow.LocationID)).Rows(0)("OptLevel")))
    End Sub
End Class
