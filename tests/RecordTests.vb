Imports CoServer
Imports CSWorkFlow
Imports RALNETEC.DataAccess
Imports Xunit

''' <summary>The record base (Vidya, VRecord, record flows) and the record masters.</summary>
Public Class RecordTests

    ''' <summary>A caller's own record kind, as VRecordBudget expects one.</summary>
    Private Class FlowRecord
        Inherits VRecord
        ''' <summary>
        ''' Public wrappers let the tests call the base record's create, update and delete directly.
        ''' The record kind adds no fields of its own, so only what VRecord itself stores is
        ''' exercised.
        ''' </summary>
        Sub Create()
            CreateRecord()
        End Sub
        Sub Update()
            UpdaeRecord()
        End Sub
        Sub Delete()
            DeleteRecord()
        End Sub
    End Class

    ''' <summary>
    ''' Every flow shares the same outward number, dates and order, and only InwardNo differs.
    ''' Read-back order and the count of stored flows can therefore be checked by inward number
    ''' alone.
    ''' </summary>
    Friend Shared Function NewFlow(ByVal psInwardNo As String) As VRecordFlow
        Return New VRecordFlow With {.InwardNo = psInwardNo, .OutwardNo = "OUT", .InwardDate = #3/1/2026#, .OutwardDate = #3/2/2026#, .FlowOrder = 1}
    End Function

    ''' <summary>
    ''' Used only with COUNT(*) queries, which return exactly one row, so the scalar always exists
    ''' to be converted.
    ''' </summary>
    Private Shared Function Count(ByVal psSql As String) As Integer
        Return CInt(clsDataAccessFunctions.GetValue(psSql))
    End Function

    ''' <summary>
    ''' Keeps the table's row order, so comparing the result with an array checks both the order and
    ''' that no extra rows came back.
    ''' </summary>
    Private Shared Function Ids(ByVal pdt As DataTable, ByVal psColumn As String) As Integer()
        Return pdt.AsEnumerable().Select(Function(r) CInt(r(psColumn))).ToArray()
    End Function

    ''' <summary>
    ''' The tests expect 1 after a successful create and 0 after a delete or a refused create. That
    ''' shows each record has exactly one Vidya row keyed by its LeafID.
    ''' </summary>
    Private Shared Function VidyaRows(ByVal piId As Integer) As Integer
        Return Count("SELECT COUNT(*) FROM Vidya WHERE VidId = " & piId)
    End Function

    ''' <summary>
    ''' VErr is not asserted here, so the duplicate-name tests can inspect the error a refused
    ''' create leaves. Without a name, a fresh unique one is used, and the flag defaults to the
    ''' class type.
    ''' </summary>
    Private Shared Function NewMisc(ByVal piOrg As Integer, Optional ByVal piParent As Integer = 0, Optional ByVal psName As String = Nothing, Optional ByVal pbtFlag As Byte = VRecordMisc.MISC_TYPE.CLASS_TYPE) As VRecordMisc
        Dim lMisc As New VRecordMisc With {.OrgID = piOrg, .MiscName = If(psName, Unique("Misc")), .MiscCode = "C", .Remarks = "", .Flag = pbtFlag}
        lMisc.ParentID = piParent
        lMisc.CreateMisc()
        Return lMisc
    End Function

    ''' <summary>
    ''' Asserts the create succeeded, so every caller starts from a stored stream. ModifiedOn is
    ''' fixed so a later test can check that an update keeps it.
    ''' </summary>
    Private Shared Function NewStream(ByVal piOrg As Integer, Optional ByVal piParent As Integer = 0) As VRecordStream
        Dim lStream As New VRecordStream With {.OrgID = piOrg, .StreamName = Unique("Science"), .StreamType = "UG", .ModifiedOn = #3/15/2026#}
        lStream.ParentID = piParent
        lStream.CreateStream()
        Assert.Null(lStream.VErr)
        Return lStream
    End Function

    ''' <summary>
    ''' Asserts success, so tests that need a pay commission to refer to always get a stored one.
    ''' </summary>
    Private Shared Function NewPayCommission(ByVal piOrg As Integer) As VRecordPayCommission
        Dim lPc As New VRecordPayCommission With {.OrgID = piOrg, .PayCommissionName = Unique("Sixth"), .EffectiveDate = #1/1/2006#, .TillDate = #12/31/2015#, .Status = 1}
        lPc.CreatePayCommission()
        Assert.Null(lPc.VErr)
        Return lPc
    End Function

    ''' <summary>
    ''' Does not assert VErr, so tests can check the codes a refused create returns. The short name
    ''' is the first four characters of the name.
    ''' </summary>
    Private Shared Function NewReligion(ByVal piOrg As Integer, ByVal psName As String, Optional ByVal pbtType As Byte = VRecordReligion.RELIGION_TYPE.RELIGION) As VRecordReligion
        Dim lReligion As New VRecordReligion With {.OrgID = piOrg, .ReligionName = psName, .ReligionShortName = Left(psName, 4), .ReligionType = pbtType,
                                                   .ApplicableDate = #1/1/2026#, .PercentOfReservation = 7.5, .Status = 1, .Remark = ""}
        lReligion.CreateReligion()
        Return lReligion
    End Function

    <Fact>
    Sub RecordFlowsAreWrittenOnlyWhenRequiredReadBackAndRemovedWithTheRecord()
        ' RecordFlowRequired is left unset here, so the attached flow should not be written.
        Dim lNotRequired As New FlowRecord With {.RecordFlows = New ArrayList From {NewFlow("IN-0")}}
        lNotRequired.Create()
        Assert.Empty(New FlowRecord With {.LeafID = lNotRequired.LeafID}.RecordFlows)

        Dim lRecord As New FlowRecord With {.RecordFlowRequired = True, .RecordFlows = New ArrayList From {NewFlow("IN-1"), NewFlow("IN-2")}}
        lRecord.Create()
        ' The create, made outside any transaction of the caller, leaves none open behind it.
        Dim lbOpened As Boolean = clsDataAccessFunctions.BeginTrans("DataSource")
        Dim lbNoneWasOpen As Boolean = lbOpened
        ' The flag from BeginTrans is passed back so the rollback ends only the transaction this
        ' probe opened. Nothing is written by the probe.
        clsDataAccessFunctions.RollBackTrans(lbOpened, "DataSource")
        Assert.True(lbNoneWasOpen)
        ' The flow rows are extra; the record still has its single Vidya row.
        Assert.Equal(1, VidyaRows(lRecord.LeafID))

        Dim lRead As New FlowRecord With {.LeafID = lRecord.LeafID, .RecordFlowRequired = True}
        ' Flows come back in the order they were added to the list.
        Assert.Equal({"IN-1", "IN-2"}, lRead.RecordFlows.Cast(Of VRecordFlow).Select(Function(f) f.InwardNo).ToArray())
        Assert.Equal(#3/2/2026#, CType(lRead.RecordFlows(0), VRecordFlow).OutwardDate)
        lRead.RecordFlows.Add(NewFlow("IN-3"))
        lRead.Update()
        ' The count is 3, not 5. The update stored the appended flow without writing the two
        ' existing ones a second time.
        Assert.Equal(3, New FlowRecord With {.LeafID = lRecord.LeafID}.RecordFlows.Count)

        ' Delete works from an object that holds nothing but the LeafID. Both the record's flow
        ' rows and its Vidya row go with it.
        Call New FlowRecord With {.LeafID = lRecord.LeafID}.Delete()
        Assert.Equal(0, Count("SELECT COUNT(*) FROM Record_Flow WHERE RecId = " & lRecord.LeafID))
        Assert.Equal(0, VidyaRows(lRecord.LeafID))
    End Sub

    <Fact>
    Sub AllowanceIsCreatedReadUpdatedListedAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lAllowance As New VRecordAllowance With {.OrgID = liOrg, .Amount = 1250.5, .PayMode = 2, .CityClass = 1, .Remarks = "HRA",
                                                      .ValidFromDate = #1/1/2026#, .ValidTillDate = #12/31/2026#, .Flag = 1, .ModifiedOn = #1/15/2026#}
        lAllowance.CreateAllowance()
        Assert.Null(lAllowance.VErr)
        ' GetAllowanceByID returns a separate object filled from the stored row, so the asserts
        ' below check the round trip rather than the fields set above.
        Dim lRead As VRecordAllowance = lAllowance.GetAllowanceByID(lAllowance.LeafID)
        Assert.Equal(1250.5, lRead.Amount)
        Assert.Equal(#1/15/2026#, lRead.ModifiedOn)
        Assert.Equal("HRA", lRead.Remarks)
        lRead.Amount = 900
        lRead.UpdateAllowance()
        Assert.Null(lRead.VErr)
        ' Reading through the original object shows the update reached the store.
        Assert.Equal(900.0, lAllowance.GetAllowanceByID(lAllowance.LeafID).Amount)
        ' The filter values are passed as strings. A valid-from filter one day before the stored 1
        ' Jan 2026 still returns the row, and the pay mode filter matches on the value 2.
        Assert.Equal({lAllowance.LeafID}, Ids(lAllowance.GetAllowance(liOrg, psPayMode:="2", psValidFromDate:="2025-12-31"), "AllowanceID"))
        Assert.Empty(lAllowance.GetAllowance(liOrg, psPayMode:="3").Rows)
        ' A failing list or a row that cannot be read raises; neither reads as "no data".
        Assert.ThrowsAny(Of Exception)(Function() lAllowance.GetAllowance(liOrg, psPayMode:="x"))
        clsDataAccessFunctions.UpdateData("UPDATE Record$Allowance SET Remarks = NULL WHERE AllowanceID = " & lAllowance.LeafID)
        Assert.ThrowsAny(Of Exception)(Function() lAllowance.GetAllowanceByID(lAllowance.LeafID))
        lRead.DeleteAllowance()
        Assert.Null(lRead.VErr)
        ' After the delete the id no longer exists, and the lookup returns Nothing instead of
        ' raising.
        Assert.Null(lAllowance.GetAllowanceByID(lAllowance.LeafID))
        Assert.Equal(0, VidyaRows(lAllowance.LeafID))
    End Sub

    <Fact>
    Sub CadreIsCreatedReadUpdatedListedAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lCadre As New VRecordCadre With {.OrgID = liOrg, .CadreName = Unique("Engineering"), .CadreShortName = "ENG", .Status = 1, .ModifiedOn = #1/15/2026#}
        lCadre.CreateCadre()
        Assert.Null(lCadre.VErr)
        Dim lRead As VRecordCadre = lCadre.GetCadreByID(lCadre.LeafID)
        Assert.Equal(lCadre.CadreName, lRead.CadreName)
        Assert.Equal(#1/15/2026#, lRead.ModifiedOn)
        lRead.CadreShortName = "ENGG"
        lRead.UpdateCadre()
        Assert.Null(lRead.VErr)
        ' The short name is stored as "ENGG" but matched by "engg", so this filter ignores case.
        Assert.Equal({lCadre.LeafID}, Ids(lCadre.GetCadre(liOrg, psCadreShortName:="engg"), "CadreID"))
        ' An unknown sort column raises rather than falling back to some default order.
        Assert.ThrowsAny(Of Exception)(Function() lCadre.GetCadre(liOrg, psSortOn:="NoSuchColumn"))
        clsDataAccessFunctions.UpdateData("UPDATE Record$Cadre SET CadreShortName = NULL WHERE CadreID = " & lCadre.LeafID)
        Assert.ThrowsAny(Of Exception)(Function() lCadre.GetCadreByID(lCadre.LeafID))
        lRead.DeleteCadre()
        Assert.Null(lRead.VErr)
        Assert.Null(lCadre.GetCadreByID(lCadre.LeafID))
        Assert.Equal(0, VidyaRows(lCadre.LeafID))
    End Sub

    <Fact>
    Sub DepartmentExamIsCreatedReadUpdatedListedAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lExam As New VRecordDepartmentExam With {.OrgID = liOrg, .DeptExamName = Unique("Accounts"), .ExamType = 2, .IsGazetted = True,
                                                      .Subjects = "Audit", .FromDate = #2/1/2026#, .ToDate = #2/10/2026#, .Status = 1, .ModifiedOn = #1/15/2026#}
        lExam.CreateDepartmentExam()
        Assert.Null(lExam.VErr)
        Dim lRead As VRecordDepartmentExam = lExam.GetDepartmentExamById(lExam.LeafID)
        Assert.True(lRead.IsGazetted)
        Assert.Equal(#1/15/2026#, lRead.ModifiedOn)
        ' DesignationID was never set and reads back as 0.
        Assert.Equal(0, lRead.DesignationID)
        lRead.Subjects = "Audit, Budget"
        ' The update method is called by its name as declared.
        lRead.UpdateDepartmemtExam()
        Assert.Null(lRead.VErr)
        Assert.Equal("Audit, Budget", lExam.GetDepartmentExamById(lExam.LeafID).Subjects)
        ' The exam runs 1–10 Feb, which lies inside the 1 Jan–28 Feb range given, so it is listed.
        Assert.Equal({lExam.LeafID}, Ids(lExam.GetDepartmentExam(liOrg, psFromDate:="2026-01-01", psToDate:="2026-02-28"), "DeptExamID"))
        ' With only a to-date of 5 Feb, the exam ending 10 Feb is left out.
        Assert.Empty(lExam.GetDepartmentExam(liOrg, psToDate:="2026-02-05").Rows)
        lRead.DeleteDepartmentExam()
        Assert.Null(lRead.VErr)
        Assert.Null(lExam.GetDepartmentExamById(lExam.LeafID))
    End Sub

    <Fact>
    Sub GISIsCreatedReadUpdatedListedWithItsClassAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lClass As VRecordMisc = NewMisc(liOrg)
        ' The class comes from a misc record of the class type, and the GIS row refers to it by
        ' its LeafID.
        Dim lGIS As New VRecordGIS With {.OrgID = liOrg, .EmpClassID = lClass.LeafID, .CompRate = "60", .PremiumRate = "40", .Remarks = "",
                                          .ValidFromDate = #4/1/2026#, .ValidTillDate = #3/31/2027#, .Status = 1, .ModifiedOn = #1/15/2026#}
        lGIS.CreateGIS()
        Assert.Null(lGIS.VErr)
        Dim lRead As VRecordGIS = lGIS.GetGISByID(lGIS.LeafID)
        Assert.Equal("60", lRead.CompRate)
        Assert.Equal(#1/15/2026#, lRead.ModifiedOn)
        lRead.PremiumRate = "45"
        lRead.UpdateGIS()
        Assert.Null(lRead.VErr)
        ' A valid-till filter of 1 Jan 2027 still returns the row stored as valid till 31 Mar
        ' 2027.
        Dim ldt As DataTable = lGIS.GetGIS(liOrg, psEmpClassID:=CStr(lClass.LeafID), psValidTillDate:="2027-01-01")
        Assert.Equal({lGIS.LeafID}, Ids(ldt, "GISID"))
        Assert.Equal("45", CStr(ldt.Rows(0)("PremiumRate")))
        ' The list carries the class's name from the misc record alongside the GIS columns.
        Assert.Equal(lClass.MiscName, CStr(ldt.Rows(0)("ClassName")))
        clsDataAccessFunctions.UpdateData("UPDATE Record$GIS SET Remarks = NULL WHERE GISID = " & lGIS.LeafID)
        Assert.ThrowsAny(Of Exception)(Function() lGIS.GetGISByID(lGIS.LeafID))
        lRead.DeleteGIS()
        Assert.Null(lRead.VErr)
        Assert.Null(lGIS.GetGISByID(lGIS.LeafID))
    End Sub

    <Fact>
    Sub GPFSeriesWithoutLocationIsCreatedReadUpdatedListedAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lSeries As New VRecordGPFSeries With {.OrgID = liOrg, .GPFSeriesName = Unique("PWD"), .Remarks = "", .Status = 1, .ModifiedOn = #1/15/2026#}
        lSeries.CreateGPFSeries()
        Assert.Null(lSeries.VErr)
        Dim lRead As VRecordGPFSeries = lSeries.GetGPFSeriesByID(lSeries.LeafID)
        ' No location was given, and it reads back as 0.
        Assert.Equal(0, lRead.LocationID)
        Assert.Equal(#1/15/2026#, lRead.ModifiedOn)
        ' The series id is the same value as LeafID.
        Assert.Equal(lSeries.LeafID, lRead.GPFSeriesID)
        lRead.Remarks = "Public works"
        lRead.UpdateGPFSeries()
        Assert.Null(lRead.VErr)
        Dim ldt As DataTable = lSeries.GetGPFSeries(liOrg, psGPFSeriesName:=lSeries.GPFSeriesName)
        Assert.Equal({lSeries.LeafID}, Ids(ldt, "GPFSeriesID"))
        Assert.Equal("Public works", CStr(ldt.Rows(0)("Remarks")))
        lRead.DeleteGPFSeries()
        Assert.Null(lRead.VErr)
        Assert.Null(lSeries.GetGPFSeriesByID(lSeries.LeafID))
    End Sub

    <Fact>
    Sub GPFSeriesIsListedByLocationAndStatus()
        Dim liOrg As Integer = NewOrganisation()
        Dim liOffice As Integer = NewOffice()
        Dim lSeries As New VRecordGPFSeries With {.OrgID = liOrg, .GPFSeriesName = Unique("PWD"), .LocationID = liOffice, .Remarks = "", .Status = 1}
        lSeries.CreateGPFSeries()
        ' Location and status filters can be combined, and each is passed as text.
        Assert.Equal({lSeries.LeafID}, Ids(lSeries.GetGPFSeries(liOrg, psLocationID:=CStr(liOffice), psStatus:="1"), "GPFSeriesID"))
        Dim liOtherOffice As Integer = NewOffice()
        Dim lOther As New VRecordGPFSeries With {.OrgID = liOrg, .GPFSeriesName = Unique("PWD"), .LocationID = liOtherOffice, .Remarks = "", .Status = 1}
        lOther.CreateGPFSeries()
        ' The location filter takes a comma-separated list of ids. The sort key names the column
        ' by its alias GS within the list query, and the rows come back ordered by id, so the
        ' series created first is listed first.
        Assert.Equal({lSeries.LeafID, lOther.LeafID}, Ids(lSeries.GetGPFSeries(liOrg, psLocationID:=liOffice & "," & liOtherOffice, psSortOn:="GS.GPFSeriesID"), "GPFSeriesID"))
    End Sub

    <Fact>
    Sub HolidayIsCreatedReadUpdatedListedByMonthYearAndOfficeAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim liPune As Integer = NewOffice()
        Dim lAugust As New VRecordHoliday With {.OrgID = liOrg, .HolidayDate = #8/15/2037#, .LocationCriteria = 1, .LocationID = liPune, .LocationName = "Pune",
                                                 .HolidayType = 1, .CityName = "Pune", .Description = "Independence Day", .Status = 1, .ModifiedOn = #1/15/2037#}
        lAugust.CreateHoliday()
        Assert.Null(lAugust.VErr)
        Dim lOctober As New VRecordHoliday With {.OrgID = liOrg, .HolidayDate = #10/2/2037#, .LocationCriteria = 1, .LocationName = "",
                                                  .HolidayType = 1, .CityName = "Pune", .Description = "Gandhi Jayanti", .Status = 1}
        lOctober.CreateHoliday()
        Dim lRead As VRecordHoliday = lAugust.GetHolidayById(lAugust.LeafID)
        Assert.Equal(liPune, lRead.LocationID)
        Assert.Equal(#1/15/2037#, lRead.ModifiedOn)
        Assert.Equal(0, lAugust.GetHolidayById(lOctober.LeafID).LocationID)
        lRead.Description = "Swatantrata Diwas"
        lRead.UpdateHoliday()
        Assert.Null(lRead.VErr)
        Assert.Equal("Swatantrata Diwas", lAugust.GetHolidayById(lAugust.LeafID).Description)
        ' Month and year filter on the holiday date: 15 Aug 2037 matches month 8 of 2037, and the
        ' same month of 2036 gives nothing.
        Assert.Equal({lAugust.LeafID}, Ids(lAugust.GetHoliday(liOrg, psMonth:="8", psYear:="2037"), "HolidayID"))
        Assert.Empty(lAugust.GetHoliday(liOrg, psMonth:="8", psYear:="2036").Rows)
        ' The location name filter matches "pune" against "Pune". The October holiday, with an
        ' empty location name, is left out.
        Assert.Equal({lAugust.LeafID}, Ids(lAugust.GetHoliday(liOrg, psLocationID:=CStr(liPune), psLocationName:="pune"), "HolidayID"))
        ' With pbSortOrder set to False, the later October date comes before August, so the order
        ' is by descending date.
        Assert.Equal({lOctober.LeafID, lAugust.LeafID}, Ids(lAugust.GetHoliday(liOrg, psYear:="2037", pbSortOrder:=False), "HolidayID"))
        lRead.DeleteHoliday()
        Assert.Null(lRead.VErr)
        Assert.Null(lAugust.GetHolidayById(lAugust.LeafID))
    End Sub

    <Fact>
    Sub LeaveIsCreatedReadUpdatedListedAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lLeave As New VRecordLeave With {.OrgID = liOrg, .LeaveName = Unique("Earned"), .LeaveShortName = "EL", .Entitlement = 30, .Remarks = "",
                                              .ApplicableFromDate = #1/1/2026#, .ApplicableToDate = #12/31/2030#, .Status = 1, .LeavesPerYear = 12.5,
                                              .NoOfTimesPerYear = 3, .Encashable = 1}
        lLeave.CreateLeave()
        Assert.Null(lLeave.VErr)
        Dim lRead As VRecordLeave = lLeave.GetLeaveByID(lLeave.LeafID)
        ' LeavesPerYear is a Single, so the expected value is written as 12.5F to compare like
        ' with like.
        Assert.Equal(12.5F, lRead.LeavesPerYear)
        Assert.Equal(30, lRead.Entitlement)
        lRead.Entitlement = 45
        lRead.UpdateLeave()
        Assert.Null(lRead.VErr)
        ' The entitlement filter takes a comma-separated list, and 45 is one of the values given.
        Assert.Equal({lLeave.LeafID}, Ids(lLeave.GetLeave(liOrg, psEntitlement:="45, 46"), "LeaveID"))
        Assert.Empty(lLeave.GetLeave(liOrg, psEntitlement:="30").Rows)
        ' A value that is not a number makes the list raise instead of returning no rows.
        Assert.ThrowsAny(Of Exception)(Function() lLeave.GetLeave(liOrg, psEntitlement:="30 days"))
        clsDataAccessFunctions.UpdateData("UPDATE Record$Leave SET Remarks = NULL WHERE LeaveID = " & lLeave.LeafID)
        Assert.ThrowsAny(Of Exception)(Function() lLeave.GetLeaveByID(lLeave.LeafID))
        lRead.DeleteLeave()
        Assert.Null(lRead.VErr)
        Assert.Null(lLeave.GetLeaveByID(lLeave.LeafID))
    End Sub

    <Fact>
    Sub MiscIsCreatedReadUpdatedListedUnderItsParentAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lParent As VRecordMisc = NewMisc(liOrg, psName:=Unique("Training"), pbtFlag:=VRecordMisc.MISC_TYPE.TRAINING_INSTITUTE)
        Dim lChild As VRecordMisc = NewMisc(liOrg, lParent.LeafID, pbtFlag:=VRecordMisc.MISC_TYPE.TRAINING_INSTITUTE)
        Assert.Null(lChild.VErr)
        Dim lRead As VRecordMisc = lChild.GetMiscByID(lChild.LeafID)
        Assert.Equal(lParent.LeafID, lRead.ParentID)
        lRead.Remarks = "Nagpur"
        lRead.UpdateMisc()
        Assert.Null(lRead.VErr)
        ' Filtering on the parent id returns the child row with its parent's name joined in.
        Dim ldt As DataTable = lChild.GetMisc(liOrg, psParentID:=CStr(lParent.LeafID))
        Assert.Equal({lChild.LeafID}, Ids(ldt, "MiscID"))
        Assert.Equal("Nagpur", CStr(ldt.Rows(0)("Remarks")))
        Assert.Equal(lParent.MiscName, CStr(ldt.Rows(0)("ParentMiscName")))
        lRead.DeleteMisc()
        Assert.Null(lRead.VErr)
        Assert.Null(lChild.GetMiscByID(lChild.LeafID))
    End Sub

    <Fact>
    Sub PayCommissionIsCreatedReadUpdatedListedAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lPc As VRecordPayCommission = NewPayCommission(liOrg)
        Dim lRead As VRecordPayCommission = lPc.GetPayCommissionByID(lPc.LeafID)
        Assert.Equal(#1/1/2006#, lRead.EffectiveDate)
        lRead.TillDate = #12/31/2016#
        lRead.UpdatePayCommission()
        Assert.Null(lRead.VErr)
        ' The list method is called by its name as declared. A till-date filter of 1 Jun 2016
        ' returns the commission now valid till 31 Dec 2016, while 1 Jan 2017 leaves it out.
        Assert.Equal({lPc.LeafID}, Ids(lPc.GetPayCommssion(liOrg, psTillDate:="2016-06-01"), "PayCommissionID"))
        Assert.Empty(lPc.GetPayCommssion(liOrg, psTillDate:="2017-01-01").Rows)
        ' A sort key with a direction appended raises.
        Assert.ThrowsAny(Of Exception)(Function() lPc.GetPayCommssion(liOrg, psSortOn:="PayCommissionName DESC"))
        ' A NULL TillDate makes the read by id raise.
        clsDataAccessFunctions.UpdateData("UPDATE Record$PayCommission SET TillDate = NULL WHERE PayCommissionID = " & lPc.LeafID)
        Assert.ThrowsAny(Of Exception)(Function() lPc.GetPayCommissionByID(lPc.LeafID))
        lRead.DeletePayCommission()
        Assert.Null(lRead.VErr)
        Assert.Null(lPc.GetPayCommissionByID(lPc.LeafID))
    End Sub

    <Fact>
    Sub QualificationIsCreatedReadUpdatedListedByStreamAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lArts As VRecordStream = NewStream(liOrg)
        Dim lScience As VRecordStream = NewStream(liOrg)
        Dim lQualification As New VRecordQualification With {.OrgID = liOrg, .QualificationType = "Graduate", .StreamID = lArts.LeafID, .Status = 1}
        lQualification.CreateQualification()
        Assert.Null(lQualification.VErr)
        Dim lRead As VRecordQualification = lQualification.GetQualificationByID(lQualification.LeafID)
        Assert.Equal(lArts.LeafID, lRead.StreamID)
        lRead.StreamID = lScience.LeafID
        lRead.UpdateQualification()
        Assert.Null(lRead.VErr)
        Assert.Equal({lQualification.LeafID}, Ids(lQualification.GetQualification(liOrg, psStreamID:=CStr(lScience.LeafID)), "QualificationID"))
        Assert.Empty(lQualification.GetQualification(liOrg, psStreamID:=CStr(lArts.LeafID)).Rows)
        lRead.DeleteQualification()
        Assert.Null(lRead.VErr)
        Assert.Null(lQualification.GetQualificationByID(lQualification.LeafID))
    End Sub

    <Fact>
    Sub ReligionKeepsAHistoryRowPerChangeAndCannotBeDeletedWhilePersonsHoldIt()
        Dim liOrg As Integer = NewOrganisation()
        Dim lReligion As VRecordReligion = NewReligion(liOrg, Unique("Jain"))
        Assert.Null(lReligion.VErr)
        Dim lsHistory As String = "SELECT COUNT(*) FROM Record$ReligionHist WHERE ReligionID = " & lReligion.LeafID
        ' Creating a religion writes one history row.
        Assert.Equal(1, Count(lsHistory))

        Dim lRead As VRecordReligion = lReligion.GetReligionById(lReligion.LeafID)
        ' An update with nothing changed adds no history row.
        lRead.UpdateReligion()
        Assert.Equal(1, Count(lsHistory))
        lRead.ReligionShortName = "JN"
        ' Changing the short name adds a second history row.
        lRead.UpdateReligion()
        Assert.Null(lRead.VErr)
        Assert.Equal(2, Count(lsHistory))
        lRead = lReligion.GetReligionById(lReligion.LeafID)
        Assert.Equal("JN", lRead.ReligionShortName)
        lRead.ReligionShortName = "JAIN"
        ' With this status the update changes the latest history row in place. The count stays 2,
        ' and the newest row, read first by ORDER BY ID DESC, holds "JAIN".
        lRead.Status = VRecordReligion.STATUS_TYPE.ACTUAL_UPDATE
        lRead.UpdateReligion()
        Assert.Equal(2, Count(lsHistory))
        Assert.Equal("JAIN", CStr(clsDataAccessFunctions.GetValue("SELECT ShortName FROM Record$ReligionHist WHERE ReligionID = " & lReligion.LeafID & " ORDER BY ID DESC")))
        ' The short name filter ignores case: "jain" finds the stored "JAIN".
        Assert.Equal({lReligion.LeafID}, Ids(lReligion.GetReligion(liOrg, psShortName:="jain", psReligionType:="1"), "ReligionID"))
        Dim lBlank As VRecordReligion = NewReligion(liOrg, Unique("Parsi"))
        clsDataAccessFunctions.UpdateData("UPDATE Record$Religion SET Remark = NULL WHERE ReligionID = " & lBlank.LeafID)
        Assert.ThrowsAny(Of Exception)(Function() lReligion.GetReligionById(lBlank.LeafID))

        ' The extra column and value make the new person row refer to this religion, which is what
        ' blocks the delete below.
        Dim liPerson As Integer = NewPerson(Unique("devotee"), "pw", ", ReleigionId", ", " & lReligion.LeafID)
        lRead.DeleteReligion()
        ' The delete is refused with code 41 while a person row refers to the religion.
        Assert.Equal(41, lRead.VErr.Code)
        clsDataAccessFunctions.UpdateData("UPDATE Person SET ReleigionId = NULL WHERE PersonId = " & liPerson)
        ' The religion is read again before retrying, so the retry starts from an object without
        ' the earlier error.
        lRead = lReligion.GetReligionById(lReligion.LeafID)
        lRead.DeleteReligion()
        Assert.Null(lRead.VErr)
        Assert.Null(lReligion.GetReligionById(lReligion.LeafID))
        ' Deleting the religion also removes all of its history rows.
        Assert.Equal(0, Count(lsHistory))
    End Sub

    <Fact>
    Sub ScaleIsCreatedReadUpdatedListedByPayCommissionAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lPc As VRecordPayCommission = NewPayCommission(liOrg)
        Dim lScale As New VRecordScale With {.OrgID = liOrg, .PayCommissionID = lPc.LeafID, .StartBasic = "5200", .Increment1 = "100", .EndBasic = "20200", .Status = 1}
        lScale.CreateScale()
        Assert.Null(lScale.VErr)
        Dim lRead As VRecordScale = lScale.GetScaleByID(lScale.LeafID)
        Assert.Equal("5200", lRead.StartBasic)
        Assert.Equal("", lRead.Basic4)
        lRead.EndBasic = "20300"
        lRead.UpdateScale()
        Assert.Null(lRead.VErr)
        ' The list is filtered by the pay commission the scale belongs to.
        Dim ldt As DataTable = lScale.GetScale(liOrg, psPayCommissionID:=CStr(lPc.LeafID))
        Assert.Equal({lScale.LeafID}, Ids(ldt, "ScaleID"))
        Assert.Equal("20300", CStr(ldt.Rows(0)("EndBasic")))
        clsDataAccessFunctions.UpdateData("UPDATE Record$Scale SET Basic4 = NULL WHERE ScaleID = " & lScale.LeafID)
        Assert.ThrowsAny(Of Exception)(Function() lScale.GetScaleByID(lScale.LeafID))
        lRead.DeleteScale()
        Assert.Null(lRead.VErr)
        Assert.Null(lScale.GetScaleByID(lScale.LeafID))
    End Sub

    <Fact>
    Sub StreamIsCreatedReadUpdatedListedUnderItsParentAndDeleted()
        Dim liOrg As Integer = NewOrganisation()
        Dim lParent As VRecordStream = NewStream(liOrg)
        Dim lStream As VRecordStream = NewStream(liOrg, lParent.LeafID)
        Dim lRead As VRecordStream = lStream.GetStreamByID(lStream.LeafID)
        Assert.Equal(lParent.LeafID, lRead.ParentID)
        lRead.StreamType = "PG"
        lRead.UpdateStream()
        Assert.Null(lRead.VErr)
        ' The stored ModifiedOn still holds the value the record carried, so the update writes the
        ' object's own ModifiedOn and not the current time.
        Assert.Equal(#3/15/2026#, CDate(clsDataAccessFunctions.GetValue("SELECT ModifiedOn FROM Record$Stream WHERE StreamID = " & lStream.LeafID)))
        ' The stream type filter matches "pg" against "PG", so it ignores case.
        Assert.Equal({lStream.LeafID}, Ids(lStream.GetStream(liOrg, psParentID:=CStr(lParent.LeafID), psStreamType:="pg"), "StreamID"))
        lRead.DeleteStream()
        Assert.Null(lRead.VErr)
        Assert.Null(lStream.GetStreamByID(lStream.LeafID))
    End Sub

    <Fact>
    Sub NextWorkingDayStepsOverTheStoredHolidays()
        Dim liOrg As Integer = NewOrganisation()
        ' The holidays form stretches: 3–4 and 8 Mar 2041, and 2–4 Mar 2042. They are stored
        ' without OrgID limits on lookup, as the calendar below is a new object with no
        ' organisation.
        For Each ldtDay As Date In {#3/3/2041#, #3/4/2041#, #3/8/2041#, #3/2/2042#, #3/3/2042#, #3/4/2042#}
            Dim lHoliday As New VRecordHoliday With {.OrgID = liOrg, .HolidayDate = ldtDay, .LocationName = "", .CityName = "", .Description = ""}
            lHoliday.CreateHoliday()
            Assert.Null(lHoliday.VErr)
        Next
        Dim lCalendar As New VRecordHoliday
        ' 5 working days after 1 March: 2, 5, 6, 7 and 9 March.
        Assert.Equal(#3/9/2041#, lCalendar.GetNextWorkingDay(#3/1/2041#, 5))
        ' From 2 Mar, the next day not stored as a holiday is 5 Mar, because 3 and 4 Mar are both
        ' holidays.
        Assert.Equal(#3/5/2041#, lCalendar.GetNextWorkingDay(#3/2/2041#, 1))
        ' With no holidays in that April, 3 days later is 4 Apr, and the time of day in the start
        ' value is kept in the result.
        Assert.Equal(#4/4/2041 2:30:00 PM#, lCalendar.GetNextWorkingDay(#4/1/2041 2:30:00 PM#, 3))
        ' 2 working days after 1 March 2042: 5 and 6 March; 4 March lies past the first stretch counted.
        Assert.Equal(#3/6/2042#, lCalendar.GetNextWorkingDay(#3/1/2042#, 2))
    End Sub

    <Fact>
    Sub NextWorkingDayCountsAHolidayOnTheWindowsLastDayOnceUnderADayFirstCulture()
        Dim lHoliday As New VRecordHoliday With {.OrgID = NewOrganisation(), .HolidayDate = #3/15/2043#, .LocationName = "", .CityName = "", .Description = ""}
        lHoliday.CreateHoliday()
        Assert.Null(lHoliday.VErr)
        ' The thread's culture is saved so the Finally block can restore it. Other tests on the
        ' same thread then see the culture they started with.
        Dim lOldCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' Under en-GB, dates written as text put the day first, so any date the method formats
            ' through the current culture changes form.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            ' 2 working days after 13 March: 14 and 16 March (15 March is a holiday).
            Assert.Equal(#3/16/2043#, New VRecordHoliday().GetNextWorkingDay(#3/13/2043#, 2))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lOldCulture
        End Try
    End Sub

    <Fact>
    Sub DuplicateNamesGiveTheirCodesWithinTheSameType()
        Dim liOrg As Integer = NewOrganisation()
        Dim lsName As String = Unique("Sports")
        Assert.Null(NewMisc(liOrg, psName:=lsName).VErr)
        Dim lDuplicate As VRecordMisc = NewMisc(NewOrganisation(), psName:=lsName)
        Assert.Equal(5, lDuplicate.VErr.Code)
        Assert.Equal("Name already exist", lDuplicate.VErr.Description)
        Assert.Equal(0, VidyaRows(lDuplicate.LeafID))
        ' The same name is accepted under a different misc type, so uniqueness is checked within a
        ' type.
        Assert.Null(NewMisc(liOrg, psName:=lsName, pbtFlag:=VRecordMisc.MISC_TYPE.SCHEME).VErr)
        Dim lRenamed As VRecordMisc = NewMisc(liOrg)
        lRenamed = lRenamed.GetMiscByID(lRenamed.LeafID)
        lRenamed.MiscName = lsName
        ' Renaming a stored record onto a name already taken in the same type is refused with the
        ' same code 5.
        lRenamed.UpdateMisc()
        Assert.Equal(5, lRenamed.VErr.Code)

        lsName = Unique("Maratha")
        Assert.Null(NewReligion(liOrg, lsName, VRecordReligion.RELIGION_TYPE.CASTE).VErr)
        ' A second caste with the same name is refused with code 18.
        Assert.Equal(18, NewReligion(liOrg, lsName, VRecordReligion.RELIGION_TYPE.CASTE).VErr.Code)
        Dim lCaste As VRecordReligion = NewReligion(liOrg, Unique("Kunbi"), VRecordReligion.RELIGION_TYPE.CASTE)
        lCaste = lCaste.GetReligionById(lCaste.LeafID)
        lCaste.ReligionName = lsName
        ' Renaming a stored caste onto a taken caste name is refused with code 18 as well.
        lCaste.UpdateReligion()
        Assert.Equal(18, lCaste.VErr.Code)
        ' The same name is accepted as a sub-caste, because it is a different religion type.
        Assert.Null(NewReligion(liOrg, lsName, VRecordReligion.RELIGION_TYPE.SUB_CASTE).VErr)
    End Sub

    <Fact>
    Sub ReferencedMastersCannotBeDeletedAndSayWhy()
        Dim liOrg As Integer = NewOrganisation()
        Dim lPc As VRecordPayCommission = NewPayCommission(liOrg)
        ' A scale that names the pay commission is enough to block the pay commission's delete.
        Dim lScale As New VRecordScale With {.OrgID = liOrg, .PayCommissionID = lPc.LeafID}
        lScale.CreateScale()
        Dim lReadPc As VRecordPayCommission = lPc.GetPayCommissionByID(lPc.LeafID)
        lReadPc.DeletePayCommission()
        Assert.Equal(42, lReadPc.VErr.Code)
        Assert.Equal("Cannot delete record as there is a reference with Scale.", lReadPc.VErr.Description)
        ' The refused delete leaves the pay commission stored.
        Assert.NotNull(lPc.GetPayCommissionByID(lPc.LeafID))

        Dim lStream As VRecordStream = NewStream(liOrg)
        Dim lQualification As New VRecordQualification With {.OrgID = liOrg, .QualificationType = "Diploma", .StreamID = lStream.LeafID}
        lQualification.CreateQualification()
        Dim lReadStream As VRecordStream = lStream.GetStreamByID(lStream.LeafID)
        lReadStream.DeleteStream()
        ' A qualification using the stream blocks its delete with code 32, and the stream's Vidya
        ' row stays.
        Assert.Equal(32, lReadStream.VErr.Code)
        Assert.Equal(1, VidyaRows(lStream.LeafID))
        Dim lParentStream As VRecordStream = NewStream(liOrg)
        NewStream(liOrg, lParentStream.LeafID)
        Dim lReadParent As VRecordStream = lStream.GetStreamByID(lParentStream.LeafID)
        lReadParent.DeleteStream()
        ' A stream with a child stream under it cannot be deleted, and gives code 35.
        Assert.Equal(35, lReadParent.VErr.Code)

        Dim lClass As VRecordMisc = NewMisc(liOrg)
        Dim lGIS As New VRecordGIS With {.OrgID = liOrg, .EmpClassID = lClass.LeafID}
        lGIS.CreateGIS()
        Dim lChild As VRecordMisc = NewMisc(liOrg, lClass.LeafID)
        Dim lReadClass As VRecordMisc = lClass.GetMiscByID(lClass.LeafID)
        lReadClass.DeleteMisc()
        ' The class has both a child misc and a GIS row referring to it. Code 25 is returned while
        ' the child exists.
        Assert.Equal(25, lReadClass.VErr.Code)
        lChild.GetMiscByID(lChild.LeafID).DeleteMisc()
        lReadClass.DeleteMisc()
        ' With the child gone, the remaining GIS reference gives code 28 and this description.
        Assert.Equal(28, lReadClass.VErr.Code)
        Assert.Equal("Cannot delete record as there is a reference with GIS", lReadClass.VErr.Description)
        lGIS.GetGISByID(lGIS.LeafID).DeleteGIS()
        ' VErr is cleared before the retry, so the Null check after it reflects only the final
        ' delete.
        lReadClass.VErr = Nothing
        lReadClass.DeleteMisc()
        Assert.Null(lReadClass.VErr)
    End Sub

    <Fact>
    Sub ReferencesToMissingMastersGiveTheirCodes()
        Dim liOrg As Integer = NewOrganisation()
        ' Integer.MaxValue is used as an id that no stored pay commission has.
        Dim lScale As New VRecordScale With {.OrgID = liOrg, .PayCommissionID = Integer.MaxValue}
        lScale.CreateScale()
        Assert.Equal(22, lScale.VErr.Code)
        Assert.Equal(0, VidyaRows(lScale.LeafID))
        lScale.PayCommissionID = NewPayCommission(liOrg).LeafID
        lScale.CreateScale()
        ' The same object can be created again once its reference is valid. The earlier error does
        ' not remain on VErr.
        Assert.Null(lScale.VErr)
        Dim lGIS As New VRecordGIS With {.OrgID = liOrg, .EmpClassID = Integer.MaxValue}
        lGIS.CreateGIS()
        ' A GIS row whose class does not exist gives code 21.
        Assert.Equal(21, lGIS.VErr.Code)
        Dim lCadre As New VRecordCadre With {.OrgID = 987654, .CadreName = Unique("Ministerial"), .CadreShortName = Unique("MIN")}
        lCadre.CreateCadre()
        ' An organisation id that is not stored gives code 3, and no Vidya row is left behind.
        Assert.Equal(3, lCadre.VErr.Code)
        Assert.Equal(0, VidyaRows(lCadre.LeafID))
        lCadre.OrgID = liOrg
        lCadre.CreateCadre()
        Assert.Null(lCadre.VErr)
        Dim lHoliday As New VRecordHoliday With {.OrgID = liOrg, .HolidayDate = #1/26/2038#, .LocationID = 987654, .LocationName = "", .CityName = "", .Description = ""}
        lHoliday.CreateHoliday()
        ' A holiday whose location does not exist gives code 20.
        Assert.Equal(20, lHoliday.VErr.Code)
    End Sub
End Class
