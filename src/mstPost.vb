' MstPost reads, writes and searches posts held in Mst_Post, each with three child lists:
' departments, areas and the posts it reports to. GetmyDetails fills the scalar properties from
' one joined row through FillData. GetPostDepts, GetPostAreas and GetPostReportTO append child
' objects to the three ArrayLists. save writes the post, then deletes and re-inserts each child
' list under the post's ID, all inside one transaction, and reports failure through VErr rather
' than throwing. The remaining functions build SQL from optional filters and return tables,
' datasets or id strings, passing caller-supplied id lists through CleanIdList first.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.reflection
Imports System.Collections
Imports RALNETEC.DataAccess
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports System.Text.RegularExpressions

#End Region

''' <summary>
''' A post is a node in a parent/child hierarchy; ParentID, ID and the cyclic-reference check used
''' below are worked through the inherited clsHierarchy members.
''' </summary>
Public Class MstPost
    Inherits RALNETEC.DataAccess.clsHierarchy

#Region "Class Member Declarations"


    Private _msPostShortName As String
    Private _msPostName As String
    Private _mdtFormationDate As Date
    Private _msOrderRef As String
    Private _mdtOrderDate As Date
    Private _miOrgID As Integer
    Private _mbtStatus As Byte
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    Private _miOfficeId As Integer
    Private _msEmpName As String
    Private _msDesignationName As String
    Private _miDesignationId As Integer
    ''' <summary>
    ''' save and DeletePost set this to Nothing on entry and to a new VError when their Try block
    ''' fails, so callers test it after each call instead of catching an exception.
    ''' </summary>
    Public VErr As VError
    ''' <summary>
    ''' Comma-separated department ids that save marks as headed by this post; it can only be set,
    ''' and save reads it once per call.
    ''' </summary>
    Private msHeadDeptIds As String
    ''' <summary>
    ''' Filled only by FillData from the joined location name; save never writes it back.
    ''' </summary>
    Private msOfficeName As String

    ''' <summary>
    ''' Holds MstPostDepartment objects; GetPostDepts appends to it and SaveDetails rewrites the
    ''' table from it.
    ''' </summary>
    Private mAlPostDept As New ArrayList

    ''' <summary>
    ''' Holds MstPostArea objects; GetPostAreas appends to it and SaveDetails rewrites the table
    ''' from it.
    ''' </summary>
    Private mAlPostArea As New ArrayList

    ''' <summary>
    ''' Holds mstPostReportTo objects; GetPostReportTO appends to it and SaveReportTo rewrites the
    ''' table from it.
    ''' </summary>
    Private mAlReportTo As New ArrayList

    ''' <summary>
    ''' The setter swaps the whole list. save casts every element to MstPostArea in a For Each, so
    ''' an element of another type, or a list set to Nothing, throws there and save rolls back and
    ''' reports the error through VErr.
    ''' </summary>
    Public Property objPostArea() As ArrayList
        Get
            Return mAlPostArea
        End Get
        Set(ByVal Value As ArrayList)
            mAlPostArea = Value
        End Set
    End Property

    ''' <summary>
    ''' Same contract as objPostArea, with every element cast to MstPostDepartment during save.
    ''' </summary>
    Public Property objPostDept() As ArrayList
        Get
            Return mAlPostDept
        End Get
        Set(ByVal Value As ArrayList)
            mAlPostDept = Value
        End Set
    End Property

    ''' <summary>
    ''' Same contract as objPostArea, with every element cast to mstPostReportTo during save.
    ''' </summary>
    Public Property objPostReportTo() As ArrayList
        Get
            Return mAlReportTo
        End Get
        Set(ByVal Value As ArrayList)
            mAlReportTo = Value
        End Set
    End Property

    Private miSequenceNo As Integer

#End Region

#Region "Class Property Declarations"

    ''' <summary>
    ''' Read-only, because the value comes from the location join in GetmyDetails and is not a
    ''' column of Mst_Post.
    ''' </summary>
    Public ReadOnly Property OfficeName() As String
        Get
            OfficeName = msOfficeName
        End Get
    End Property

    ''' <summary>
    ''' Write-only input for save; leaving it unset makes CleanIdList return Nothing, which compares
    ''' equal to "" in VB, so no department is assigned.
    ''' </summary>
    Public WriteOnly Property HeadDeptIds() As String
        Set(ByVal Value As String)
            msHeadDeptIds = Value
        End Set
    End Property

    Public Property OfficeId() As Int32

        Get
            Return _miOfficeId
        End Get
        Set(ByVal Value As Int32)
            _miOfficeId = Value
        End Set
    End Property

    Public Property PostName() As String
        Get
            Return _msPostName
        End Get
        Set(ByVal Value As String)
            _msPostName = Value
        End Set
    End Property

    Public Property PostShortName() As String
        Get
            Return _msPostShortName

        End Get
        Set(ByVal Value As String)
            _msPostShortName = Value
        End Set
    End Property

    Public Property FormationDate() As Date
        Get
            Return _mdtFormationDate
        End Get
        Set(ByVal Value As Date)
            _mdtFormationDate = Value
        End Set
    End Property

    Public Property OrderDate() As Date
        Get
            Return _mdtOrderDate
        End Get
        Set(ByVal Value As Date)
            _mdtOrderDate = Value
        End Set
    End Property


    Public Property OrderRef() As String
        Get
            Return _msOrderRef
        End Get
        Set(ByVal Value As String)
            _msOrderRef = Value
        End Set
    End Property

    ''' <summary>
    ''' Used as the mandatory filter in every list query below.
    ''' </summary>
    Public Property OrgID() As Int32
        Get
            Return _miOrgID
        End Get
        Set(ByVal Value As Int32)
            _miOrgID = Value
        End Set
    End Property


    Public Property Status() As Byte
        Get
            Return _mbtStatus
        End Get
        Set(ByVal Value As Byte)
            _mbtStatus = Value
        End Set
    End Property


    ''' <summary>
    ''' Written only by the INSERT branch of save; the UPDATE leaves the stored value untouched.
    ''' </summary>
    Public Property CreatedOn() As Date
        Get
            Return _mdtCreatedOn
        End Get
        Set(ByVal Value As Date)
            _mdtCreatedOn = Value
        End Set
    End Property

    ''' <summary>
    ''' save writes whatever value is held here, so a caller has to set it before saving.
    ''' </summary>
    Public Property ModifiedOn() As Date
        Get
            Return _mdtModifiedOn
        End Get
        Set(ByVal Value As Date)
            _mdtModifiedOn = Value
        End Set
    End Property

    Public Property DesignationId() As Integer
        Get
            Return _miDesignationId
        End Get
        Set(ByVal Value As Integer)
            _miDesignationId = Value
        End Set
    End Property

    ''' <summary>
    ''' Saved on insert and update; ordering in the list queries uses Mst_PostOPT.OptLevel instead.
    ''' </summary>
    Public Property SequenceNo() As Integer
        Get
            Return miSequenceNo
        End Get
        Set(ByVal Value As Integer)
            miSequenceNo = Value
        End Set
    End Property


    ''' <summary>
    ''' Filled only by GetmyDetails, from the inner join to Designation.
    ''' </summary>
    Public ReadOnly Property DesignationName() As String
        Get
            DesignationName = _msDesignationName
        End Get
    End Property

    ''' <summary>
    ''' Filled only by GetmyDetails; it is "" when no Person row points at the post.
    ''' </summary>
    Public ReadOnly Property EmployeeName() As String
        Get
            EmployeeName = _msEmpName
        End Get
    End Property

