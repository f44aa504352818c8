' Three record classes map rows of the post-to-report-to, post-to-department and post-to-location
' tables onto properties and back. Each class loads one row by key through a detail method. That
' method builds SQL, runs it through clsDataAccessFunctions and hands the first row to FillData,
' which also writes the fields that have no public setter. Save chooses insert or update from the
' key property and keeps the key returned by AddData, so the next Save updates the same row. The
' post-area class also has list queries that match people to a location, designation, department
' and area band, and a bulk delete driven by comma-separated id lists.
Option Strict Off
Option Explicit On

Imports RALNETEC.DataAccess
''' <summary>
''' One reporting link: the post in PostID reports to the post in ReportToID. ReportTo and
''' DesignationID have no setter and get their values only through FillData.
''' </summary>
Public Class mstPostReportTo
    Private mlID As Integer
    Private mlPostID As Integer
    Private mlReportToID As Integer
    ''' <summary>
    ''' Holds the report-to post name, a hyphen and the holder's name, as built by the query in
    ''' GetMyDetail.
    ''' </summary>
    Private msReportTo As String
    Private mlDesgID As Integer
    Private mlOfficeID As Integer
    Private msOfficeName As String

    Public Property ID() As Integer
        Get
            ID = mlID
        End Get
        Set(ByVal Value As Integer)
            mlID = Value
        End Set
    End Property

    Public Property PostID() As Integer
        Get
            PostID = mlPostID
        End Get
        Set(ByVal Value As Integer)
            mlPostID = Value
        End Set
    End Property

    Public Property OfficeID() As Integer
        Get
            OfficeID = mlOfficeID
        End Get
        Set(ByVal value As Integer)
            mlOfficeID = value
        End Set
    End Property
    Public Property OfficeName() As String
        Get
            OfficeName = msOfficeName
        End Get
        Set(ByVal value As String)
            msOfficeName = value
        End Set
    End Property
    Public Property ReportToID() As Integer
        Get
            ReportToID = mlReportToID
        End Get
        Set(ByVal Value As Integer)
            mlReportToID = Value
        End Set
    End Property

    Public ReadOnly Property ReportTo() As String
        Get
            Return msReportTo
        End Get
    End Property

    Public ReadOnly Property DesignationID() As Integer
        Get
            Return mlDesgID
        End Get
    End Property

    ''' <summary>
    ''' Loads the link whose ID is plID. The inner joins return no row when the report-to post or
    ''' its office location is missing, and the object then keeps its previous values. The left join
    ''' on Person keeps vacant posts: a post named Clerk with nobody in it gives ReportTo "Clerk-".
    ''' If several persons hold the post, several rows come back and only the first is used.
    ''' </summary>
    Public Sub GetMyDetail(ByVal plID As Integer)
        Dim lsSQL As String
        Dim ldtPostReportTo As DataTable
        lsSQL = " Select Mst_PostReportTo.* , " _
            & " (Mst_Post.PostName + '-' + isnull(Person.Name,'')) as ReportTo " _
            & ", Mst_Post.DesignationID as DesgID, Mst_Post.OfficeID, " _
            & " RL.LocationName as OfficeName " _
            & " from Mst_PostReportTo " _
            & " Inner Join Mst_Post on Mst_Post.ID = Mst_PostReportTo.ReportToID " _
            & " Inner Join Record$Location RL on Mst_Post.OfficeID = RL.LocationID " _
            & " Left Outer Join Person on Person.PostID = Mst_Post.ID " _
            & " Where Mst_PostReportTo.ID = " & plID
        ' The result is in the first table of GetData's DataSet. The table is disposed after the
        ' copy, so only the scalar fields keep the data.
        ldtPostReportTo = clsDataAccessFunctions.GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
        If ldtPostReportTo.Rows.Count > 0 Then Me.FillData(ldtPostReportTo.Rows(0))
        'Clear Memory
        ldtPostReportTo.Dispose()
    End Sub

    ''' <summary>
    ''' Copies a row from GetMyDetail's query into the fields. The row must carry ID, PostID,
    ''' ReportToID, ReportTo, DesgID, OfficeID and OfficeName. Because Option Strict is Off, each
    ''' Object value is converted to the field's type at run time, and a missing column raises an
    ''' error.
    ''' </summary>
    Friend Sub FillData(ByVal pDataRow As DataRow)
        ID = pDataRow.Item("ID")
        PostID = pDataRow.Item("PostID")
        ReportToID = pDataRow.Item("ReportToID")
        msReportTo = pDataRow.Item("ReportTo")
        mlDesgID = pDataRow.Item("DesgID")
        mlOfficeID = pDataRow.Item("OfficeID")
        msOfficeName = pDataRow.Item("OfficeName")
    End Sub

    ''' <summary>
    ''' Inserts when ID is zero or less; otherwise it rewrites the row with that ID. The flag
    ''' returned by BeginTransaction is passed unchanged to CommitTransaction or, on error, to
    ''' RollBackTransaction. The error is then raised again with its original number, source and
    ''' description.
    ''' </summary>
    Friend Sub Save()
        Dim lsSql As String
        Dim lbBeginTransaction As Boolean
        Try
            lbBeginTransaction = BeginTransaction()
            If ID <= 0 Then
                'Add Data
                lsSql = "INSERT INTO Mst_PostReportTo (PostId,ReportToID) VALUES  (" & _
                        PostID & "," & _
                        ReportToID & ")"
                ' The key from AddData becomes ID, so saving the same object again takes the
                ' update branch.
                ID = clsDataAccessFunctions.AddData(lsSql, "Mst_PostReportTo", "DataSource")
            Else
                lsSql = "UPDATE Mst_PostReportTo SET " & _
                         "PostId=" & PostID & "," & _
                        "ReportToID=" & ReportToID & _
                        " WHERE ID=" & ID
                ' Update Data
                clsDataAccessFunctions.UpdateData(lsSql, "DataSource")
            End If
            CommitTransaction(lbBeginTransaction)
        Catch ex As Exception
            RollBackTransaction(lbBeginTransaction)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns the links whose ReportToID equals plReportToID, which are the posts reporting
    ''' directly to that post. PostID comes back as 0 where it is null. The left join to P2 adds no
    ''' columns, but it repeats a P1 row once for each link that reports to P1's post: with two such
    ''' links, that row appears twice. On any exception the empty Catch lets the function return
    ''' Nothing.
    ''' </summary>
    Public Function GetAllByReportToId(ByVal plReportToID As Integer) As DataSet
        Dim lsSQL As String
        Dim lsAllByReportToId As DataSet
        Try
            lsSQL = " Select P1.ID, Isnull(P1.PostID,0) as PostID, P1.ReportToID From Mst_PostReportTo P1 Left Outer join " & _
                    " Mst_PostReportTo P2  On P1.PostId=P2.ReportToID Where P1.ReportToID=" & plReportToID
            lsAllByReportToId = clsDataAccessFunctions.GetData(lsSQL, "", Nothing, "DataSource")
        Catch ex As Exception
        End Try
        Return lsAllByReportToId
    End Function

End Class

''' <summary>
''' One post-to-department assignment. DepartmentName has no setter and is filled only from the join
''' in GetmyDetails.
''' </summary>
Public Class MstPostDepartment

    Private miID As Integer
    Private miPostID As Integer
    Private miDeptID As Integer

    Private msDeptName As String


    Friend Property PostID() As Integer
        Get
            PostID = miPostID
        End Get
        Set(ByVal Value As Integer)
            miPostID = Value
        End Set
    End Property

    Public Property DepartmentId() As Integer
        Get
            DepartmentId = miDeptID
        End Get
        Set(ByVal Value As Integer)
            miDeptID = Value
        End Set
    End Property

    Public ReadOnly Property DepartmentName() As String
        Get
            DepartmentName = msDeptName
        End Get
    End Property

    Public Property ID() As Integer
        Get
            ID = miID
        End Get
        Set(ByVal Value As Integer)
            miID = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the assignment with this ID. A missing department still yields a row because of the
    ''' left join, with DeptName left empty by isnull. An unknown ID leaves the object unchanged.
    ''' </summary>
    Public Sub GetmyDetails(ByVal piID As Long)

        Dim lsSQL As String
        Dim lPosts As DataTable

        Try


            'Retrieve Detail of the post
            lsSQL = " SELECT Mst_PostDept.*, isnull(Dept.DeptShortName,'') DeptName FROM Mst_PostDept " & _
                    " Left Outer join Department Dept on Dept.DeptID = Mst_PostDept.DeptID " & _
                    " WHERE ID = " & piID

            lPosts = clsDataAccessFunctions.GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
            If lPosts.Rows.Count <> 0 Then
                FillData(lPosts.Rows(0))
            End If

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            lPosts = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Expects the columns ID, PostId, DeptId and DeptName, with each value converted at run time
    ''' under Option Strict Off.
    ''' </summary>
    Friend Sub FillData(ByVal dtPostDept As DataRow)
        Try

            ID = dtPostDept.Item("ID")
            PostID = dtPostDept.Item("PostId")
            DepartmentId = dtPostDept.Item("DeptId")
            msDeptName = dtPostDept.Item("DeptName")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same insert-or-update rule as the report-to link. An ID at zero or below inserts
    ''' a row and stores the new key; any other ID rewrites that row inside the same begin, commit
    ''' and rollback sequence.
    ''' </summary>
    Public Sub Save()
        Dim lsSql As String
        Dim lbBeginTransaction As Boolean
        Try
            lbBeginTransaction = BeginTransaction()
            If ID <= 0 Then
                'Add Data
                lsSql = "INSERT INTO Mst_PostDept (PostId,DeptId) VALUES  (" & _
                        PostID & "," & _
                        DepartmentId & ")"
                ID = clsDataAccessFunctions.AddData(lsSql, "Mst_PostDept", "DataSource")
            Else
                lsSql = "UPDATE Mst_PostDept SET " & _
                         "PostId=" & PostID & "," & _
                        "DeptId=" & DepartmentId & _
                        " WHERE ID=" & ID
                ' Update Data
                clsDataAccessFunctions.UpdateData(lsSql, "DataSource")
            End If
            CommitTransaction(lbBeginTransaction)
        Catch ex As Exception
            RollBackTransaction(lbBeginTransaction)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try

    End Sub
