' Reads and writes rows of the Person_PostMapping table, each linking an employee to a post for a
' FromDate to ToDate range with a mapping type. Callers set the properties first. SaveMapping and
' UpdateMapping then build SQL from those properties and run it in a transaction through the
' inherited data-access methods. GetMappedDetails and FillPosts return query results as a
' DataTable. The property fields are the only state kept between calls, and every data method
' raises its failures again to the caller.
Imports System.Data.SqlClient
Imports RALNETEC.DataAccess.clsDataAccessFunctions


Public Class PersonPostMapping : Inherits RALNETEC.DataAccess.clsHierarchy

    Private miMappingId As Integer
    Private miEmpId As Integer
    Private miPostId As Integer
    Private enType As Byte
    Private mdtFromDt As Date
    Private mdtToDate As Date
    ''' <summary>
    ''' Type is a Byte, not this enum, so Permanent is stored as 1 and AdditionalAuthority as 2.
    ''' </summary>
    Public Enum mappingType
        Permanent = 1
        AdditionalAuthority = 2
    End Enum
    '''/// <summary>
    '''/// Gets the mappings of a post
    '''/// </summary>
    '''/// <param name="postId" ></param>
    '''/// <returns>DataTable</returns>
    Public Function GetMappedDetails(ByVal postId As Integer) As DataTable
        Dim strSql As String
        Dim dtPostid As New DataTable
        Try
            ' Returns every mapping of the post, whatever its dates or type, from the first result
            ' set.
            strSql = "Select * From Person_PostMapping Where PostID=" & postId
            dtPostid = GetData(strSql).Tables(0)
            Return dtPostid
        Catch exp As Exception
            ' Inside a Catch, Err holds the caught exception, so the same number, source and
            ' description reach the caller, unlogged here.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function
    '''/// <summary>
    '''/// Inserts the mapping
    '''/// </summary>
    Public Function SaveMapping()
        Dim Trans As Boolean
        Try
            ' Values come from the properties, so set EmployeeId, PostId, FromDate, ToDate and
            ' Type before calling; MappingId is not part of the insert.
            Dim strSQL As String = "Insert into Person_PostMapping(EmployeeId,PostID,FromDate,ToDate,MappingType) " & _
                "VALUES (" & EmployeeId & "," & PostId & "," & GetQuote(FromDate) & "," & GetQuote(ToDate) & "," & Type & ")"
            ' The flag from BeginTrans goes to both CommitTrans and RollBackTrans, so either path
            ' ends the same transaction.
            Trans = BeginTrans()
            AddData(strSQL, "Person_PostMapping")
            CommitTrans(Trans)
        Catch ex As Exception
            ' The failure is logged, the insert rolled back and the error raised again to the caller.
            RALNETEC.DataAccess.clsFunctions.ErrorLog(Today(), "CoServer.Person_Post Mapping", "PersonPostMapping", "SaveMapping", ex.Message)
            RollBackTrans(Trans)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function


    Public Function UpdateMapping(ByVal mapId As Integer)
        Dim Trans As Boolean
        Try
            ' The row is picked by mapId, not by the MappingId property, and all five columns are
            ' overwritten, so properties left unset write their default values.
            Dim strSQL As String = "Update Person_PostMapping SET" & _
                " EmployeeId = " & EmployeeId & ", PostID = " & PostId & _
                ", FromDate = " & GetQuote(FromDate) & ", ToDate = " & GetQuote(ToDate) & _
                ", MappingType = " & Type & " Where MappingId = " & mapId
            Trans = BeginTrans()
            AddData(strSQL, "Person_PostMapping")
            CommitTrans(Trans)
        Catch ex As Exception
            RALNETEC.DataAccess.clsFunctions.ErrorLog(Today(), "CoServer.Person_Post Mapping", "PersonPostMapping", "UpdateMapping", ex.Message)
            RollBackTrans(Trans)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function
    '''/// <summary>
    '''/// Fills the properties from a mapping row
    '''/// </summary>
    '''/// <param name="dtPostMast" ></param>
    Private Sub FillData(ByVal dtPostMast As DataRow)
        Try
            ' Each column converts implicitly to its property type, so a DBNull column fails here
            ' and is raised to the caller.
            MappingId = dtPostMast("MappingID")
            EmployeeId = dtPostMast("EmployeeId")
            PostId = dtPostMast("PostID")
            FromDate = dtPostMast("FromDate")
            ToDate = dtPostMast("ToDate")
            Type = dtPostMast("MappingType")
        Catch objExp As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    Public Function FillPosts(ByVal EmpId As Integer) As DataTable
        Dim strSql As String
        Dim dtPost As New DataTable
        Try
            ' BETWEEN includes both ends, so a mapping whose range starts or ends on the queried
            ' day still counts. Distinct returns one row for a post held through two current
            ' mappings.
            strSql = "Select Distinct PostId From Person_PostMapping Where EmployeeID=" & EmpId & _
                " And " & GetQuote(Today()) & " Between FromDate and ToDate"
            dtPost = GetData(strSql).Tables(0)
            Return dtPost
        Catch ex As Exception
            ' On failure the error is logged and raised again.
            RALNETEC.DataAccess.clsFunctions.ErrorLog(Today(), "CoServer.Person_Post Mapping", "PersonPostMapping", "FillPosts", ex.Message)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function
    Public Property MappingId() As Integer
        Get
            Return miMappingId
        End Get
        Set(ByVal Value As Integer)
            miMappingId = Value
        End Set
    End Property
    Public Property EmployeeId() As Integer
        Get
            Return miEmpId
        End Get
        Set(ByVal Value As Integer)
            miEmpId = Value
        End Set
    End Property
    Public Property PostId() As Integer
        Get
            Return miPostId
        End Get
        Set(ByVal Value As Integer)
            miPostId = Value
        End Set
    End Property
    Public Property FromDate() As Date
        Get
            Return mdtFromDt
        End Get
        Set(ByVal Value As Date)
            mdtFromDt = Value
        End Set
    End Property
    Public Property ToDate() As Date
        Get
            Return mdtToDate
        End Get
        Set(ByVal Value As Date)
            mdtToDate = Value
        End Set
    End Property
    Public Property Type() As Byte
        Get
            Return enType
        End Get
        Set(ByVal Value As Byte)
            enType = Value
        End Set
    End Property
End Class
