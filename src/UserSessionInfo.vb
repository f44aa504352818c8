' Keeps one user's session details in memory and moves them to and from the UserSessionInfo table
' through the shared data-access helpers, always against the "DataSource" connection. SaveData
' either inserts a new row at login or stamps the logout time on the rows for the current
' SessionId, inside a transaction begun and ended around that one statement. GetMyDetails reads
' the row for a given session id and copies its columns into the properties through FillData. The
' constructor sets both times to Now, which is the value LogoutTime keeps when a loaded row has no
' logout time.
Option Explicit On

Imports RALNETEC.DataAccess.clsDataAccessFunctions

Public Class UserSessionInfo
	''' <summary>
	''' Each field backs the property of matching name; _mlId backs ID, which SaveData fills from
	''' the AddData result on login.
	''' </summary>
	Private _msSessionId, _msOrgShortName As String
	Private _miOrgId, _miUserId As Integer
	Private _miUserClassId, _miUserSubClassId As Integer
	Private _miOfficeId, _miPostId As Integer
	Private _miDesignationId As Integer
	Private _mdtLoginTime, _mdtLogoutTime As DateTime
	Private _mlId As Long

	''' <summary>
	''' SaveData tests only for LOGIN, so LOGOUT or any other value takes the update branch.
	''' </summary>
	Public Enum MODE
        LOGIN = 1
        LOGOUT = 2
	End Enum
#Region "Properties..."

    Public Property SessionId() As String
        Get
            Return _msSessionId
        End Get
        Set(ByVal value As String)
            _msSessionId = value
        End Set
    End Property

    Public Property UserId() As Integer
        Get
            Return _miUserId
        End Get
        Set(ByVal value As Integer)
            _miUserId = value
        End Set
    End Property
    Public Property UserClassId() As Integer
        Get
            Return _miUserClassId
        End Get
        Set(ByVal value As Integer)
            _miUserClassId = value
        End Set
    End Property
    Public Property UserSubClassId() As Integer
        Get
            Return _miUserSubClassId
        End Get
        Set(ByVal value As Integer)
            _miUserSubClassId = value
        End Set
    End Property
    Public Property OfficeId() As Integer
        Get
            Return _miOfficeId
        End Get
        Set(ByVal value As Integer)
            _miOfficeId = value
        End Set
    End Property
    Public Property OrgId() As Integer
        Get
            Return _miOrgId
        End Get
        Set(ByVal value As Integer)
            _miOrgId = value
        End Set
    End Property
    Public Property PostId() As Integer
        Get
            Return _miPostId
        End Get
        Set(ByVal value As Integer)
            _miPostId = value
        End Set
    End Property

    Public Property DesignationId() As Integer
        Get
            Return _miDesignationId
        End Get
        Set(ByVal value As Integer)
            _miDesignationId = value
        End Set
    End Property
    Public Property OrgShortName() As String
        Get
            Return _msOrgShortName
        End Get
        Set(ByVal value As String)
            _msOrgShortName = value
        End Set
    End Property

    Public Property LoginTime() As DateTime
        Get
            Return _mdtLoginTime
        End Get
        Set(ByVal value As DateTime)
            _mdtLoginTime = value
        End Set
    End Property
    Public Property LogoutTime() As DateTime
        Get
            Return _mdtLogoutTime
        End Get
        Set(ByVal value As DateTime)
            _mdtLogoutTime = value
        End Set
    End Property
    Public Property ID() As Long
        Get
            Return _mlId
        End Get
        Set(ByVal value As Long)
            _mlId = value
        End Set
    End Property

#End Region
#Region "Class Constructor..."
	''' <summary>
	''' Both times start at the moment of construction, so LogoutTime is not the DateTime default
	''' before a save or load, and FillData keeps this value when the stored logout is null.
	''' </summary>
	Public Sub New()
        Logouttime = Now
        logintime = Now
	End Sub
#End Region
#Region "SaveData Method..."
    Public Function SaveData(ByVal penMode As MODE)
        ' Stays False if BeginTrans itself throws, and the same flag is handed to both
        ' RollBackTrans and CommitTrans.
        Dim lbIsTransactionBegun As Boolean
        Try
            Dim lsSQL As String
            lbIsTransactionBegun = BeginTrans("DataSource")
            If penMode = MODE.LOGIN Then
                ' Single quotes in the session id are doubled so they stay inside the SQL string
                ' literal, e.g. ab'c is written as 'ab''c'. LoginTime is written as invariant
                ' 'yyyy-MM-dd HH:mm:ss' text, whatever the current culture.
                lsSQL = "INSERT INTO UserSessionInfo (SessionId,UserId,UserClassId,UserSubClassId,OfficeId,OrgId,PostId,DesignationId,OrgShortName,LoginTime) " & _
                          "VALUES ( '" & Replace(SessionId, "'", "''") & "'," & UserId & "," & _
                                     UserClassId & "," & UserSubClassId & "," & OfficeId & "," & OrgId & "," & PostId & _
                                      "," & DesignationId & "," & RALNETEC.DataAccess.clsFunctions.GetQuote(OrgShortName, False) & _
                                      "," & RALNETEC.DataAccess.clsFunctions.GetQuote(LoginTime) & ")"
                ID = AddData(lsSQL, "UserSessionInfo", "DataSource")
            Else
                ' Sets LogOutTime on every row whose SessionId matches, with quotes doubled as in
                ' the insert; if no login row was saved for this session, no row changes.
                lsSQL = "UPDATE UserSessionInfo " & _
                       "SET  LogOutTime=" & RALNETEC.DataAccess.clsFunctions.GetQuote(LogoutTime) & _
                       " WHERE SessionId='" & Replace(SessionId, "'", "''") & "'"
                UpdateData(lsSQL, "DataSource")
            End If
        Catch ex As Exception
            ' The caught error's number, source and description are raised again through Err after
            ' the rollback, so callers see the same failure; the Finally block still runs before
            ' it leaves.
            RollBackTrans(lbIsTransactionBegun, "DataSource")
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            ' Runs on success and on failure alike, with the same transaction flag.
            CommitTrans(lbIsTransactionBegun, "DataSource")
        End Try
    End Function

    'Purpose : Returns Details of Current User
    Public Function GetMyDetails(ByVal psSessionId As String)
        Dim lsSQL As String
        Dim ldTable As DataTable
        Try
            ' The session id has its single quotes doubled before going into the WHERE literal,
            ' e.g. o'k becomes 'o''k'.
            lsSQL = "SELECT * FROM UserSessionInfo WHERE SessionId = '" & Replace(psSessionId, "'", "''") & "'"
            ldTable = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
            ' With no matching row, the properties keep their current values and no error is
            ' raised; with several rows, only the first is copied.
            If ldTable.Rows.Count > 0 Then
                FillData(ldTable.Rows(0))
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
            ' ldTable is still Nothing if GetData or the Tables(0) lookup throws, so it is checked
            ' before Dispose.
            If ldTable IsNot Nothing Then
                ldTable.Dispose()
            End If
            ldTable = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Columns are read in this order, so a null column throws partway and leaves the fields before
    ''' it already overwritten. LogoutTime, null until the logout is saved, keeps its value then.
    ''' </summary>
    Private Sub FillData(ByVal dtUserSessionInfo As DataRow)
        Try
            SessionId = CStr(dtUserSessionInfo("SessionId"))
            UserId = CInt(dtUserSessionInfo("UserId"))
            UserClassId = CInt(dtUserSessionInfo("UserClassId"))
            UserSubClassId = CInt(dtUserSessionInfo("UserSubClassId"))
            OrgId = CInt(dtUserSessionInfo("OrgId"))
            OfficeId = CInt(dtUserSessionInfo("OfficeId"))
            PostId = CInt(dtUserSessionInfo("PostId"))
            DesignationId = CInt(dtUserSessionInfo("DesignationId"))
            OrgShortName = CStr(dtUserSessionInfo("OrgShortName"))
            LoginTime = CDate(dtUserSessionInfo("LoginTime"))
            ' IIf evaluates both branches and returns Object; when the column is not null, its
            ' value is converted to DateTime on assignment.
            LogoutTime = IIf(IsDBNull(dtUserSessionInfo("LogoutTime")), LogoutTime, dtUserSessionInfo("LogoutTime"))

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try

    End Sub
#End Region
End Class
