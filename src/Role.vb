' Persists one role row in the Role table and the console (menu) entries for that role in
' ConsoleGroups, and reads them back. A caller sets the properties, queues console entries with
' AddConsole, then calls CreateRole or UpdateRole. Each of those writes the role row and then lets
' InsertConsole write every queued entry inside one transaction. The write methods catch failures
' and put a mapped error into VErr instead of throwing; the read methods build SQL, return a Role
' or a DataTable, and re-raise any error. RoleID is the shared key that ties the role row to its
' console rows, so it must be set before any console insert runs.
Option Strict Off
Option Explicit On
Imports RALNETEC.DataAccess

Public Class Role
    Implements IDisposable
    ''' <summary>
    ''' Assigned from AddData's return value in CreateRole; UpdateRole, DeleteRole and InsertConsole
    ''' all use it in their WHERE clauses or as the foreign key.
    ''' </summary>
    Private _miRoleID As Integer
    Private _miCreatedOfficeId As Integer
    Private _msRoleName As String
    Private _msConsoleName As String
    Private _msConsole As String
    Private _msRemarks As String
    Private _miOrgID As Integer
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    Private _msDefaultPage As String
    ''' <summary>
    ''' Each item is a String array filled by AddConsole, with slots 0 to 8 in a fixed order. It
    ''' stays Nothing until the first AddConsole call, and it is never cleared, so entries queued
    ''' earlier are written again by every later CreateRole or UpdateRole on the same instance.
    ''' </summary>
    Dim _mcConsoleDetail As Collection
    ''' <summary>
    ''' Reset to Nothing at the start of each write method and replaced by a VError only on failure,
    ''' so callers must check it after CreateRole, UpdateRole or DeleteRole.
    ''' </summary>
    Public VErr As VError

    Public Property RoleID() As Integer
        Get
            RoleID = _miRoleID
        End Get
        Set(ByVal Value As Integer)
            _miRoleID = Value
        End Set
    End Property
    Public Property CreatedOfficeId() As Integer
        Get
            CreatedOfficeId = _miCreatedOfficeId
        End Get
        Set(ByVal Value As Integer)
            _miCreatedOfficeId = Value
        End Set
    End Property

    Public Property RoleName() As String
        Get
            RoleName = _msRoleName
        End Get
        Set(ByVal Value As String)
            _msRoleName = Value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Remarks = _msRemarks
        End Get
        Set(ByVal Value As String)
            _msRemarks = Value
        End Set
    End Property
    Public Property OrgID() As Integer
        Get
            OrgID = _miOrgID
        End Get
        Set(ByVal Value As Integer)
            _miOrgID = Value
        End Set
    End Property
    Public Property CreatedOn() As Date
        Get
            CreatedOn = _mdtCreatedOn
        End Get
        Set(ByVal Value As Date)
            _mdtCreatedOn = Value
        End Set
    End Property
    Public Property ModifiedOn() As Date
        Get
            ModifiedOn = _mdtModifiedOn
        End Get
        Set(ByVal Value As Date)
            _mdtModifiedOn = Value
        End Set
    End Property
    Public Property ConsoleName() As String
        Get
            ConsoleName = _msConsoleName
        End Get
        Set(ByVal Value As String)
            _msConsoleName = Value
        End Set
    End Property

    Public Property DefaultPage() As String
        Get
            DefaultPage = _msDefaultPage
        End Get
        Set(ByVal Value As String)
            _msDefaultPage = Value
        End Set
    End Property

    ''' <summary>
    ''' Packs the arguments into the slot order that InsertConsole reads by index, with item name in
    ''' 0 and parent level in 8. Slot 9 is left unused. Under Option Strict Off the two integers are
    ''' stored as strings. Any exception is swallowed, and duplicate entries are not checked.
    ''' </summary>
    Public Sub AddConsole(ByVal psItemName As String, ByVal psLevel As String, ByVal psURL As String, ByVal psDisplayName As String, ByVal psImagePath As String, ByVal psToolTip As String, ByVal piIndex As Integer, ByVal piPrivilege As Integer, Optional ByVal psParentLevel As String = "")
        Dim laObject(9) As String
        Try
            laObject(0) = psItemName
            laObject(1) = psLevel
            laObject(2) = psURL
            laObject(3) = psDisplayName
            laObject(4) = psImagePath
            laObject(5) = psToolTip
            laObject(6) = piIndex
            laObject(7) = piPrivilege
            laObject(8) = psParentLevel

            ' The ConsoleDetail getter creates the collection on first use, so AddConsole never
            ' sees Nothing.
            ConsoleDetail.Add(laObject)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub CreateRole()
        Dim lbTransactionActive As Boolean
        VErr = Nothing
        Try
            ' The same flag is passed to CommitTransaction or RollBackTransaction, so the role
            ' insert and all console inserts succeed or fail together.
            lbTransactionActive = BeginTransaction()
            Dim lsSql As String
            ' RoleID is left out of the column list. The value AddData returns becomes RoleID, and
            ' that value is the key for the console rows written next.
            lsSql = "INSERT INTO Role(CreatedOfficeId, RoleName," & _
                       "ConsoleName,Remarks, OrgID,CreatedOn,ModifiedOn,DefaultPage) VALUES (" & CreatedOfficeId & "," & _
                  clsFunctions.GetQuote(RoleName, False) & "," & clsFunctions.GetQuote(ConsoleName, False) & " , " & _
                       clsFunctions.GetQuote(Remarks, False) & ", " & OrgID & ", " & clsFunctions.GetQuote(CreatedOn, False) & ", " & _
                       clsFunctions.GetQuote(ModifiedOn, False) & "," & clsFunctions.GetQuote(DefaultPage, False) & " ) "


            Me.RoleID = clsDataAccessFunctions.AddData(lsSql, "Role", "DataSource")
            ' Console inserts have to follow the role insert because they need the new RoleID.
            If Not IsNothing(Me._mcConsoleDetail) Then
                Me.InsertConsole(Me._mcConsoleDetail)
            End If
            CommitTransaction(lbTransactionActive)

        Catch ex As Exception
            RollBackTransaction(lbTransactionActive)

            Dim llErrNo As Long
            Dim lsErrMessage As String

            VErr = New VError
            ' A match needs the whole exception message to equal a constraint name. Any other
            ' text, including a longer message that only contains the name, falls through to
            ' ERROR_UNKNOWN.
            Select Case ex.Message
                Case "FK_Role_Organisation"
                    llErrNo = ERROR_NO_SUCH_ORGANISATION
                    lsErrMessage = GetErrorMessage(llErrNo)
                Case "UK_RoleName"
                    llErrNo = ERROR_DUPLICATE_NAME
                    lsErrMessage = GetErrorMessage(llErrNo)
                Case "FK_Role_Record$Location"
                    llErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrMessage = GetErrorMessage(llErrNo)
                Case Else
                    llErrNo = ERROR_UNKNOWN
                    lsErrMessage = GetErrorMessage(llErrNo)
            End Select
            ' The error is recorded rather than rethrown, so the call returns normally even after
            ' a rollback.
            VErr.SetErrorMsg(llErrNo, lsErrMessage)

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new Role instead of filling Me, and returns Nothing when no row matches. The return
    ''' type is undeclared, so callers get an Object.
    ''' </summary>
    Public Function GetRoleByID(ByVal plRoleID As Long)
        Dim lsSql As String
        Dim laDataTable As DataTable
        Dim lyRole As Role
        Try
            lsSql = "SELECT RoleID,RoleName,ConsoleName,Remarks,OrgID, CreatedOn,ModifiedOn,CreatedOfficeId,DefaultPage FROM Role WHERE RoleID = " & plRoleID & ""
            laDataTable = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            If laDataTable.Rows.Count <> 0 Then
                lyRole = New Role
                Initialise_Role(lyRole, laDataTable)
            End If

            GetRoleByID = lyRole
        Catch ex As Exception
            ' Re-raises with the original number, source and description, so the caller sees the
            ' same error.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when no role has the name, and the first row's ID if several match.
    ''' </summary>
    Public Function GetRoleIDByName(ByVal plRoleName As String) As Integer
        Dim lsSQL As String
        Dim liID As Integer = 0
        Dim laDataTable As DataTable
        Try

            ' Single quotes are doubled before quoting, so Admin's becomes 'Admin''s' in the SQL.
            lsSQL = "SELECT RoleID FROM Role  WHERE RoleName = '" & Replace(plRoleName, "'", "''") & "'"
            laDataTable = clsDataAccessFunctions.GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
            If laDataTable.Rows.Count <> 0 Then
                liID = Convert.ToInt32(laDataTable.Rows(0).Item(0))
            End If
            GetRoleIDByName = liID
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' CreatedOn and CreatedOfficeId are not in the SET list, so those columns keep their values
    ''' from creation.
    ''' </summary>
    Public Sub UpdateRole()
        Dim lsTransactionActive As Boolean
        Dim lsSql As String
        VErr = Nothing
        Try
            lsTransactionActive = BeginTransaction()
            lsSql = "UPDATE Role SET RoleName = " & clsFunctions.GetQuote(RoleName, False) & ", " & _
                       " Remarks = " & clsFunctions.GetQuote(Remarks, False) & _
                       ", OrgID = " & OrgID & ",  ModifiedOn = " & _
                       clsFunctions.GetQuote(ModifiedOn, False) & ", ConsoleName = " & _
                       clsFunctions.GetQuote(ConsoleName, False) & ", DefaultPage = " & _
                       clsFunctions.GetQuote(DefaultPage, False) & " WHERE RoleID = " & RoleID & " "
            clsDataAccessFunctions.UpdateData(lsSql, "DataSource")
            ' Every console row of the role is deleted and only the queued entries are inserted
            ' again. If nothing was queued on this instance, the role ends up with no console
            ' rows.
            lsSql = "DELETE FROM ConsoleGroups WHERE RoleID = " & RoleID & ""
            clsDataAccessFunctions.DeleteData(lsSql, "DataSource")

            If Not IsNothing(Me._mcConsoleDetail) Then Me.InsertConsole(Me._mcConsoleDetail)
            CommitTransaction(lsTransactionActive)
        Catch ex As Exception
            RollBackTransaction(lsTransactionActive)

            Dim llErrNo As Long
            Dim lsErrMessage As String

            VErr = New VError
            Select Case ex.Message
                Case "FK_Role_Organisation"
                    llErrNo = ERROR_NO_SUCH_ORGANISATION
                    lsErrMessage = GetErrorMessage(llErrNo)
                Case "UK_RoleName"
                    llErrNo = ERROR_DUPLICATE_NAME
                    lsErrMessage = GetErrorMessage(llErrNo)
                Case "FK_Role_Record$Location"
                    llErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrMessage = GetErrorMessage(llErrNo)
                Case Else
                    llErrNo = ERROR_UNKNOWN
                    lsErrMessage = GetErrorMessage(llErrNo)
            End Select
            VErr.SetErrorMsg(llErrNo, lsErrMessage)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Console rows are deleted before the role row so that the ConsoleGroups reference to the role
    ''' cannot block the second delete. If the role delete fails, the rollback restores the console
    ''' rows.
    ''' </summary>
    Public Sub DeleteRole()
        Dim lsSql As String
        Dim lbTransactionActive As Boolean
        VErr = Nothing
        Try
            lbTransactionActive = BeginTransaction()
            lsSql = "DELETE FROM ConsoleGroups WHERE RoleId = " & RoleID & ""
            clsDataAccessFunctions.DeleteData(lsSql, "DataSource")
            lsSql = "DELETE FROM Role WHERE RoleID = " & RoleID & ""
            clsDataAccessFunctions.DeleteData(lsSql, "DataSource")
            CommitTransaction(lbTransactionActive)

        Catch ex As Exception
            RollBackTransaction(lbTransactionActive)

            Dim llErrNo As Long
            Dim lsErrMessage As String

            VErr = New VError
            Select Case ex.Message

                Case "FK_ConsoleGroups_Role"
                    llErrNo = ERROR_REFERENCE_WITH_CONSOLEGROUP
                    lsErrMessage = GetErrorMessage(llErrNo)
                ' Both person constraints map to the same error number, so callers cannot tell
                ' which of the two references blocked the delete.
                Case "FK_Person_Role"
                    llErrNo = ERROR_REFERENCE_WITH_EXISTING_PERSON
                    lsErrMessage = GetErrorMessage(llErrNo)
                Case "FK_Person_Role_Mapping_Role"
                    llErrNo = ERROR_REFERENCE_WITH_EXISTING_PERSON
                    lsErrMessage = GetErrorMessage(llErrNo)

                Case Else
                    llErrNo = ERROR_UNKNOWN
                    lsErrMessage = GetErrorMessage(llErrNo)
            End Select
            VErr.SetErrorMsg(llErrNo, lsErrMessage)

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Reads only the first row of the table. CStr, CDate and CInt throw on DBNull, so a NULL in
    ''' any of these columns makes the load fail, and the error is re-raised.
    ''' </summary>
    Private Sub Initialise_Role(ByRef pyRole As Role, ByVal pdtRole As DataTable)
        Try
            With pyRole
                .RoleName = CStr(pdtRole.Rows(0).Item("RoleName"))
                .ConsoleName = CStr(pdtRole.Rows(0).Item("ConsoleName"))
                .Remarks = CStr(pdtRole.Rows(0).Item("Remarks"))
                .CreatedOn = CDate(pdtRole.Rows(0).Item("CreatedOn"))
                .ModifiedOn = CDate(pdtRole.Rows(0).Item("ModifiedOn"))
                .CreatedOfficeId = CInt(pdtRole.Rows(0).Item("CreatedOfficeId"))
                .OrgID = CInt(pdtRole.Rows(0).Item("OrgID"))
                .RoleID = CInt(pdtRole.Rows(0).Item("RoleID"))
                .DefaultPage = CStr(pdtRole.Rows(0).Item("DefaultPage"))
            End With

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Roles with a NULL OrgID are returned for every organisation, alongside the roles of plOrgID.
    ''' For example, GetRoles(5, "3,7", "", "RoleName", False) yields "WHERE(OrgID IS NULL OR OrgID
    ''' = 5) AND  RoleID IN (3,7) Order by RoleName  DESC".
    ''' </summary>
    Public Function GetRoles(ByVal plOrgID As Long, Optional ByVal psRoleID As String = "", Optional ByVal psRoleName As String = "", Optional ByVal psSortOn As String = "RoleName", Optional ByVal pbSortOrder As Boolean = True) As DataTable
        Dim laDataTable As New DataTable
        Try
            Dim lsSql As String
            lsSql = "SELECT RoleID,RoleName,Remarks,OrgID,CreatedOn,ModifiedOn,ConsoleName, CreatedOfficeId,DefaultPage FROM Role WHERE(OrgID IS NULL OR OrgID = " & plOrgID & ")"
            If psRoleID <> "" Then
                lsSql = lsSql & " AND  RoleID IN (" & GetSafeIdList(psRoleID) & ")"
            End If
            If psRoleName <> "" Then
                lsSql = lsSql & " AND  RoleName IN (" & clsFunctions.GetQuoteForIn(psRoleName) & ")"
            End If

            lsSql = lsSql & " Order by " & GetSafeSortOn(psSortOn) & "  "
            ' True or an omitted argument sorts ascending, and False sorts descending.
            lsSql = lsSql & IIf(pbSortOrder = True, "Asc", "DESC")
            laDataTable = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            GetRoles = laDataTable
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The inner join returns one row per console entry, so a role without console rows is not
    ''' returned at all. Count1 counts the entries whose ParentID points at this entry, so 0 marks a
    ''' leaf.
    ''' </summary>
    Public Function GetConsoleInfo(ByVal psRoleID As String, Optional ByVal psSortOn As String = "ConsoleID", Optional ByVal pbSortOrder As Boolean = True) As DataTable
        Dim laDataTable As New DataTable
        Try
            Dim lsSql As String
            lsSql = "SELECT R.RoleID,ConsoleId,R.RoleName,R.ConsoleName,R.Remarks,R.OrgID, R.CreatedOn,R.ModifiedOn, " & _
                    "C.ItemName,C.ConsoleLevel,C.URL,C.DisplayName,C.ImagePath, " & _
                    "C.ToolTip,C.ConsoleIndex,C.Privilege,C.ParentId, " & _
                    "(SELECT Count(ConsoleId) FROM ConsoleGroups CG2  WHERE CG2.ParentID = C.ConsoleID) as Count1,DefaultPage " & _
                    "FROM Role R INNER JOIN ConsoleGroups C ON C.RoleId = R.RoleID WHERE(R.RoleID In (" & GetSafeIdList(psRoleID) & "))"

            lsSql = lsSql & " Order by " & GetSafeSortOn(psSortOn) & "  "
            lsSql = lsSql & IIf(pbSortOrder = True, "Asc", "DESC")
            laDataTable = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            GetConsoleInfo = laDataTable
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Checks that each comma-separated part parses as a Long, then returns the input unchanged,
    ''' spaces included. "3, 7" passes, while "3;7", "1,,2" and the empty string throw, because
    ''' splitting "" gives one empty part. Nothing returns an empty string.
    ''' </summary>
    Private Function GetSafeIdList(ByVal psIdList As String) As String
        Dim lsPart As String
        Dim llValue As Long
        If psIdList Is Nothing Then Return ""
        For Each lsPart In psIdList.Split(","c)
            If Not Long.TryParse(Trim(lsPart), llValue) Then
                Throw New ArgumentException("Invalid id list.")
            End If
        Next
        Return psIdList
    End Function

    ''' <summary>
    ''' Allows only letters, digits, underscore, dot, comma and space. "RoleName, CreatedOn" passes,
    ''' and "Name(1)" throws on the parenthesis. The input is returned unchanged.
    ''' </summary>
    Private Function GetSafeSortOn(ByVal psSortOn As String) As String
        Dim lcChar As Char
        If psSortOn Is Nothing Then Return ""
        For Each lcChar In psSortOn
            If Not (Char.IsLetterOrDigit(lcChar) OrElse lcChar = "_"c OrElse lcChar = "."c OrElse lcChar = ","c OrElse lcChar = " "c) Then
                Throw New ArgumentException("Invalid sort expression.")
            End If
        Next
        Return psSortOn
    End Function

    ''' <summary>
    ''' The setter ignores its value, so the collection can only be filled through AddConsole.
    ''' </summary>
    Private Property ConsoleDetail() As Collection
        Get
            If _mcConsoleDetail Is Nothing Then
                _mcConsoleDetail = New Collection
            End If
            ConsoleDetail = _mcConsoleDetail
        End Get
        Set(ByVal Value As Collection)

        End Set
    End Property

    ''' <summary>
    ''' Runs inside the transaction opened by CreateRole or UpdateRole and re-raises errors so that
    ''' the caller's catch rolls back. The Collection is 1-based, hence the loop from 1.
    ''' </summary>
    Private Sub InsertConsole(ByVal pcConsoleDetail As Collection)
        Dim i As Integer
        Dim lsSql As String
        Dim lvParentId As Object
        Try
            If pcConsoleDetail.Count > 0 Then
                For i = 1 To pcConsoleDetail.Count
                    ' An empty parent level marks a top-level entry. Otherwise the parent is found
                    ' by ConsoleLevel among rows of this role that are already inserted, so a
                    ' parent must come before its children in the queue.
                    If pcConsoleDetail.Item(i)(8) <> "" Then
                        ' Example: after "Home" is queued with level "1" and "Users" with level
                        ' "1.1" and parent "1", Home is inserted with ParentId 0. Users then looks
                        ' up the ConsoleId of the level "1" row and stores it as its ParentId.
                        lsSql = " SELECT ConsoleId FROM ConsoleGroups WHERE  ConsoleLevel =  " & clsFunctions.GetQuote(pcConsoleDetail.Item(i)(8)) & _
                        "  AND RoleID = " & RoleID & " "

                        lvParentId = clsDataAccessFunctions.GetValue(lsSql, "DataSource")
                    End If
                    lsSql = "INSERT INTO ConsoleGroups (RoleId,ItemName, " & _
                            "ConsoleLevel,URL,DisplayName,ImagePath,ToolTip, " & _
                            "ConsoleIndex,Privilege,ParentId) VALUES (" & RoleID & " ," & _
                            clsFunctions.GetQuote(pcConsoleDetail.Item(i)(0)) & ", " & _
                            clsFunctions.GetQuote(pcConsoleDetail.Item(i)(1)) & ", " & _
                            clsFunctions.GetQuote(pcConsoleDetail.Item(i)(2)) & ", " & _
                            clsFunctions.GetQuote(pcConsoleDetail.Item(i)(3)) & ", " & _
                            clsFunctions.GetQuote(pcConsoleDetail.Item(i)(4)) & ", " & _
                            clsFunctions.GetQuote(pcConsoleDetail.Item(i)(5)) & ", " & _
                            CStr(pcConsoleDetail.Item(i)(6)) & ", " & _
                            CStr(pcConsoleDetail.Item(i)(7)) & ", " & _
                            CStr(IIf(IsNothing(lvParentId), 0, lvParentId)) & " )"
                    clsDataAccessFunctions.AddData(lsSql, "ConsoleGroups", "DataSource")
                    ' Clearing the value stops the next top-level entry from inheriting the
                    ' previous entry's parent ID.
                    lvParentId = Nothing
                Next

            End If

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Only suppresses finalization. The queued console collection and other fields stay as they
    ''' are.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
