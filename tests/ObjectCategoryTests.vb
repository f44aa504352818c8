Imports CoServer
Imports RALNETEC.DataAccess
Imports Xunit

Public Class ObjectCategoryTests
    ''' <summary>Creates a category through the class and answers it with its CategoryID set.</summary>
    Private Function NewCategory(ByVal piOrgId As Integer, ByVal psName As String, Optional ByVal piParentId As Integer = 0, Optional ByVal pbtClsId As Byte = 7,
                                 Optional ByVal piObjectId As Integer = 0) As ObjectCategory
        ' Each mapping field gets a distinct value (ClsId 7 by default, SubClsId 1, Severity 2,
        ' Nature 3, FormId 11), so the array comparison later can tell the columns apart.
        Dim lCat As New ObjectCategory With {.CategoryName = psName, .CategoryShortName = psName & "S", .Description = "", .OrgID = piOrgId, .ParentID = piParentId,
                                             .ClassID = pbtClsId, .SubClassID = 1, .ObjectID = piObjectId, .Severity = 2, .Nature = 3, .FormID = 11}
        ' Creating fills CategoryID, and a VErr that is not Nothing stops the calling test at
        ' once.
        lCat.CreateObjectCategory()
        Assert.Null(lCat.VErr)
        Return lCat
    End Function

    <Fact>
    Sub CategoryIsCreatedWithItsLevelAndMappingFoundUpdatedAndDeleted()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lsName As String = Unique("Roads")
        Dim liId As Integer = NewCategory(liOrgId, lsName).CategoryID
        ' GetObjectCategoryByID answers an ObjectCategory object, and after the delete it answers
        ' Nothing.
        Dim lCat As ObjectCategory = New ObjectCategory().GetObjectCategoryByID(liId)
        Assert.Equal(lsName, lCat.CategoryName)
        ' A category created with ParentID 0 sits at level 1.
        Assert.Equal(1, lCat.CategoryLevel)
        ' An update of the description alone keeps the mapping read back with the category.
        lCat.Description = "Roads and bridges"
        lCat.UpdateObjectCategory()
        ' GetObjectCategory takes the organisation and the ids as comma-separated text, and
        ' answers rows that include the mapping columns.
        Dim lRow As DataRow = lCat.GetObjectCategory(liOrgId, CStr(liId)).Rows(0)
        Assert.Equal({7, 1, 2, 3, 11}, {"ClsId", "SubClsId", "Severity", "Nature", "FormId"}.Select(Function(c) CInt(lRow(c))).ToArray())
        ' No department was given at creation, so DeptId reads as DBNull rather than 0.
        Assert.True(IsDBNull(lRow("DeptId")))
        lCat.Description = "Highways"
        ' This second update also changes the class and adds a department, which shows that an
        ' update writes the mapping columns and not only the description.
        lCat.ClassID = 8
        lCat.DepartmentID = NewDepartmentId(liOrgId)
        lCat.UpdateObjectCategory()
        Assert.Null(lCat.VErr)
        lRow = lCat.GetObjectCategory(liOrgId, CStr(liId)).Rows(0)
        Assert.Equal("Highways", CStr(lRow("Description")))
        Assert.Equal(8, CInt(lRow("ClsId")))
        Assert.Equal(lCat.DepartmentID, CInt(lRow("DeptId")))
        lCat.DeleteObjectCategory()
        Assert.Null(lCat.VErr)
        Assert.Null(New ObjectCategory().GetObjectCategoryByID(liId))
    End Sub

    <Fact>
    Sub AChildIsOneLevelBelowItsParentAndBlocksItsDelete()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lTop As ObjectCategory = NewCategory(liOrgId, Unique("Top"))
        Dim lMid As ObjectCategory = NewCategory(liOrgId, Unique("Mid"), lTop.CategoryID)
        Dim lLeaf As ObjectCategory = NewCategory(liOrgId, Unique("Leaf"), lMid.CategoryID)
        ' Each child is one level below its parent: top at 1, mid at 2 and leaf at 3.
        Assert.Equal({1, 2, 3}, {lTop, lMid, lLeaf}.Select(Function(c) CType(c.GetObjectCategoryByID(c.CategoryID), ObjectCategory).CategoryLevel).ToArray())
        ' The row for the mid category names its parent through ParentCategoryName.
        Assert.Equal(CStr(lTop.CategoryName), CStr(lTop.GetObjectCategory(liOrgId, CStr(lMid.CategoryID)).Rows(0)("ParentCategoryName")))
        ' Moved under the top category, the leaf takes the level below it.
        lLeaf.ParentID = lTop.CategoryID
        ' Changing the parent recomputes the level, so under the level-1 top the leaf becomes
        ' level 2.
        lLeaf.UpdateObjectCategory()
        Assert.Equal(2, CType(lLeaf.GetObjectCategoryByID(lLeaf.CategoryID), ObjectCategory).CategoryLevel)
        ' The top category still has the mid category under it, so its delete is refused with code
        ' 27.
        lTop.DeleteObjectCategory()
        Assert.Equal(27L, lTop.VErr.Code)
        Assert.Equal("Cannot delete category as there is a reference with parent category", lTop.VErr.Description)
        ' A Record$Location row whose LocationType holds the mid category's id is added directly.
        ' With that row present, deleting the mid category gives 38 and the category can still be
        ' found.
        clsDataAccessFunctions.AddData("INSERT INTO Record$Location (LocationName, LocationType) VALUES ('Ward 1', " & lMid.CategoryID & ")")
        lMid.DeleteObjectCategory()
        Assert.Equal(38L, lMid.VErr.Code)
        Assert.NotNull(lTop.GetObjectCategoryByID(lMid.CategoryID))
    End Sub

    <Fact>
    Sub ACategoryThatCannotBeReadIsReported()
        Dim liId As Integer = NewCategory(NewOrganisation(), Unique("Parks")).CategoryID
        ' Severity is set to NULL outside the class, and reading the category back must then raise
        ' rather than answer a partly filled object.
        clsDataAccessFunctions.UpdateData("UPDATE CategoryMapping SET Severity = NULL WHERE CategoryId = " & liId)
        Assert.ThrowsAny(Of Exception)(Function() New ObjectCategory().GetObjectCategoryByID(liId))
    End Sub

    <Fact>
    Sub DuplicatesAndMissingReferencesGiveTheirCodes()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lsName As String = Unique("Water")
        NewCategory(liOrgId, lsName)
        Dim lsFree As String = Unique("Free")
        ' Each row changes exactly one input from a valid create and states its expected code and
        ' text: a taken name gives 5, a taken short name gives 6 (lsName & "S" is the short name
        ' NewCategory gave the first category), an unknown parent gives 8, an unknown organisation
        ' gives 3, an unknown office gives 2 and an unknown department gives 9.
        For Each lBad In {New With {.Name = lsName, .Short = lsFree, .Org = liOrgId, .Parent = 0, .Office = 0, .Dept = 0, .Err = 5L, .Text = "Name already exist"},
                          New With {.Name = lsFree, .Short = lsName & "S", .Org = liOrgId, .Parent = 0, .Office = 0, .Dept = 0, .Err = 6L, .Text = "Shortname already exist"},
                          New With {.Name = lsFree, .Short = lsFree, .Org = liOrgId, .Parent = 999999, .Office = 0, .Dept = 0, .Err = 8L, .Text = "No such category exist"},
                          New With {.Name = lsFree, .Short = lsFree, .Org = liOrgId + 100000, .Parent = 0, .Office = 0, .Dept = 0, .Err = 3L, .Text = "No Such Organisation Present"},
                          New With {.Name = lsFree, .Short = lsFree, .Org = liOrgId, .Parent = 0, .Office = 999999, .Dept = 0, .Err = 2L, .Text = "No Such Location exist"},
                          New With {.Name = lsFree, .Short = lsFree, .Org = liOrgId, .Parent = 0, .Office = 0, .Dept = 999999, .Err = 9L, .Text = "No such department exist"}}
            Dim lCat As New ObjectCategory With {.CategoryName = lBad.Name, .CategoryShortName = lBad.Short, .OrgID = lBad.Org, .ParentID = lBad.Parent,
                                                 .CreatedOfficeId = lBad.Office, .DepartmentID = lBad.Dept}
            lCat.CreateObjectCategory()
            Assert.Equal(lBad.Err, lCat.VErr.Code)
            Assert.Equal(lBad.Text, lCat.VErr.Description)
        Next
        ' Nothing of the failed creates stays behind.
        Assert.Equal(0, New ObjectCategory().GetObjectCategory(liOrgId, , lsFree).Rows.Count)
        Dim lOther As ObjectCategory = NewCategory(liOrgId, Unique("Sewer"))
        ' Update checks for duplicates as well: the first category's short name gives 6, and a
        ' parent id far above this category's own gives 8.
        lOther.CategoryShortName = lsName & "S"
        lOther.UpdateObjectCategory()
        Assert.Equal(6L, lOther.VErr.Code)
        lOther.CategoryShortName = Unique("Own")
        lOther.ParentID = lOther.CategoryID + 100000
        lOther.UpdateObjectCategory()
        Assert.Equal(8L, lOther.VErr.Code)
        ' With its own short name and no parent the update succeeds, and VErr is cleared again, so
        ' VErr reflects the latest call.
        lOther.ParentID = 0
        lOther.UpdateObjectCategory()
        Assert.Null(lOther.VErr)
    End Sub

    <Fact>
    Sub ListFiltersByClassParentLevelAndObjectAndRefusesABadSort()
        Dim liOrgId As Integer = NewOrganisation()
        Dim lsTag As String = Unique("C")
        ' The top category has class 5; B1 is its class-5 child tied to object 31; C1 is its
        ' class-6 child. Each filter below picks a different subset of these three.
        Dim liTop As Integer = NewCategory(liOrgId, "A" & lsTag, pbtClsId:=5).CategoryID
        Dim liB1 As Integer = NewCategory(liOrgId, "B" & lsTag, liTop, pbtClsId:=5, piObjectId:=31).CategoryID
        Dim liC1 As Integer = NewCategory(liOrgId, "C" & lsTag, liTop, pbtClsId:=6).CategoryID
        Dim lCat As New ObjectCategory
        ' This id list confines most queries to the three categories made here.
        Dim lsAll As String = liTop & "," & liB1 & "," & liC1
        Dim Ids = Function(ldt As DataTable) ldt.AsEnumerable().Select(Function(r) CInt(r("CategoryID"))).ToArray()
        ' With pbSortOrder False the rows come back in descending order: C1, B1, then the top
        ' category.
        Assert.Equal({liC1, liB1, liTop}, Ids(lCat.GetObjectCategory(liOrgId, lsAll, pbSortOrder:=False)))
        Assert.Equal({liTop, liB1}, Ids(lCat.GetObjectCategory(liOrgId, lsAll, pbtClsId:=5)))
        Assert.Equal({liB1, liC1}, Ids(lCat.GetObjectCategory(liOrgId, lsAll, psParentID:=CStr(liTop))))
        ' Level 2 picks both children of the level-1 top category.
        Assert.Equal({liB1, liC1}, Ids(lCat.GetObjectCategory(liOrgId, lsAll, psCategoryLevel:="2")))
        Assert.Equal({liB1}, Ids(lCat.GetObjectCategory(liOrgId, lsAll, psObjectIds:="31")))
        ' A short-name filter alone, with no id list, finds C1 by the short name NewCategory built
        ' as its name plus S.
        Assert.Equal({liC1}, Ids(lCat.GetObjectCategory(liOrgId, psCategoryShortName:="C" & lsTag & "S")))
        ' A different organisation sees none of these categories, even when given the same ids.
        Assert.Empty(Ids(lCat.GetObjectCategory(NewOrganisation(), lsAll)))
        ' A sort value carrying a second statement, and an id list that would widen the condition,
        ' must each raise. The count of three afterwards shows that no row was removed.
        Assert.ThrowsAny(Of Exception)(Function() lCat.GetObjectCategory(liOrgId, lsAll, psSortOn:="CategoryName; DELETE FROM CategoryMapping"))
        Assert.ThrowsAny(Of Exception)(Function() lCat.GetObjectCategory(liOrgId, liTop & ") OR (1=1"))
        Assert.Equal(3, lCat.GetObjectCategory(liOrgId, lsAll).Rows.Count)
    End Sub
End Class
