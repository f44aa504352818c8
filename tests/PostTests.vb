Imports CoServer
Imports RALNETEC.DataAccess
Imports RALNETEC.DataAccess.clsEnums
Imports Xunit

''' <summary>Posts, their hierarchy, report-to, department and area lines, person-post mapping.</summary>
Public Class PostTests
    ''' <summary>
    ''' One fixed midnight date fills every date field of the test posts, so dates read back can be
    ''' compared exactly.
    ''' </summary>
    Private Shared ReadOnly mdtStamp As New Date(2026, 5, 6, 0, 0, 0)

    ''' <summary>A Record$Location row standing for an office or an area.</summary>
    Private Shared Function NewDesignationId(ByVal piOrgId As Integer) As Integer
        ' The same generated text serves as name and short name, and CreateDesignation fills the
        ' DesignationID that is returned.
        Dim lsName As String = Unique("PostDesig")
        Dim lDesig As New Designation With {.DesignationName = lsName, .DesignationShortName = lsName, .OrgID = piOrgId}
        lDesig.CreateDesignation()
        Return lDesig.DesignationID
    End Function

    Private Shared Function NewPost(ByVal piOrgId As Integer, ByVal piOfficeId As Integer, ByVal piDesigId As Integer, Optional ByVal piParentId As Integer = 0,
                                    Optional ByVal psOrderRef As String = "1") As MstPost
        ' ParentID defaults to 0, making a top post, and OrderRef defaults to "1"; some tests pass
        ' "2" to tell posts apart.
        Dim lPost As New MstPost With {.PostName = Unique("Post"), .PostShortName = Unique("P"), .ParentID = piParentId, .OrgID = piOrgId,
                                       .OfficeId = piOfficeId, .DesignationId = piDesigId, .OrderRef = psOrderRef, .Status = 1, .SequenceNo = 4,
                                       .FormationDate = mdtStamp, .OrderDate = mdtStamp, .CreatedOn = mdtStamp, .ModifiedOn = mdtStamp}
        lPost.save()
        ' save gives a new post a positive ID, which the tests use as its key.
        Assert.True(lPost.ID > 0)
        Return lPost
    End Function

    Private Shared Function Ids(ByVal pdt As DataTable, Optional ByVal psColumn As String = "ID") As Integer()
        ' The ids are sorted so that comparisons ignore row order; tests that check the order read
        ' the table directly.
        Return pdt.AsEnumerable().Select(Function(r) CInt(r(psColumn))).OrderBy(Function(i) i).ToArray()
    End Function

    Private Shared Function Sorted(ByVal psList As String) As String
        ' Splits a comma-separated id list and rejoins it in ascending order, so a list answered
        ' in any order can be compared with a fixed string.
        Return String.Join(",", psList.Split(","c).Select(Function(s) CInt(s)).OrderBy(Function(i) i))
    End Function

    <Fact>
    Sub PostIsSavedReadListedAndDeleted()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liOffice As Integer = NewOffice()
        Dim liOther As Integer = NewOffice()
        Dim liDesig As Integer = NewDesignationId(liOrgId)
        Dim liDesig2 As Integer = NewDesignationId(liOrgId)
        Dim lTop As MstPost = NewPost(liOrgId, liOffice, liDesig)
        ' The name contains an apostrophe, which checks quoting on save and on read. The post sits
        ' under lTop, uses the second designation and has an order date three days after the
        ' stamp.
        Dim lPost As New MstPost With {.PostName = Unique("Clerk's post"), .PostShortName = "CP", .ParentID = lTop.ID, .OrgID = liOrgId,
                                       .OfficeId = liOffice, .DesignationId = liDesig2, .OrderRef = "2", .Status = 1, .SequenceNo = 9,
                                       .FormationDate = mdtStamp, .OrderDate = mdtStamp.AddDays(3), .CreatedOn = mdtStamp, .ModifiedOn = mdtStamp}
        ' Department 77 is attached as a line, and the filter by department 77 later finds this
        ' post alone.
        lPost.objPostDept.Add(New MstPostDepartment With {.DepartmentId = 77})
        ' Its area line points at the other office, which getListOfAssignPost later looks up.
        lPost.objPostArea.Add(New MstPostArea With {.LocationID = liOther})
        lPost.save()
        ' lLeaf is a second child of lTop, but in the other office and with the first designation,
        ' so the office and designation filters give different answers.
        Dim lLeaf As MstPost = NewPost(liOrgId, liOther, liDesig, lTop.ID)
        ' A person is placed on lPost so that its EmployeeName gets filled, while lTop stays
        ' vacant.
        NewPerson(Unique("emp"), "pw", ", PostID", ", " & lPost.ID)

        Dim lRead As New MstPost
        lRead.GetmyDetails(lPost.ID)
        Assert.Equal(lPost.PostName, lRead.PostName)
        Assert.Equal(lTop.ID, lRead.ParentID)
        Assert.Equal(mdtStamp.AddDays(3), lRead.OrderDate)
        Assert.Equal("2", lRead.OrderRef)
        Assert.Equal(9, lRead.SequenceNo)
        Assert.Equal(CStr(New Designation().GetDesignationByID(liDesig2).DesignationName), lRead.DesignationName)
        Assert.NotEmpty(lRead.EmployeeName)
        Assert.StartsWith("Office", lRead.OfficeName)
        Dim lVacant As New MstPost
        lVacant.GetmyDetails(lTop.ID)
        ' With nobody on the post, EmployeeName is an empty string rather than Nothing.
        Assert.Equal("", lVacant.EmployeeName)
        Assert.Equal(lRead.OfficeName, lVacant.OfficeName)

        ' Lists: sorted by level, filtered by office, designation and department.
        Dim ldt As DataTable = lRead.GetListofPosts(liOrgId)
        Assert.Equal({lTop.ID, lPost.ID, lLeaf.ID}, Ids(ldt))
        ' This check skips Ids, so row order counts: lTop comes first.
        Assert.Equal(lTop.ID, CInt(ldt.Rows(0)("ID")))
        ' Filtering by liOffice keeps lTop and lPost and drops lLeaf, which is in liOther.
        Assert.Equal({lTop.ID, lPost.ID}, Ids(lRead.GetListofPosts(liOrgId, CStr(liOffice))))
        ' Two offices together with liDesig keep lTop and lLeaf and drop lPost, which has
        ' liDesig2.
        Assert.Equal({lTop.ID, lLeaf.ID}, Ids(lRead.GetListofPosts(liOrgId, liOffice & "," & liOther, liDesig)))
        ' With the office and designation skipped, department 77 finds lPost alone.
        Assert.Equal({lPost.ID}, Ids(lRead.GetListofPosts(liOrgId, , , 77)))
        ' GetPostIDs takes the same filters but answers comma-separated text, and Sorted removes
        ' its order before comparing.
        Assert.Equal(lTop.ID & "," & lPost.ID, Sorted(lRead.GetPostIDs(liOrgId, CStr(liOffice))))
        Assert.Equal(CStr(lPost.ID), lRead.GetPostIDs(liOrgId, , liDesig2))
        ' lTop is the only vacant post in liOffice, because lPost has a person. Adding liDesig2
        ' leaves only lPost, which is filled, so no rows come back.
        Assert.Equal({lTop.ID}, Ids(lRead.GetVacantOfficePosts(liOffice)))
        Assert.Equal(0, lRead.GetVacantOfficePosts(liOffice, liDesig2).Rows.Count)

        ' Assigned posts: by area, designation and the post type that the area gives.
        ldt = lRead.getListOfAssignPost(liOther).Tables(0)
        Assert.Equal({lPost.ID}, Ids(ldt, "PostId"))
        ' The fourth argument decides the outcome here: 2500 keeps the row and 1500 gives none.
        Assert.Equal(1, lRead.getListOfAssignPost(liOther, liDesig2, lPost.ID, 2500).Tables(0).Rows.Count)
        Assert.Equal(0, lRead.getListOfAssignPost(liOther, , , 1500).Tables(0).Rows.Count)

        ' A leaf goes; a post that others stand under stays.
        lLeaf.DeletePost()
        Assert.Null(lLeaf.VErr)
        Assert.Equal({lTop.ID, lPost.ID}, Ids(lRead.GetListofPosts(liOrgId)))
        ' lPost still stands under lTop, so the delete is refused with code 1 and both posts stay
        ' listed.
        lTop.DeletePost()
        Assert.Equal(1, lTop.VErr.Code)
        Assert.Equal({lTop.ID, lPost.ID}, Ids(lRead.GetListofPosts(liOrgId)))
    End Sub

    <Fact>
    Sub PostWithItsDatesUnsetIsSaved()
        Dim liOrgId As Integer = NewOrganisation()
        ' Dates, status, sequence and short name are left unset, and the save must still succeed
        ' with default Date values.
        Dim lPost As New MstPost With {.PostName = Unique("Peon"), .OrgID = liOrgId, .OfficeId = NewOffice(), .DesignationId = NewDesignationId(liOrgId), .OrderRef = "1"}
        lPost.save()
        Dim lRead As New MstPost
        lRead.GetmyDetails(lPost.ID)
        Assert.Equal(lPost.PostName, lRead.PostName)
    End Sub

    <Fact>
    Sub PostDatesAreSavedUnderADayFirstCulture()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liOffice As Integer = NewOffice()
        Dim liDesig As Integer = NewDesignationId(liOrgId)
        Dim lOld As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim lPost As MstPost
        Try
            ' Under en-GB dates are written day first. Read month first, 20 May would give month
            ' 20, so a swap could not pass.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            lPost = NewPost(liOrgId, liOffice, liDesig)
            lPost.OrderDate = New Date(2026, 5, 20)
            lPost.save()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lOld
        End Try
        Dim lRead As New MstPost
        lRead.GetmyDetails(lPost.ID)
        ' Both the formation date set by NewPost and the changed order date were saved under
        ' en-GB, and both read back unchanged after the culture is restored.
        Assert.Equal(mdtStamp, lRead.FormationDate)
        Assert.Equal(New Date(2026, 5, 20), lRead.OrderDate)
    End Sub

    <Fact>
    Sub FailedSavesChangeNoLinesAndSaySo()
        Dim liOrgId As Integer = NewOrganisation()
        ' liBoss keeps the valid parent so that it can be put back after the failing save.
        Dim lPost As MstPost = NewPostWithLines(liOrgId, NewDepartmentId(liOrgId))
        Dim liBoss As Integer = lPost.ParentID
        Dim lGone As MstPost = NewPost(liOrgId, NewOffice(), NewDesignationId(liOrgId))
        ' lGone is deleted, so its ID no longer refers to any post.
        lGone.DeletePost()
        ' A parent, then a report-to post, since deleted: the post keeps its lines and VErr says so.
        lPost.ParentID = lGone.ID
        ' The in-memory area list is emptied before the failing save. Two area rows still stored
        ' afterwards show that the failed save left the stored lines alone.
        lPost.objPostArea.Clear()
        lPost.save()
        Assert.Equal(1, lPost.VErr.Code)
        Assert.Equal(2L, CLng(clsDataAccessFunctions.GetValue("SELECT COUNT(*) FROM Mst_PostArea WHERE PostId = " & lPost.ID)))
        lPost.ParentID = liBoss
        ' With the parent restored, a report-to line pointing at the deleted post makes the save
        ' fail in the same way.
        lPost.objPostReportTo.Add(New mstPostReportTo With {.ReportToID = lGone.ID})
        lPost.save()
        Assert.Equal(1, lPost.VErr.Code)
        ' RemoveAt(1) drops the added line and keeps the original report-to line at index 0, so
        ' this save succeeds and clears VErr.
        lPost.objPostReportTo.RemoveAt(1)
        lPost.save()
        Assert.Null(lPost.VErr)
        ' A line saved by itself raises its failure.
        Assert.ThrowsAny(Of Exception)(Sub() Call New MstPostArea With {.PostID = lGone.ID, .LocationID = NewOffice()}.Save())
        Assert.ThrowsAny(Of Exception)(Sub() Call New MstPostDepartment With {.DepartmentId = NewDepartmentId(liOrgId)}.Save())
    End Sub

    <Fact>
    Sub PostHierarchyAnswersRelativesAndRefusesCycles()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liOffice As Integer = NewOffice()
        Dim liOther As Integer = NewOffice()
        Dim liDesig As Integer = NewDesignationId(liOrgId)
        ' The chain is A over B over C. A and C are in liOffice, B is in liOther, and all three
        ' share one designation.
        Dim lA As MstPost = NewPost(liOrgId, liOffice, liDesig)
        Dim lB As MstPost = NewPost(liOrgId, liOther, liDesig, lA.ID)
        Dim lC As MstPost = NewPost(liOrgId, liOffice, liDesig, lB.ID)
        Dim lPost As New MstPost

        ' From A, GetParent with 0 answers A together with the posts below it, down to C two
        ' levels away.
        Assert.Equal({lA.ID, lB.ID, lC.ID}, Ids(lPost.GetRelative(CStr(lA.ID), TypeofHierarchy.GetParent, 0)))
        ' The designation and office filters drop B, because B is in liOther.
        Assert.Equal({lA.ID, lC.ID}, Ids(lPost.GetRelative(CStr(lA.ID), TypeofHierarchy.GetParent, 0, CStr(liDesig), CStr(liOffice))))
        ' From B, GetChild with 1 answers B and its parent A as comma-separated text.
        Assert.Equal(lA.ID & "," & lB.ID, lPost.GetRelativeIds(CStr(lB.ID), TypeofHierarchy.GetChild, 1))
        Assert.Equal(lB.ID & "," & lC.ID, lPost.GetRelativeIds(CStr(lB.ID), TypeofHierarchy.Both, 3))
        ' From C, GetChild with 0 answers the whole line above C, and read unsorted the rows come
        ' top down: A, B, C.
        Dim ldt As DataTable = lPost.GetRelative(CStr(lC.ID), TypeofHierarchy.GetChild, 0)
        Assert.Equal({lA.ID, lB.ID, lC.ID}, ldt.AsEnumerable().Select(Function(r) CInt(r("ID"))).ToArray())

        ' ChkCyclicRef answers True when the first post is the second post or above it. Making the
        ' second post the first one's parent would then close a loop, as with A over C or B with
        ' itself; C over A is not such a case.
        Assert.True(lPost.ChkCyclicRef(lA.ID, lC.ID))
        Assert.True(lPost.ChkCyclicRef(lB.ID, lB.ID))
        Assert.False(lPost.ChkCyclicRef(lC.ID, lA.ID))
    End Sub

    <Fact>
    Sub UpdatedPostCarriesItsSubtreeAndListsItsDepartments()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liDept As Integer = NewDepartmentId(liOrgId)
        Dim liOffice As Integer = NewOffice()
        Dim liDesig As Integer = NewDesignationId(liOrgId)
        Dim lA As MstPost = NewPost(liOrgId, liOffice, liDesig)
        Dim lB As MstPost = NewPost(liOrgId, liOffice, liDesig, lA.ID)
        ' C gets OrderRef "2", and the combined GetPosts filter later finds it alone.
        Dim lC As MstPost = NewPost(liOrgId, liOffice, liDesig, lB.ID, "2")
        Dim lD As MstPost = NewPost(liOrgId, liOffice, liDesig)
        ' C is saved a second time with a department, an area and a report-to line to B.
        lC.objPostDept.Add(New MstPostDepartment With {.DepartmentId = liDept})
        lC.objPostArea.Add(New MstPostArea With {.LocationID = liOffice})
        lC.objPostReportTo.Add(New mstPostReportTo With {.ReportToID = lB.ID})
        lC.save()

        ' B moves under D: C follows one level down.
        Dim lMove As New MstPost
        ' B is read fresh, then given D as its parent and renamed, and the save must move C down
        ' with it.
        lMove.GetmyDetails(lB.ID)
        lMove.ParentID = lD.ID
        lMove.PostName = Unique("Moved")
        lMove.save()
        Dim lRead As New MstPost
        lRead.GetmyDetails(lB.ID)
        Assert.Equal(lMove.PostName, lRead.PostName)
        ' C's ancestors are now B and D instead of B and A.
        Assert.Equal(lB.ID & "," & lC.ID & "," & lD.ID, lRead.GetRelativeIds(CStr(lC.ID), TypeofHierarchy.GetChild, 0))
        Assert.Equal({lB.ID, lC.ID, lD.ID}, Ids(lRead.GetRelative(CStr(lD.ID), TypeofHierarchy.GetParent, 0)))
        ' D is now above C, and A no longer is.
        Assert.True(lRead.ChkCyclicRef(lD.ID, lC.ID))
        Assert.False(lRead.ChkCyclicRef(lA.ID, lC.ID))

        ' The post's department lines, read through the post and through the line.
        Dim lC2 As New MstPost
        ' GetPostDepts fills objPostDept of an empty post from the stored lines, including the
        ' department name.
        lC2.GetPostDepts(lC.ID)
        Dim lLine As MstPostDepartment = CType(lC2.objPostDept(0), MstPostDepartment)
        Assert.Equal(liDept, lLine.DepartmentId)
        Assert.Equal("Works", lLine.DepartmentName)
        Dim lDept As New MstPostDepartment
        ' The line's own ID reads the same row back through MstPostDepartment.
        lDept.GetmyDetails(lLine.ID)
        Assert.Equal(liDept, lDept.DepartmentId)

        ' GetPosts: posts with their department, report-to and area tables, filtered alike.
        Dim lds As DataSet = lRead.GetPosts(liOrgId)
        ' Table 0 holds the posts. Tables 2 and 3 hold lines keyed by PostId, and only C has such
        ' lines.
        Assert.Equal({lA.ID, lB.ID, lC.ID, lD.ID}, Ids(lds.Tables(0)))
        Assert.Equal({lC.ID}, Ids(lds.Tables(2), "PostId"))
        Assert.Equal({lC.ID}, Ids(lds.Tables(3), "PostId"))
        ' With office, designation, department, B's id and 2500 all given, only C remains, and its
        ' PostArea relation links its one area row.
        lds = lRead.GetPosts(liOrgId, CStr(liOffice), liDesig, , liDept, lB.ID, 2500)
        Assert.Equal({lC.ID}, Ids(lds.Tables(0)))
        Assert.Equal(1, lds.Tables(0).Rows(0).GetChildRows("PostArea").Length)
        Assert.Equal(0, lRead.GetPosts(liOrgId, , , lA.ID & "," & lD.ID, , 0, 2500).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Sub ReportToDepartmentAndAreaLinesAreSavedAndRead()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liDept As Integer = NewDepartmentId(liOrgId)
        Dim liOtherDept As Integer = NewDepartmentId(liOrgId)
        Dim liOffice As Integer = NewOffice()
        Dim liArea As Integer = NewOffice()
        Dim liArea2 As Integer = NewOffice()
        Dim liDesig As Integer = NewDesignationId(liOrgId)
        ' The boss post has no parent and one department line, and a person placed on it lets its
        ' name appear in the report-to text.
        Dim lBoss As New MstPost With {.PostName = Unique("Boss"), .OrgID = liOrgId, .OfficeId = liOffice, .DesignationId = liDesig, .OrderRef = "1",
                                       .FormationDate = mdtStamp, .OrderDate = mdtStamp, .CreatedOn = mdtStamp, .ModifiedOn = mdtStamp}
        lBoss.objPostDept.Add(New MstPostDepartment With {.DepartmentId = liDept})
        lBoss.save()
        NewPerson("Boss" & Unique("p"), "pw", ", PostID", ", " & lBoss.ID)
        Dim lPost As New MstPost With {.PostName = Unique("Clerk"), .ParentID = lBoss.ID, .OrgID = liOrgId, .OfficeId = liOffice, .DesignationId = liDesig,
                                       .OrderRef = "2", .FormationDate = mdtStamp, .OrderDate = mdtStamp, .CreatedOn = mdtStamp, .ModifiedOn = mdtStamp}
        lPost.objPostReportTo.Add(New mstPostReportTo With {.ReportToID = lBoss.ID})
        lPost.objPostArea.Add(New MstPostArea With {.LocationID = liArea})
        lPost.objPostArea.Add(New MstPostArea With {.LocationID = liArea2})
        lPost.save()
        ' The clerk carries both PostID and DeptID, which the department filters below rely on.
        Dim liPerson As Integer = NewPerson(Unique("clerk"), "pw", ", PostID, DeptID", ", " & lPost.ID & ", " & liDept)

        ' Report-to lines, read through the line, the report-to post and the post.
        Dim lLine As mstPostReportTo = CType(lPost.objPostReportTo(0), mstPostReportTo)
        Assert.True(lLine.ID > 0)
        Dim lReadLine As New mstPostReportTo
        ' GetMyDetail fills the line from its ID. ReportTo begins with the boss post's name, a
        ' dash, and then Boss, the start of the text passed for the person on that post.
        lReadLine.GetMyDetail(lLine.ID)
        Assert.Equal(lPost.ID, lReadLine.PostID)
        Assert.StartsWith(lBoss.PostName & "-Boss", lReadLine.ReportTo)
        Assert.Equal(liDesig, lReadLine.DesignationID)
        Assert.Equal(liOffice, lReadLine.OfficeID)
        Assert.Equal({lPost.ID}, Ids(lReadLine.GetAllByReportToId(lBoss.ID).Tables(0), "PostID"))
        Dim lRead As New MstPost
        lRead.GetPostReportTO(lPost.ID)
        Assert.Equal(lBoss.ID, CType(lRead.objPostReportTo(0), mstPostReportTo).ReportToID)
        lRead.GetPostReportTO(lPost.ID, liDesig, liDept)
        lRead.GetPostReportTO(lPost.ID, liDesig, liOtherDept)
        Assert.Equal(2, lRead.objPostReportTo.Count)

        ' Area lines: by post, by key, people at an area, and their removal.
        lRead.GetPostAreas(lPost.ID)
        ' GetPostAreas fills objPostArea with both of the post's area lines.
        Assert.Equal({liArea, liArea2}, lRead.objPostArea.Cast(Of MstPostArea)().Select(Function(a) CInt(a.LocationID)).OrderBy(Function(i) i).ToArray())
        Dim lArea As New MstPostArea
        ' The post's first in-memory area line received its PostAreaID when the post was saved, so
        ' that line can be read back on its own.
        lArea.GetmyDetails(CType(lPost.objPostArea(0), MstPostArea).PostAreaID)
        Assert.Equal(liArea, CInt(lArea.LocationID))
        Assert.StartsWith("SOffice", lArea.LocationShortName)
        ' With area, designation, 2500 and the clerk's department, the clerk is found. With 1500
        ' nobody is found, and with -1 and the other department nobody is found either.
        Assert.Equal({liPerson}, Ids(lArea.getListOfEmp(liArea, liDesig, 2500, liDept).Tables(0), "PersonID"))
        Assert.Equal(0, lArea.getListOfEmp(liArea, liDesig, 1500).Tables(0).Rows.Count)
        Assert.Equal(0, lArea.getListOfEmp(liArea, liDesig, -1, liOtherDept).Tables(0).Rows.Count)
        ' Given the area alone, the post on it is answered under PostID.
        Assert.Equal({lPost.ID}, Ids(lArea.getListOfEmp(liArea).Tables(0), "PostID"))
        Dim ldt As DataTable = lArea.getListOfAssignArea(lPost.ID).Tables(0)
        Assert.Equal({liArea, liArea2}, Ids(ldt, "LocationID"))
        Assert.StartsWith("COffice", CStr(ldt.Rows(0)("OfficeCode")))
        ' CheckEmpOnArea finds the clerk on the second area, while a third argument of 0 gives no
        ' rows.
        Assert.Equal({liPerson}, Ids(lArea.CheckEmpOnArea(liArea2, liDesig), "PersonID"))
        Assert.Equal(0, lArea.CheckEmpOnArea(liArea2, liDesig, 0).Rows.Count)
        ' The location list has a space after its comma and includes liOffice, for which the post
        ' has no line, so only liArea is removed.
        lArea.DeletePostArea(CStr(lPost.ID), liArea & ", " & liOffice)
        Assert.Equal({liArea2}, Ids(lArea.getListOfAssignArea(lPost.ID).Tables(0), "LocationID"))
        ' A post id carrying a second statement must raise, and the list checked afterwards shows
        ' that nothing was removed.
        Assert.ThrowsAny(Of Exception)(Sub() lArea.DeletePostArea(lPost.ID & ";DELETE FROM Mst_PostArea", CStr(liArea2)))
        Assert.Equal({liArea2}, Ids(lArea.getListOfAssignArea(lPost.ID).Tables(0), "LocationID"))
    End Sub

    <Fact>
    Sub MappingIsSavedUpdatedAndFilledOnlyWhileItCoversToday()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liOffice As Integer = NewOffice()
        Dim liDesig As Integer = NewDesignationId(liOrgId)
        Dim lPost As MstPost = NewPost(liOrgId, liOffice, liDesig)
        Dim lOld As MstPost = NewPost(liOrgId, liOffice, liDesig)
        Dim lNext As MstPost = NewPost(liOrgId, liOffice, liDesig)
        Dim liEmp As Integer = NewPerson(Unique("emp"), "pw")

        ' One person gets three mappings: this one ends today, the next ended yesterday, and the
        ' last starts tomorrow. Only ranges that cover today count for FillPosts.
        Dim lMap As New PersonPostMapping With {.EmployeeId = liEmp, .PostId = lPost.ID, .FromDate = Today.AddDays(-10), .ToDate = Today,
                                                .Type = PersonPostMapping.mappingType.Permanent}
        lMap.SaveMapping()
        ' Type is given as the number 1 instead of a mappingType member, and it is later found
        ' with MappingType = 1.
        lMap = New PersonPostMapping With {.EmployeeId = liEmp, .PostId = lOld.ID, .FromDate = Today.AddDays(-30), .ToDate = Today.AddDays(-1), .Type = 1}
        lMap.SaveMapping()
        lMap = New PersonPostMapping With {.EmployeeId = liEmp, .PostId = lNext.ID, .FromDate = Today.AddDays(1), .ToDate = Today.AddDays(30),
                                           .Type = PersonPostMapping.mappingType.AdditionalAuthority}
        lMap.SaveMapping()

        ' GetMappedDetails answers the mappings of one post, here only the future mapping on
        ' lNext, whose AdditionalAuthority type reads back as 2.
        Dim ldt As DataTable = lMap.GetMappedDetails(lNext.ID)
        Assert.Equal(1, ldt.Rows.Count)
        Assert.Equal(liEmp, CInt(ldt.Rows(0)("EmployeeId")))
        Assert.Equal(Today.AddDays(1), CDate(ldt.Rows(0)("FromDate")))
        Assert.Equal(2, CInt(ldt.Rows(0)("MappingType")))
        ' FillPosts answers only lPost, because lOld ended yesterday and lNext starts tomorrow.
        Assert.Equal({lPost.ID}, Ids(lMap.FillPosts(liEmp), "PostId"))

        ' The future mapping is moved to start today: now it covers today too.
        lMap.FromDate = Today
        ' UpdateMapping writes lMap's fields over the row whose MappingId was read above.
        lMap.UpdateMapping(CInt(ldt.Rows(0)("MappingId")))
        Assert.Equal(Today, CDate(lMap.GetMappedDetails(lNext.ID).Rows(0)("FromDate")))
        Assert.Equal({lPost.ID, lNext.ID}, Ids(lMap.FillPosts(liEmp), "PostId"))
        ' An employee with no mappings gets an empty table rather than Nothing.
        Assert.Equal(0, lMap.FillPosts(liEmp + 1000).Rows.Count)
    End Sub

    <Fact>
    Sub MappingDatesReadAlikeUnderADayFirstCultureAndFailuresReachTheCaller()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lPost As MstPost = NewPost(liOrgId, NewOffice(), NewDesignationId(liOrgId))
        Dim liEmp As Integer = NewPerson(Unique("emp"), "pw")
        Dim lMap As New PersonPostMapping With {.EmployeeId = liEmp, .PostId = lPost.ID, .FromDate = Today, .ToDate = Today, .Type = 1}
        lMap.SaveMapping()
        Dim lCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Assert.Equal({lPost.ID}, Ids(lMap.FillPosts(liEmp), "PostId"))
            ' This mapping is saved under en-GB on 13 January. A month-first reading would give
            ' month 13, so the row picked by MappingType 2 must read back as 13 January.
            Dim lOld As New PersonPostMapping With {.EmployeeId = liEmp, .PostId = lPost.ID, .FromDate = New Date(2020, 1, 13), .ToDate = New Date(2020, 1, 14), .Type = 2}
            lOld.SaveMapping()
            Assert.Equal(New Date(2020, 1, 13), CDate(lMap.GetMappedDetails(lPost.ID).Select("MappingType = 2")(0)("FromDate")))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lCulture
        End Try
        ' The mapping id is read before PostId is pointed at a post that does not exist.
        Dim liMapId As Integer = CInt(lMap.GetMappedDetails(lPost.ID).Select("MappingType = 1")(0)("MappingId"))
        lMap.PostId = lPost.ID + 100000
        ' Both save and update with that PostId raise to the caller instead of failing quietly.
        Assert.ThrowsAny(Of Exception)(Function() lMap.SaveMapping())
        Assert.ThrowsAny(Of Exception)(Function() lMap.UpdateMapping(liMapId))
        Dim lsSource As String = Environment.GetEnvironmentVariable("DataSource")
        Environment.SetEnvironmentVariable("DataSource", lsSource & ";Port=1")
        Try
            Assert.ThrowsAny(Of Exception)(Function() lMap.GetMappedDetails(lPost.ID))
            Assert.ThrowsAny(Of Exception)(Function() lMap.FillPosts(liEmp))
        Finally
            Environment.SetEnvironmentVariable("DataSource", lsSource)
        End Try
    End Sub

    ''' <summary>A post under a new boss with one department, two areas and a report-to line to the boss.</summary>
    Private Function NewPostWithLines(ByVal piOrgId As Integer, ByVal piDeptId As Integer) As MstPost
        ' One office holds both the boss and the post and also serves as the first area, while a
        ' fresh office is the second area, which gives two area rows.
        Dim liOffice As Integer = NewOffice()
        Dim liDesig As Integer = NewDesignationId(piOrgId)
        Dim lBoss As MstPost = NewPost(piOrgId, liOffice, liDesig)
        Dim lPost As MstPost = NewPost(piOrgId, liOffice, liDesig, lBoss.ID)
        lPost.objPostDept.Add(New MstPostDepartment With {.DepartmentId = piDeptId})
        lPost.objPostArea.Add(New MstPostArea With {.LocationID = liOffice})
        lPost.objPostArea.Add(New MstPostArea With {.LocationID = NewOffice()})
        lPost.objPostReportTo.Add(New mstPostReportTo With {.ReportToID = lBoss.ID})
        lPost.save()
        Return lPost
    End Function

    <Fact>
    Sub SavingAPostAgainKeepsItsLines()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lPost As MstPost = NewPostWithLines(liOrgId, NewDepartmentId(liOrgId))
        ' Saving again with the same in-memory lines must not duplicate the stored ones, so the
        ' counts stay at one department, two areas and one report-to line.
        lPost.save()
        Assert.Equal({1L, 2L, 1L}, {"Mst_PostDept", "Mst_PostArea", "Mst_PostReportTo"}.Select(
            Function(t) CLng(clsDataAccessFunctions.GetValue("SELECT COUNT(*) FROM " & t & " WHERE PostId = " & lPost.ID))).ToArray())
    End Sub

    <Fact>
    Sub GetPostIDsFiltersByDepartment()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lPost As MstPost = NewPostWithLines(liOrgId, NewDepartmentId(liOrgId))
        Dim liDept As Integer = NewDepartmentId(liOrgId)
        Dim lOther As MstPost = NewPostWithLines(liOrgId, liDept)
        ' Each post has a different department line, so filtering by liDept answers only lOther's
        ' id.
        Assert.Equal(CStr(lOther.ID), lPost.GetPostIDs(liOrgId, , , liDept))
    End Sub

    <Fact>
    Sub GetPostsOfADepartmentAnswersItsPostsWithTheirAreas()
        Dim liOrgId As Integer = NewOrganisation()
        NewPostWithLines(liOrgId, NewDepartmentId(liOrgId))
        Dim liDept As Integer = NewDepartmentId(liOrgId)
        Dim lPost As MstPost = NewPostWithLines(liOrgId, liDept)
        ' Only the second post has a line to liDept, and its two area rows hang under the PostArea
        ' relation.
        Dim lds As DataSet = lPost.GetPosts(liOrgId, plDeptID:=liDept)
        Assert.Equal({lPost.ID}, Ids(lds.Tables(0)))
        Assert.Equal(2, lds.Tables(0).Rows(0).GetChildRows("PostArea").Length)
    End Sub

    <Fact>
    Sub SavedPostHeadsTheDepartmentsListed()
        Dim liOrgId As Integer = NewOrganisation()
        Dim liDept As Integer = NewDepartmentId(liOrgId)
        Dim lPost As MstPost = NewPostWithLines(liOrgId, liDept)
        ' HeadDeptIds lists department ids as text, and saving writes the post's ID as DeptHeadID
        ' of the listed department.
        lPost.HeadDeptIds = CStr(liDept)
        lPost.save()
        Assert.Equal(lPost.ID, CInt(clsDataAccessFunctions.GetValue("SELECT DeptHeadID FROM Department WHERE DeptID = " & liDept)))
    End Sub
End Class