#End Region

#Region " Class Constants "
    Public Enum STATUS_TYPE
        CREATE = 1
        UPDATE = 2
        DELETE = 3
        ACTUAL_UPDATE = 4
    End Enum

#End Region

#Region "General Methods"

    ''' <summary>
    ''' Loads one post by ID. The inner joins to office location and designation mean a post missing
    ''' either returns no row, and nothing is loaded. The Person left join can give several rows for
    ''' one post, and only the first is used. Errors are raised again to the caller.
    ''' </summary>
    Public Sub GetmyDetails(ByVal piID As Long)
        Dim lsSql As String
        Dim ldtblGetmyDetails As DataTable
        Try
            ' piID is joined into the text as a number. The inner joins drop a post whose OfficeId
            ' or DesignationId has no matching row.
            lsSql = "SELECT MP.*,P.Name as EmployeeName,Desig.DesignationName,RL.LocationName OfficeName " & _
            " FROM mst_post MP " & _
            " LEFT OUTER JOIN person P on p.PostId=MP.id  " & _
            "Inner join Record$location RL on RL.LocationID = MP.Officeid  " & _
            "Inner Join Designation  Desig on MP.DesignationId = Desig.DesignationId  " & _
        " WHERE MP.id=" & piID

            ' An empty table name and a Nothing dataset make GetData return a new DataSet, and its
            ' first table holds the result.
            ldtblGetmyDetails = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            ' With zero rows nothing is assigned, so properties keep any values from an earlier
            ' load.
            If ldtblGetmyDetails.Rows.Count > 0 Then
                Me.FillData(ldtblGetmyDetails.Rows(0))
            End If
        Catch ex As Exception
            ' Err.Raise raises the error again with the number, source and description taken from
            ' Err.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            ' Runs on success and failure alike; the table is disposed because only the copied
            ' property values are kept.
            If Not ldtblGetmyDetails Is Nothing Then ldtblGetmyDetails.Dispose()
            ldtblGetmyDetails = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Appends one MstPostDepartment per Mst_PostDept row of the post. DeptName is '' when no
    ''' department row matches. Errors are raised again to the caller.
    ''' </summary>
    Public Sub GetPostDepts(ByVal piPostID As Long)
        Dim lsSql As String
        Dim ldtblGetPostDepartment As DataTable
        Dim lrowGetPostDepartment As DataRow
        Dim lPostDepartment As MstPostDepartment
        Try
            ' Each row carries the Mst_PostDept columns plus DeptName, which
            ' MstPostDepartment.FillData receives with the rest of the row.
            lsSql = " SELECT Mst_PostDept.*,isnull(Dept.DeptShortName ,'') DeptName" & _
                    " FROM Mst_PostDept " & _
                    " Left Outer join Department Dept on Dept.DeptID = Mst_PostDept.DeptID " & _
            " WHERE PostId = " & piPostID


            ldtblGetPostDepartment = GetData(lsSql, "", Nothing, "DataSource").Tables(0)

            For Each lrowGetPostDepartment In ldtblGetPostDepartment.Rows

                lPostDepartment = New MstPostDepartment
                lPostDepartment.FillData(lrowGetPostDepartment)
                ' The list is never cleared here, so calling this twice for the same post holds
                ' each department twice, and save would then write both copies.
                mAlPostDept.Add(lPostDepartment)
                lPostDepartment = Nothing
            Next


        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If Not ldtblGetPostDepartment Is Nothing Then ldtblGetPostDepartment.Dispose()
            ldtblGetPostDepartment = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Appends one MstPostArea per Mst_PostArea row of the post, with LocationShortName "" when no
    ''' location matches. Like GetPostDepts it does not clear the list first, and errors are raised
    ''' again to the caller.
    ''' </summary>
    Public Sub GetPostAreas(ByVal piPostID As Long)
        Dim lsSql As String
        Dim ldtblGetPostArea As DataTable
        Dim lrowGetPostArea As DataRow
        Dim lPostArea As MstPostArea
        Try
            ' The left join keeps area rows whose LocationID has no Record$Location row.
            lsSql = " SELECT Mst_PostArea.*, isnull(RLOC.LocationShortName,'') LocationShortName" & _
                    " FROM Mst_PostArea " & _
                    " Left Outer join Record$Location RLOC on RLOC.LocationID = Mst_PostArea.LocationID " & _
            " WHERE PostID = " & piPostID


            ldtblGetPostArea = GetData(lsSql, "", Nothing, "DataSource").Tables(0)

            For Each lrowGetPostArea In ldtblGetPostArea.Rows

                lPostArea = New MstPostArea
                lPostArea.FillData(lrowGetPostArea)
                ' Each new object is added to the same list that SaveDetails later writes back.
                mAlPostArea.Add(lPostArea)
                lPostArea = Nothing
            Next


        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If Not ldtblGetPostArea Is Nothing Then ldtblGetPostArea.Dispose()
            ldtblGetPostArea = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one mstPostReportTo per post that piPostID reports to, labelled as
    ''' PostName-PersonName, with the reporting post's designation and office. piDepID takes effect
    ''' only when piDesgID is positive; with piDesgID 5 and piDepID left at -1, the join requires
    ''' DeptID = -1.
    ''' </summary>
    Public Sub GetPostReportTO(ByVal piPostID As Long, Optional ByVal piDesgID As Long = -1, Optional ByVal piDepID As Long = -1)
        Dim lsSql As String
        Dim ldtblPostReportTo As DataTable
        Dim lrowPostReportTo As DataRow
        Dim lmstPostReportTo As mstPostReportTo
        ' The two branches build the same query and differ only in the string concatenation
        ' operator, || here and + in the other branch.
        If UCase(GetDataSourceType()) = "ORACLE" Then
            lsSql = " SELECT Mst_PostReportTo.*,  " & _
                    "(Mst_Post.PostName || '-' || isnull(Person.Name,'')) as ReportTo ," & _
                    " Mst_Post.DesignationID as DesgID ,Mst_Post.OfficeID, " & _
                    " RL.LocationName as OfficeName " & _
                    " FROM Mst_PostReportTo " & _
                    " Inner Join Mst_Post on Mst_Post.ID = Mst_PostReportTo.ReportToID " & _
                    " Inner Join Record$Location RL on Mst_Post.OfficeID = RL.LocationID " & _
                    " Left Outer Join Person on Person.PostID = Mst_Post.ID "
            ' Not piDesgID <= 0 means piDesgID > 0; the department join and the designation filter
            ' use the same test, so they are added together or not at all.
            If Not piDesgID <= 0 Then
                lsSql = lsSql & " Inner join Mst_PostDept on Mst_PostDept.PostID  = Mst_Post.ID " & _
                        " And Mst_PostDept.DeptID = " & piDepID
            End If
            lsSql = lsSql & " WHERE Mst_PostReportTo.PostId = " & piPostID
            If Not piDesgID <= 0 Then
                lsSql = lsSql & " And Mst_Post.DesignationID = " & piDesgID
            End If
        Else
            ' For any source type other than ORACLE, + joins the post name and the person name.
            lsSql = " SELECT Mst_PostReportTo.*,  " & _
                    "(Mst_Post.PostName + '-' + isnull(Person.Name,'')) as ReportTo ," & _
                    " Mst_Post.DesignationID as DesgID ,Mst_Post.OfficeID, " & _
                    " RL.LocationName as OfficeName " & _
                    " FROM Mst_PostReportTo " & _
                    " Inner Join Mst_Post on Mst_Post.ID = Mst_PostReportTo.ReportToID " & _
                    " Inner Join Record$Location RL on Mst_Post.OfficeID = RL.LocationID " & _
                    " Left Outer Join Person on Person.PostID = Mst_Post.ID "
            If Not piDesgID <= 0 Then
                lsSql = lsSql & " Inner join Mst_PostDept on Mst_PostDept.PostID  = Mst_Post.ID " & _
                        " And Mst_PostDept.DeptID = " & piDepID
            End If
            lsSql = lsSql & " WHERE Mst_PostReportTo.PostId = " & piPostID
            If Not piDesgID <= 0 Then
                lsSql = lsSql & " And Mst_Post.DesignationID = " & piDesgID
            End If
        End If

        ' The SQL text is built before this Try, so only the fetch and the filling of the objects
        ' are covered by the error handling.
        Try
            ldtblPostReportTo = GetData(lsSql, "", Nothing, "DataSource").Tables(0)

            ' A reporting post with several Person rows produces one row per person, and each one
            ' becomes its own list entry.
            For Each lrowPostReportTo In ldtblPostReportTo.Rows

                lmstPostReportTo = New mstPostReportTo
                lmstPostReportTo.FillData(lrowPostReportTo)
                mAlReportTo.Add(lmstPostReportTo)
                lmstPostReportTo = Nothing
            Next


        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            If Not ldtblPostReportTo Is Nothing Then ldtblPostReportTo.Dispose()
            ldtblPostReportTo = Nothing
        End Try
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Values are assigned by implicit conversion, so a DBNull in any column except EmployeeName
    ''' throws InvalidCastException, which is raised again to GetmyDetails and from there to its
    ''' caller.
    ''' </summary>
    Private Sub FillData(ByVal dtPostMast As DataRow)
        Try
            ID = dtPostMast("ID")
            PostName = dtPostMast("PostName")
            PostShortName = dtPostMast("PostShortname")
            ParentID = dtPostMast("ParentId")
            FormationDate = dtPostMast("FormationDate")
            OrderRef = dtPostMast("OrderReferance")
            OrderDate = dtPostMast("OrderDate")
            OrgID = dtPostMast("OrgId")
            Status = dtPostMast("Status")
            CreatedOn = dtPostMast("CreatedOn")
            ModifiedOn = dtPostMast("ModifiedOn")
            OfficeId = dtPostMast("OfficeId")
            DesignationId = dtPostMast("DesignationId")
            SequenceNo = dtPostMast("SequenceNo")
            _msDesignationName = dtPostMast("DesignationName")
            ' EmployeeName is the only column checked for DBNull, because the Person join is the
            ' only outer join in GetmyDetails.
            _msEmpName = IIf(IsDBNull(dtPostMast("EmployeeName")), "", dtPostMast("EmployeeName"))
            msOfficeName = dtPostMast("OfficeName")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

    'Keeps a list of ids only: digits, commas, signs and spaces
    Private Shared Function CleanIdList(ByVal psIds As String) As String
        ' Nothing passes through unchanged; the callers then compare it with "", which VB treats
        ' as equal, so no filter is added.
        If psIds Is Nothing Then Return psIds
        ' The pattern also accepts the empty string, so "" comes back as "" and the caller skips
        ' that filter. Example: "3, 7,12" is kept as it is.
        If Regex.IsMatch(psIds, "^[0-9,\- ]*$") Then Return psIds
        ' Anything else, for example "3;7", becomes "0", so the filter narrows to id 0 instead of
        ' disappearing.
        Return "0"
    End Function


#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Inserts when ID &lt;= 0, otherwise updates. It then writes the multilevel fields and
    ''' rewrites the child lists. An error rolls all of it back and is reported through VErr.
    ''' </summary>
    Public Sub save()
        ' Cleared first so a VError left by an earlier call is not mistaken for a failure of this
        ' one.
        VErr = Nothing
        Dim lbOpenTrans As Boolean
        Try

            Dim lsSql As String
            ' The Boolean from BeginTrans is passed to both RollBackTrans and CommitTrans, which
            ' receive the same flag on every path.
            lbOpenTrans = BeginTrans("DataSource")
            ' A new post has ID <= 0; AddData supplies the real ID, which the later steps need.
            If ID <= 0 Then

                lsSql = "INSERT INTO Mst_Post(" & _
           "PostName," & _
           "PostShortname," & _
           "ParentId," & _
           "FormationDate," & _
           "OrderReferance," & _
           "OrderDate," & _
           "OrgId," & _
           "Status," & _
           "CreatedOn," & _
           "ModifiedOn," & _
           "OfficeId," & _
           "DesignationId, " & _
           "SequenceNo) " & _
           "VALUES (" & _
           clsFunctions.GetQuote(PostName, False) & "," & _
           clsFunctions.GetQuote(PostShortName, False) & "," & _
           ParentID & "," & _
           clsFunctions.GetQuote(FormationDate) & "," & _
           clsFunctions.GetQuote(OrderRef, False) & "," & _
           clsFunctions.GetQuote(OrderDate) & "," & _
           OrgID & "," & _
           Status & "," & _
           clsFunctions.GetQuote(CreatedOn) & "," & _
           clsFunctions.GetQuote(ModifiedOn) & "," & _
           OfficeId & "," & _
           DesignationId & "," & _
           SequenceNo & ")"
                ' The returned ID replaces the placeholder, so the department, area and report-to
                ' rows written below are attached to the new post.
                ID = AddData(lsSql, "Mst_Post", "DataSource")
            Else
                'made the headdeptid zero to remove the from the department
                lsSql = "UPDATE Department SET DeptHeadID = 0 where DeptHeadID = " & ID
                ' Only the update path clears old department heads; a new post cannot head
                ' anything yet.
                UpdateData(lsSql, "DataSource")
                ' CreatedOn is left out, so an update never changes the creation date.
                lsSql = "UPDATE Mst_Post SET " & _
                "PostName=" & _
                clsFunctions.GetQuote(PostName, False) & "," & _
                "PostShortname=" & _
                clsFunctions.GetQuote(PostShortName, False) & "," & _
                "ParentId=" & _
                ParentID & "," & _
                "FormationDate=" & _
                clsFunctions.GetQuote(FormationDate) & "," & _
                "OrderReferance=" & _
                clsFunctions.GetQuote(OrderRef, False) & "," & _
                "OrderDate=" & _
                clsFunctions.GetQuote(OrderDate) & "," & _
                "OrgId=" & _
                OrgID & "," & _
                "Status=" & _
                Status & "," & _
                "ModifiedOn=" & _
                clsFunctions.GetQuote(ModifiedOn) & "," & _
                "DesignationId=" & _
                DesignationId & "," & _
                "SequenceNo=" & _
                SequenceNo & "," & _
                "OfficeId=" & _
                OfficeId & _
                " WHERE ID=" & _
                ID

                UpdateData(lsSql, "DataSource")
            End If
            ' The post heads the departments listed in HeadDeptIds.
            Dim lsHeadDeptIds As String = CleanIdList(msHeadDeptIds)
            ' Example: post 12 with HeadDeptIds "4,9" first has every department it headed reset
            ' to 0, then departments 4 and 9 get DeptHeadID 12.
            If lsHeadDeptIds <> "" Then
                UpdateData("UPDATE Department SET DeptHeadID = " & ID & " WHERE DeptID IN (" & lsHeadDeptIds & ")", "DataSource")
            End If

            'To save the multilevel fields.
            UpdateData(SaveData("Mst_Post", "DataSource"), "DataSource")
            ' Runs after the ID is final, because both helpers write child rows keyed on it.
            SaveDetails()
            SaveReportTo()

        Catch ex As Exception
            ' Errors end up here instead of reaching the caller, so VErr is the only sign that the
            ' save failed.
            RollBackTrans(lbOpenTrans, "DataSource")
            VErr = New VError
            VErr.SetErrorMsg(ERROR_UNKNOWN, GetErrorMessage(ERROR_UNKNOWN))
        Finally
            ' Runs on both paths, after RollBackTrans when an error occurred.
            CommitTrans(lbOpenTrans, "DataSource")
        End Try

    End Sub


    ''' <summary>
    ''' Rewrites the department and area children by deleting every row of the post and then saving
    ''' each list entry again. An empty list therefore leaves the post with no rows in that table.
    ''' </summary>
    Private Sub SaveDetails()
        Dim lsSql As String
        lsSql = "DELETE FROM Mst_PostDept WHERE PostID = " & ID
        DeleteData(lsSql, "DataSource")
        Dim lPostDepartment As MstPostDepartment
        For Each lPostDepartment In mAlPostDept

            ' PostID is set from the current ID, so entries loaded from another post or created
            ' before the insert are written against this post.
            lPostDepartment.PostID = ID
            ' Cleared to 0 because the rows the old ids referred to were just deleted.
            lPostDepartment.ID = 0
            lPostDepartment.Save()

        Next
        'Delete the post Area before saving 
        lsSql = "DELETE FROM Mst_PostArea WHERE PostID = " & ID
        DeleteData(lsSql, "DataSource")
        Dim lmstPostArea As MstPostArea
        For Each lmstPostArea In mAlPostArea
            lmstPostArea.PostID = ID
            ' Area entries keep their id in PostAreaID, which is cleared for the same reason.
            lmstPostArea.PostAreaID = 0
            lmstPostArea.Save()
        Next

    End Sub

    ''' <summary>
    ''' Rewrites Mst_PostReportTo for the post in the same delete-then-save way as SaveDetails.
    ''' </summary>
    Private Sub SaveReportTo()
        Dim lsSql As String
        lsSql = "DELETE FROM Mst_PostReportTo WHERE PostID = " & ID
        DeleteData(lsSql, "DataSource")

        Dim lmstPostReportTo As mstPostReportTo
        For Each lmstPostReportTo In mAlReportTo
            lmstPostReportTo.PostID = ID
            ' Cleared to 0 because the row with the old id was just deleted.
            lmstPostReportTo.ID = 0
            lmstPostReportTo.Save()
        Next
    End Sub

    ''' <summary>
    ''' Only posts with a Mst_PostOPT row whose ParentID equals its own ID are listed, ordered by
    ''' OptLevel. Office, designation and department filters are added only when given. Any error is
    ''' swallowed, so the result is Nothing.
    ''' </summary>
    Public Function GetListofPosts(ByVal plOrgId As Integer, Optional ByVal psOfficeId As String = "", Optional ByVal plDesignationId As Integer = 0, Optional ByVal plDepartmentID As Integer = 0) As DataTable
        'Function would return the data table with the top level's list of Posts passed.
        Dim lsSql As String
        Dim ldt As DataTable
        ' psOfficeId is inserted into IN (...) below, so it is reduced to an id list here, before
        ' the Try.
        psOfficeId = CleanIdList(psOfficeId)
        Try

            lsSql = "SELECT MstP.ID,MstP.PostName,MstP.PostShortname,MstP.ParentId, ISNULL(P.ShortName, '') AS EmployeeName " & _
                    " FROM Mst_Post MstP " & _
                    " LEFT OUTER JOIN Person P ON P.PostID = MstP.ID " & _
                    " Inner Join Mst_PostOPT on Mst_PostOPt.ID = Mstp.ID and Mst_PostOPt.ID = Mst_PostOPt.ParentID "
            ' The department filter is an inner join, so posts with no Mst_PostDept row for that
            ' department drop out.
            If plDepartmentID > 0 Then
                lsSql = lsSql & " INNER JOIN Mst_PostDept on MstP.ID = Mst_PostDept.PostID " & _
                                " and Mst_PostDept.DeptId = " & plDepartmentID
            End If

            ' OrgId is always filtered, so every post returned belongs to plOrgId.
            lsSql = lsSql & " WHERE MstP.OrgId = " & plOrgId
            'Multi office selection
            If psOfficeId <> "" Then
                lsSql = lsSql & " AND MstP.OfficeId in (" & psOfficeId & ")"
            End If

            If plDesignationId > 0 Then
                lsSql = lsSql & " AND MstP.DesignationId=" & plDesignationId
            End If
            lsSql = lsSql & " Order By Mst_PostOPT.OptLevel"

            ' A post with several Person rows appears once per person.
            ldt = GetData(lsSql, "", Nothing, "DataSource").Tables(0)

        Catch ex As Exception
            'no handling
        End Try
        Return ldt
    End Function
    'This method will return all the Ids of the posts
    Public Function GetPostIDs(ByVal plOrgId As Integer, Optional ByVal psOfficeId As String = "", Optional ByVal plDesignationId As Integer = 0, Optional ByVal plDeptID As Integer = 0) As String
        'Function Returns the string containing coma seperated ids
        Dim lsSql As String
        ' Stays Nothing if anything below fails, because the Catch does nothing.
        Dim lsPostIds As String
        psOfficeId = CleanIdList(psOfficeId)
        Try

            ' A WHERE fragment without the keyword, passed as one quoted argument to the GetList
            ' procedure. The numbers and cleaned id lists it holds add no quote characters.
            lsSql = " OrgId = " & plOrgId
            'Multi office selection
            If psOfficeId <> "" Then
                lsSql = lsSql & " AND OfficeId in (" & psOfficeId & ")"
            End If

            If plDesignationId > 0 Then
                lsSql = lsSql & " AND DesignationId = " & plDesignationId
            End If
            If plDeptID > 0 Then
                ' The department filter is a subquery here rather than a join, so a post is listed
                ' once even when it has several departments.
                lsSql = lsSql & " AND ID IN (SELECT PostID FROM Mst_PostDept WHERE DeptID = " & plDeptID & ")"
            End If
            'Uses the stored procedure GetList
            lsPostIds = GetData("Exec GetList 'ID' , 'Mst_Post' , '" & lsSql & "'", "", Nothing, "DataSource").Tables(0).Rows(0).Item(0)

        Catch ex As Exception
            'no handling
        End Try
        ' The string is the first column of the first row GetList returns; a failure or an empty
        ' result gives Nothing.
        Return lsPostIds
    End Function

    ''' <summary>
    ''' Builds four queries with the same filters and loads them into one DataSet: posts in table1,
    ''' departments in table2, report-to posts in table3 and areas in table4. The child tables are
    ''' then related to table1 by post ID. plParentId -1 and pdArea -1 mean no filter, while 0 for
    ''' either is an active filter.
    ''' </summary>
    Public Function GetPosts(ByVal plOrgId As Integer, Optional ByVal psOfficeId As String = "", Optional ByVal plDesignationId As Integer = 0, Optional ByVal psPostIDs As String = "", Optional ByVal plDeptID As Integer = 0, Optional ByVal plParentId As Integer = -1, Optional ByVal pdArea As Double = -1) As DataSet
        'Function would return the data table with the top level's list of Posts passed.
        Dim lsSql, lsSqlDept, lsSqlReportTo, lSQLPostArea As String
        Dim ldsPost As DataSet
        Dim lbyType As Byte
        ' Both lists end up inside IN (...) in several queries, so they are reduced to id lists
        ' once, up front.
        psOfficeId = CleanIdList(psOfficeId)
        psPostIDs = CleanIdList(psPostIDs)
        Try
            ' Only table1 joins Mst_PostOPT, Record$Location and Designation, so it can hold fewer
            ' posts than the child queries match.
            lsSql = " SELECT MstP.ID,MstP.PostName,MstP.PostShortname,MstP.ParentId,MstP.FormationDate, " & _
                " MstP.OrderReferance,MstP.OrderDate,MstP.OrgId, " & _
                " MstP.Status,MstP.CreatedOn,MstP.ModifiedOn,MstP.OfficeId,MstP.DesignationId,Desig.DesignationName, " & _
                " ISNULL(P.ShortName, '') AS EmployeeName , " & _
                " RL.LocationName as OfficeName, " & _
                " P.PersonID, IsNull(P.Name,'') as Name " & _
                " FROM Mst_Post MstP " & _
                " LEFT OUTER JOIN Person P ON P.PostID = MstP.ID " & _
                " Inner Join Mst_PostOPT on Mst_PostOPt.ID = Mstp.ID and Mst_PostOPt.ID = Mst_PostOPt.ParentID " & _
                " Inner Join Record$Location RL on MstP.OfficeID = RL.LocationID " & _
                " Inner Join Designation  Desig on MstP.DesignationId = Desig.DesignationId "

            If plDeptID > 0 Then
                lsSql = lsSql & " inner join Mst_PostDept on Mst_PostDept.PostID  = MstP.ID " & _
                        " And Mst_PostDept.DeptID = " & plDeptID
            End If
            lsSql = lsSql & " WHERE MstP.OrgId=" & plOrgId

            ' ParentId 0 is a real filter; only the default -1 skips it.
            If plParentId > -1 Then
                lsSql = lsSql & " And MstP.ParentId = " & plParentId
            End If
            'Multi office selection
            If psOfficeId <> "" Then
                lsSql = lsSql & " AND MstP.OfficeId in (" & psOfficeId & ")"
            End If
            If plDesignationId > 0 Then
                lsSql = lsSql & " AND MstP.DesignationId=" & plDesignationId
            End If

            If psPostIDs <> "" Then
                lsSql = lsSql & " AND MstP.ID in (" & psPostIDs & ")"
            End If


            'Post type from the area
            If pdArea > 0 Then
                ' The area selects a post type that is matched against OrderReferance. Example:
                ' 2500 gives 2 and 150 gives 1.
                If pdArea > 2000 Then
                    lbyType = 2
                Else
                    lbyType = 1
                End If
            End If
            ' A pdArea of 0, or a negative value other than -1, leaves lbyType at 0 and filters
            ' OrderReferance = 0.
            If pdArea <> -1 Then
                lsSql = lsSql & " AND MstP.OrderReferance = " & lbyType
            End If

            lsSql = lsSql & " ORDER BY Mst_PostOPT.OptLevel"

            ' The inner join to department drops PostDept rows whose department no longer exists.
            lsSqlDept = "SELECT MstPD.PostId,MstPD.DeptId,D.DeptName " & _
                " FROM Mst_PostDept MstPD " & _
                " INNER JOIN department D on MstPD.DeptId=d.DeptId " & _
                " Inner Join Mst_Post MstP on MstPD.PostID = MstP.ID " & _
                " WHERE MstP.OrgId=" & plOrgId
            If plParentId > -1 Then
                lsSqlDept = lsSqlDept & " And MstP.ParentId = " & plParentId
            End If

            If plDeptID > 0 Then
                lsSqlDept = lsSqlDept & " And MstPD.DeptID = " & plDeptID

            End If
            If psOfficeId <> "" Then
                lsSqlDept = lsSqlDept & " AND MstP.OfficeId in (" & psOfficeId & ")"
            End If

            If plDesignationId > 0 Then
                lsSqlDept = lsSqlDept & " AND MstP.DesignationId=" & plDesignationId
            End If
            If psPostIDs <> "" Then
                lsSqlDept = lsSqlDept & " AND MstP.ID in (" & psPostIDs & ")"
            End If

            If pdArea <> -1 Then
                lsSqlDept = lsSqlDept & " AND MstP.OrderReferance = " & lbyType
            End If

            ' Mst_Post is joined twice: MstP filters the post and MstR supplies the name of the
            ' post it reports to.
            lsSqlReportTo = "SELECT MstPR.PostId,MstPR.ReportToID,MstR.Postname " & _
                " FROM Mst_PostReportTo MstPR " & _
                " Inner Join Mst_Post MstP on MstPR.PostID = MstP.ID " & _
                " Inner Join Mst_Post MstR on MstPR.ReportToID = MstR.ID "

            If plDeptID > 0 Then
                lsSqlReportTo = lsSqlReportTo & " inner join Mst_PostDept on Mst_PostDept.PostID  = MstP.ID " & _
                                        " And Mst_PostDept.DeptID = " & plDeptID

            End If


            lsSqlReportTo = lsSqlReportTo & " WHERE MstP.OrgId=" & plOrgId
            If plParentId > -1 Then
                lsSqlReportTo = lsSqlReportTo & " And MstP.ParentId = " & plParentId
            End If
            'Multi office selection
            If psOfficeId <> "" Then
                lsSqlReportTo = lsSqlReportTo & " AND MstP.OfficeId in (" & psOfficeId & ")"
            End If

            If plDesignationId > 0 Then
                lsSqlReportTo = lsSqlReportTo & " AND MstP.DesignationId=" & plDesignationId
            End If
            If psPostIDs <> "" Then
                lsSqlReportTo = lsSqlReportTo & " AND MstP.ID in (" & psPostIDs & ")"
            End If

            If pdArea <> -1 Then
                lsSqlReportTo = lsSqlReportTo & " AND MstP.OrderReferance = " & lbyType
            End If

            ' Unlike the other child queries, the post id filter here is applied to
            ' Mst_PostArea.PostId, and the department filter is a subquery.
            lSQLPostArea = " SELECT Mst_PostArea.*, isnull(RLOC.LocationName ,'') LocationName, isnull(RLOC.LocationShortName,'') LocationShortName" & _
                    " FROM Mst_PostArea " & _
                    " Left Outer join Record$Location RLOC on RLOC.LocationID = Mst_PostArea.LocationID " & _
                    " Inner Join Mst_Post MstP on Mst_PostArea.PostID = MstP.ID " & _
                " WHERE MstP.OrgId=" & plOrgId


            If plParentId > -1 Then
                lSQLPostArea = lSQLPostArea & " And MstP.ParentId = " & plParentId
            End If
            If psPostIDs <> "" Then
                lSQLPostArea = lSQLPostArea & " AND Mst_PostArea.PostId in (" & psPostIDs & ")"
            End If
            If psOfficeId <> "" Then
                lSQLPostArea = lSQLPostArea & " AND MstP.OfficeId in (" & psOfficeId & ")"
            End If
            If plDesignationId > 0 Then
                lSQLPostArea = lSQLPostArea & " AND MstP.DesignationId=" & plDesignationId
            End If
            If plDeptID > 0 Then
                lSQLPostArea = lSQLPostArea & " AND MstP.ID IN (SELECT PostID FROM Mst_PostDept WHERE DeptID = " & plDeptID & ")"
            End If
            If pdArea <> -1 Then
                lSQLPostArea = lSQLPostArea & " AND MstP.OrderReferance = " & lbyType
            End If

            ' Each call after the first adds its table to the same DataSet, so Tables(0) to
            ' Tables(3) in the relations below follow this order.
            ldsPost = GetData(lsSql, "table1", Nothing, "DataSource")
            ldsPost = GetData(lsSqlDept, "table2", ldsPost, "DataSource")
            '' Code added to view the reported person details
            ldsPost = GetData(lsSqlReportTo, "table3", ldsPost, "DataSource")

            ldsPost = GetData(lSQLPostArea, "table4", ldsPost, "DataSource")

            ' Relations.Add also creates constraints, so every PostID in tables 2 to 4 must exist
            ' in table1's ID; otherwise Add throws, the error is logged, and Nothing is returned.
            ldsPost.Relations.Add("PostDepartment", _
                    ldsPost.Tables(0).Columns("ID"), _
                    ldsPost.Tables(1).Columns("PostID"))

            ldsPost.Relations.Add("PostReportTo", _
            ldsPost.Tables(0).Columns("ID"), _
            ldsPost.Tables(2).Columns("PostID"))

            ldsPost.Relations.Add("PostArea", _
            ldsPost.Tables(0).Columns("ID"), _
            ldsPost.Tables(3).Columns("PostId"))

            Return ldsPost

        Catch ex As Exception
            ' The error is only logged, so a failed call returns Nothing.
            clsFunctions.ErrorLog(Now, "Coserver", "MStPost", "GetPosts", ex.Message)
        Finally
            If Not ldsPost Is Nothing Then ldsPost.Dispose()
        End Try
    End Function

   
    ''' <summary>
    ''' Returns posts of the office that no Person row points at. piDesigId 0 means every
    ''' designation. Any error is swallowed, so the result is Nothing.
    ''' </summary>
    Public Function GetVacantOfficePosts(ByVal piOfficeId As Int32, Optional ByVal piDesigId As Int32 = 0) As DataTable

        Dim lsSql As String
        Dim ldtbl As DataTable
        Try
            ' The two queries differ only in the designation condition.
            If piDesigId = 0 Then
                lsSql = "SELECT MstP.ID,MstP.PostName,MstP.PostShortName " & _
                      "FROM Mst_Post MstP " & _
                      "WHERE MstP.OfficeId =" & piOfficeId & _
                      " AND MstP.ID NOT IN (SELECT P.PostID FROM Person P)"

            Else
                lsSql = "SELECT MstP.ID,MstP.PostName,MstP.PostShortName " & _
                    "FROM Mst_Post MstP WHERE MstP.OfficeId =" & piOfficeId & _
                    " AND MstP.DesignationId=" & piDesigId & _
                    " AND MstP.ID NOT IN (SELECT P.PostID FROM Person P )"
            End If
            ldtbl = GetData(lsSql, "", Nothing, "DataSource").Tables(0)

        Catch ex As Exception
            'no handling
        End Try
        Return ldtbl
    End Function

    ''' <summary>
    ''' Deletes the Mst_Post row for ID inside a transaction. An error is reported through VErr.
    ''' </summary>
    Public Function DeletePost()
        ' Cleared first so the caller sees only this call's outcome.
        VErr = Nothing

        Dim lbOpenTrans As Boolean
        Try
            lbOpenTrans = BeginTrans("DataSource")
            Dim lsSql As String
            ' Only the Mst_Post row is deleted; this method leaves the post's rows in
            ' Mst_PostDept, Mst_PostArea and Mst_PostReportTo as they are.
            lsSql = "DELETE FROM Mst_Post WHERE ID = " & ID
            DeleteData(lsSql, "DataSource")

        Catch ex As Exception
            ' As in save, the error is caught and reported through VErr, and CommitTrans in
            ' Finally still runs.
            RollBackTrans(lbOpenTrans, "DataSource")
            VErr = New VError
            VErr.SetErrorMsg(ERROR_UNKNOWN, GetErrorMessage(ERROR_UNKNOWN))

        Finally
            CommitTrans(lbOpenTrans, "DataSource")
        End Try
    End Function


    'for CH Planning
    'Function to get list of assign post based on location id and designation id.
    Public Function getListOfAssignPost(Optional ByVal plLocID As Long = -1, Optional ByVal plDesignationID As Long = -1, Optional ByVal plPostId As Long = -1, Optional ByVal pdArea As Double = -1) As DataSet

        ' Lists post and location pairs from Mst_PostArea, optionally narrowed by location,
        ' designation, post and the area-derived post type. A post with several areas appears once
        ' per area.
        Dim lsSql As String
        Dim ldtbl As DataSet
        Dim lbyType As Byte
        'Post type from the area
        If pdArea > 0 Then
            ' Same mapping as GetPosts: above 2000 gives 2, above 0 gives 1, otherwise 0.
            If pdArea > 2000 Then
                lbyType = 2
            Else
                lbyType = 1
            End If
        End If
        Try
            ' Where 1=1 lets every optional filter below start with AND.
            lsSql = "SELECT P.PostName, P.DesignationId, RL.LocationId, RL.LocationName, MPA.PostId " & _
                    " FROM Mst_Post P Inner Join Mst_PostArea MPA On P.Id=MPA.PostID " & _
                    " Inner Join Record$Location RL On RL.LocationId=MPA.LocationId Where 1=1 "
            ' -1 is the only value that skips a filter; 0 filters for id 0.
            If plLocID <> -1 Then
                lsSql = lsSql & " AND MPA.LocationId = " & plLocID
            End If
            If plDesignationID <> -1 Then
                lsSql = lsSql & " AND P.DesignationID = " & plDesignationID
            End If
            If plPostId <> -1 Then
                lsSql = lsSql & " AND MPA.PostId = " & plPostId
            End If
            If pdArea <> -1 Then
                lsSql = lsSql & " AND P.OrderReferance = " & lbyType
            End If

            ldtbl = GetData(lsSql, "", Nothing, "DataSource")
            ' The DataSet is returned before Finally clears the local, so the caller still
            ' receives it; on error the function returns Nothing.
            Return ldtbl

        Catch ex As Exception
            'no handling
        Finally
            ldtbl = Nothing
        End Try
    End Function

    ''Function to Get the PostsDetails from Relative table
    Public Function GetRelative(ByVal psId As String, _
                                ByVal penType As RALNETEC.DataAccess.clsEnums.TypeofHierarchy, _
                                ByVal Level As Integer, _
                                Optional ByVal psDesgID As String = "", _
                                Optional ByVal psOfficeID As String = "") As DataTable
        ' Loads the posts whose ids clsFunctions.GetRelative returns for psId, penType and Level,
        ' ordered by OptLevel. Its result is placed inside IN (...), so it has to be a
        ' comma-separated id list.
        Dim lsSql As String
        Dim ldtbl, ldtblGetRelative As DataTable
        Try
            ' The Mst_PostOPT join keeps only posts whose Mst_PostOPT row has ParentID equal to
            ' its ID, as in GetListofPosts.
            lsSql = "select MstP.*, ISNULL(P.ShortName, '') AS EmployeeName " & _
                    " , RL.LocationName as OfficeName " & _
                    " FROM Mst_Post MstP " & _
                    " LEFT OUTER JOIN Person P ON P.PostID = MstP.ID " & _
                    " Inner join Mst_PostOPT MPOPT on MPOPT.ID = mstP.id and MPOPT.ID = MPOPT.PArentID " & _
                    " Inner join Record$location RL on RL.LocationID = mstP.Officeid " & _
                    " where MstP.ID in (" & RALNETEC.DataAccess.clsFunctions.GetRelative("Mst_Post", psId, penType, Level, True) & ")" & _
                    IIf(psDesgID <> "", " AND MstP.DesignationId in (" & CleanIdList(psDesgID) & ")", "") & _
                    IIf(psOfficeID <> "", " AND MstP.OfficeId in (" & CleanIdList(psOfficeID) & ")", "") & _
                    " Order by MPOPT.OptLevel"
            ' On error the Catch does nothing and the function returns Nothing.
            ldtbl = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            ldtblGetRelative = ldtbl
            Return ldtblGetRelative
        Catch ex As Exception
            'no handling
        Finally
            ' Clearing the local after Return does not affect the table already handed back.
            ldtblGetRelative = Nothing
        End Try
    End Function

    ''Function to GetRelative ids
    Public Function GetRelativeIds(ByVal psId As String, _
                                ByVal penType As RALNETEC.DataAccess.clsEnums.TypeofHierarchy, _
                                ByVal Level As Integer) As String
        ' Returns the related ids as the same string GetRelative uses internally, or Nothing if
        ' the call fails.
        Dim lsRes As String
        Try
            lsRes = RALNETEC.DataAccess.clsFunctions.GetRelative("Mst_Post", psId, penType, Level, True)

        Catch ex As Exception
            'no handling
        End Try
        Return lsRes
    End Function

    ''' <summary>
    ''' Applies the inherited check to the mst_post table; the new parent id is tested before it is
    ''' assigned.
    ''' </summary>
    Public Function ChkCyclicRef(ByVal piID As Int32, ByVal piNewParentId As Int32) As Boolean
        Dim LbCyclicRef As Boolean
        Try
            ' MyBase calls the inherited version, whose three-argument form takes the table name.
            LbCyclicRef = MyBase.ChkCyclicRef("mst_post", piID, piNewParentId)
        Catch ex As Exception
            ' Unlike the list functions, a failure here is raised to the caller rather than
            ' returning False.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
        Return LbCyclicRef
    End Function

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Only calls the base constructor; the three child lists are already created by their field
    ''' initialisers.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

End Class