End Class

''' <summary>
''' One post-to-location assignment keyed by PostAreaID, with Long fields. LocationShortName is
''' filled only from the join in GetmyDetails.
''' </summary>
Public Class MstPostArea

    Private mlPostAreaID As Long
    Private mlPostID As Long
    Private mlLocationID As Long

    Private msLocationShortName As String

    Public Property PostID() As Long
        Get
            PostID = mlPostID
        End Get
        Set(ByVal Value As Long)
            mlPostID = Value
        End Set
    End Property

    Public Property LocationID() As Long
        Get
            LocationID = mlLocationID
        End Get
        Set(ByVal Value As Long)
            mlLocationID = Value
        End Set
    End Property

    Public Property PostAreaID() As Long
        Get
            PostAreaID = mlPostAreaID
        End Get
        Set(ByVal Value As Long)
            mlPostAreaID = Value
        End Set
    End Property

    Public ReadOnly Property LocationShortName() As String
        Get
            LocationShortName = msLocationShortName
        End Get
    End Property

    ''' <summary>
    ''' Finds the persons who hold a post of the given designation at location plLocID. pdArea picks
    ''' an OrderReferance band: above 2000 selects 2 and anything else selects 1, so 2500 gives 2
    ''' and 2000 gives 1. Passing -1 for pdArea drops the band filter, and -1 for plDeptID drops the
    ''' department filter. The comma joins act as inner joins, so posts without a holder are not
    ''' returned.
    ''' </summary>
    Public Function getListOfEmp(ByVal plLocID As Long, ByVal plDesignationID As Long, ByVal pdArea As Double, Optional ByVal plDeptID As Long = -1) As DataSet
        Dim lsSql As String
        Dim lldsEmp As DataSet
        Try
            Dim lsOrderRef As Byte

            If (pdArea > 2000) Then
                lsOrderRef = 2
            Else
                lsOrderRef = 1
            End If

            lsSql = "SELECT P.PersonID, P.Name , P.ShortName , P.PostID , MPA.LocationID, MP.ID, MP.PostName, " &
                    "MP.OrderReferance " &
                    " FROM mst_postarea MPA, mst_post MP, Person P" &
                    " where " &
                    " MPA.PostID = MP.ID " &
                    " AND MPA.PostID = P.PostID " &
                    " AND MP.DesignationID =  " & plDesignationID &
                    " AND MPA.LocationID = " & plLocID

            If (plDeptID <> -1) Then
                lsSql = lsSql & _
                    " AND P.DeptID = " & plDeptID
            End If

            ' With -1, band 1 is computed above, but this test keeps it out of the query.
            If (pdArea <> -1) Then
                lsSql = lsSql & _
                    " AND MP.OrderReferance = " & lsOrderRef
            End If

            lldsEmp = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource")

            ' The Finally clears only the local variable after the return value is taken, so the
            ' caller still receives the DataSet. If the query throws, the empty Catch leaves the
            ' result as Nothing.
            Return lldsEmp
        Catch ex As Exception
        Finally
            lldsEmp = Nothing

        End Try

    End Function

    ''' <summary>
    ''' This overload takes only a location and lists every post assigned to plLocID, whether or not
    ''' anyone holds it.
    ''' </summary>
    Public Function getListOfEmp(ByVal plLocID As Long) As DataSet
        Dim lsSql As String
        Dim lldsEmp As DataSet
        Try

            lsSql = "SELECT MP.ID as PostID, MP.PostName as PostName" &
                    " FROM MST_Post MP" &
                    " INNER JOIN MST_PostArea MPA ON MPA.PostID = MP.ID " &
                    " Where MPA.LocationID = " & plLocID
            lldsEmp = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource")

            Return lldsEmp
        Catch ex As Exception
        Finally
            lldsEmp = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Works the other way round: lists the locations assigned to post plPOstId, each with its
    ''' OfficeCode. An assignment whose location is absent from Record$Location drops out through
    ''' the inner join.
    ''' </summary>
    Public Function getListOfAssignArea(ByVal plPOstId As Long) As DataSet
        Dim lsSql As String
        Dim lldsEmp As DataSet
        Try

            lsSql = "SELECT MP.ID as PostID, MP.PostName as PostName, RL.OfficeCode,RL.LocationID" &
                    " FROM MST_Post MP" &
                    " INNER JOIN MST_PostArea MPA ON MPA.PostID = MP.ID " &
                    " INNER JOIN Record$Location RL ON RL.LocationId = MPA.LocationId " &
                    " Where MPA.PostId = " & plPOstId
            lldsEmp = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource")

            Return lldsEmp
        Catch ex As Exception
        Finally
            lldsEmp = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Loads the assignment with this PostAreaID. An unknown location still yields a row with an
    ''' empty short name, and an unknown key leaves the object unchanged.
    ''' </summary>
    Public Sub GetmyDetails(ByVal piID As Long)

        Dim lsSQL As String
        Dim lPosts As DataTable

        Try


            'Retrieve Detail of the post
            lsSQL = " SELECT Mst_PostArea.*, isnull(RLOC.LocationShortName,'') LocationShortName FROM Mst_PostArea " & _
                    " Left Outer join Record$Location RLOC on RLOC.LocationID = Mst_PostArea.LocationID " & _
                    " WHERE PostAreaID = " & piID

            lPosts = clsDataAccessFunctions.GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
            If lPosts.Rows.Count <> 0 Then
                FillData(lPosts.Rows(0))
            End If

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            lPosts = Nothing
        End Try

    End Sub

    Friend Sub FillData(ByVal dtPostArea As DataRow)
        Try

            PostAreaID = dtPostArea.Item("PostAreaID")
            PostID = dtPostArea.Item("PostId")
            LocationID = dtPostArea.Item("LocationID")
            msLocationShortName = dtPostArea.Item("LocationShortName")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Inserts when PostAreaID is zero or less and stores the returned key; otherwise it updates by
    ''' PostAreaID. Errors roll back and are raised again, as in the other Save methods.
    ''' </summary>
    Public Sub Save()
        Dim lsSql As String
        Dim lbBeginTransaction As Boolean
        Try
            lbBeginTransaction = BeginTransaction()
            If PostAreaID <= 0 Then
                'Add Data
                lsSql = "INSERT INTO Mst_PostArea (PostId,LocationID) VALUES  (" & _
                        PostID & "," & _
                        LocationID & ")"
                PostAreaID = clsDataAccessFunctions.AddData(lsSql, "Mst_PostArea", "DataSource")
            Else
                lsSql = "UPDATE Mst_PostArea SET " & _
                         "PostId=" & PostID & "," & _
                        "LocationID=" & LocationID & _
                        " WHERE PostAreaID=" & PostAreaID
                ' Update Data
                clsDataAccessFunctions.UpdateData(lsSql, "DataSource")
            End If
            CommitTransaction(lbBeginTransaction)
        Catch ex As Exception
            RollBackTransaction(lbBeginTransaction)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same person query as getListOfEmp, without OrderReferance in the columns, and
    ''' returns the first table. Here pdArea defaults to -1, and the band is computed only for
    ''' positive areas. A value of 0, or a negative value other than -1, leaves lsOrderRef at its
    ''' default of 0, so the filter becomes OrderReferance = 0.
    ''' </summary>
    Public Function CheckEmpOnArea(ByVal plLocID As Long, ByVal plDesignationID As Long,
                                    Optional ByVal pdArea As Double = -1, Optional ByVal plDeptID As Long = -1) As DataTable

        Dim lsSql As String
        Dim lldsEmp As DataSet
        Dim lsOrderRef As Byte

        Try

            If (pdArea > 0) Then
                If (pdArea > 2000) Then
                    lsOrderRef = 2
                Else
                    lsOrderRef = 1
                End If
            End If

            lsSql = "SELECT P.PersonID, P.Name , P.ShortName , P.PostID , MPA.LocationID, MP.ID, MP.PostName " & _
                    " FROM mst_postarea MPA, mst_post MP, Person P" & _
                    " where " & _
                    " MPA.PostID = MP.ID " & _
                    " AND MPA.PostID = P.PostID " & _
                    " AND MP.DesignationID =  " & plDesignationID & _
                    " AND MPA.LocationID = " & plLocID

            If (plDeptID <> -1) Then
                lsSql = lsSql & _
                    " AND P.DeptID = " & plDeptID
            End If

            If (pdArea <> -1) Then
                lsSql = lsSql & _
                    " AND MP.OrderReferance = " & lsOrderRef
            End If

            lldsEmp = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource")

            Return lldsEmp.Tables(0)
        Catch ex As Exception
        Finally
            lldsEmp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every Mst_PostArea row whose PostID is in the first list and whose LocationId is in
    ''' the second, so the lists act as a cross product. For example, posts "1,2" with areas "5"
    ''' remove the pairs (1,5) and (2,5). Both lists pass through ToIdList before they reach the
    ''' SQL.
    ''' </summary>
    Public Function DeletePostArea(ByVal psPostId As String, ByVal psAreaId As String) As Object
        Dim lsSql As String
        Dim lbBeginTrans As Boolean
        Try
            ' Uses clsDataAccessFunctions' own transaction calls on "DataSource", not the
            ' BeginTransaction helpers that the Save methods use.
            lbBeginTrans = clsDataAccessFunctions.BeginTrans("DataSource")

            lsSql = "DELETE FROM Mst_PostArea WHERE PostID In (" & ToIdList(psPostId) & ") And LocationId In (" & ToIdList(psAreaId) & ")"
            clsDataAccessFunctions.DeleteData(lsSql, "DataSource")

        Catch ex As Exception
            clsDataAccessFunctions.RollBackTrans(lbBeginTrans, "DataSource")
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            clsDataAccessFunctions.CommitTrans(lbBeginTrans, "DataSource")
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a comma-separated id list from parsed Long values, so only numbers reach the IN
    ''' clause: " 07, 12" becomes "7,12". Any part that is not a whole number, including the empty
    ''' part in "1,,2", throws ArgumentException. Nothing gives an empty result.
    ''' </summary>
    Private Function ToIdList(ByVal psIds As String) As String
        Dim lsIds As New List(Of String)
        Dim llId As Long
        If psIds Is Nothing Then Return ""
        For Each lsPart As String In psIds.Split(","c)
            If Not Long.TryParse(Trim(lsPart), llId) Then Throw New ArgumentException("Invalid id list.")
            lsIds.Add(llId.ToString())
        Next
        Return String.Join(",", lsIds)
    End Function

End Class
