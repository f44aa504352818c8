' Maps one row of the Department table onto an object and back. Callers fill the properties and
' call CreateDepartment or UpdateDepartment, load a row into the properties with
' GetDepartmentByID, or remove the loaded row with DeleteDepartment. Create and update run three
' uniqueness checks inside the transaction before writing: name, short name and code, each within
' the same DeptType. Those checks read DepartmentType and DepartmentID from the object, so both
' must be set first. Write failures are not thrown; they become an error number stored in VErr,
' while the read methods raise errors to the caller.
#Region "Imports"
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions
Imports System.Data.SqlClient
Imports System.Data
Imports System.Globalization
#End Region
Public Class Department
    Implements IDisposable
    ''' <summary>
    ''' DepartmentType is a plain Byte, so these values are stored as 1 or 2, and nothing in this
    ''' class checks that a stored value is one of them.
    ''' </summary>
    Public Enum DEPARTMENT_TYPE
        INTERNAL = 1
        EXTERNAL = 2
    End Enum
#Region "Properties"

    ''' <summary>
    ''' Key of the row, 0 on a new object since there is no constructor; the duplicate checks
    ''' exclude the row with this key, and update and delete target it.
    ''' </summary>
    Private _miDeptID As Int32
    Private _miCreatedOfficeID As Int32
    Private _msDeptName As String
    Private _msDeptShortName As String
    Private _msDeptCode As String
    Private _mbtDeptType As Byte
    Private _msDeptHead As String
    Private _msDeptMinistry As String
    ''' <summary>
    ''' DeptID of the parent department. GetDepartments resolves it to ParentName, and
    ''' DeleteDepartment refuses to delete while any row names this department as parent.
    ''' </summary>
    Private _miParentID As Int32
    ''' <summary>
    ''' Read as 0 when the column is NULL. GetDepartments returns NULL-organisation rows for every
    ''' organisation, and UpdateDepartment never writes this column, so it is fixed at creation.
    ''' </summary>
    Private _miOrgID As Int32
    Private _mbtCreatedByClsID As Byte
    Private _miCreatedByID As Int32
    Private _miCreatedRoleID As Int32
    Private _mbtModifiedByClsID As Byte
    Private _miModifiedByID As Int32
    Private _miModifiedRoleID As Int32
    Private _mdtCreatedOn As DateTime
    Private _mdtModifiedOn As DateTime
    Private _mbtStatus As Byte
    ''' <summary>
    ''' Joined to Record$location.LocationID in GetDepartmentByID; when a location matches, its name
    ''' replaces the stored DeptHead text in DepartmentHead.
    ''' </summary>
    Private _mlDeptHeadID As Long

    ''' <summary>
    ''' Cleared at the start of each create, update or delete and replaced with a new VError when
    ''' that call fails, so it is Nothing after a call that succeeds.
    ''' </summary>
    Public VErr As VError

    Public Property DepartmentID() As Int32
        Get
            Return _miDeptID
        End Get
        Set(ByVal Value As Int32)
            _miDeptID = Value
        End Set
    End Property

    Public Property CreatedOfficeID() As Int32
        Get
            Return _miCreatedOfficeID
        End Get
        Set(ByVal Value As Int32)
            _miCreatedOfficeID = Value
        End Set
    End Property

    Public Property DepartmentName() As String
        Get
            Return _msDeptName
        End Get
        Set(ByVal Value As String)
            _msDeptName = Value
        End Set
    End Property

    Public Property DepartmentShortName() As String
        Get
            Return _msDeptShortName
        End Get
        Set(ByVal Value As String)
            _msDeptShortName = Value
        End Set
    End Property

    Public Property DepartmentCode() As String
        Get
            Return _msDeptCode
        End Get
        Set(ByVal Value As String)
            _msDeptCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Scopes all three duplicate checks: names, short names and codes need only be unique among
    ''' departments of the same type, so set this before creating or updating.
    ''' </summary>
    Public Property DepartmentType() As Byte
        Get
            Return _mbtDeptType
        End Get
        Set(ByVal Value As Byte)
            _mbtDeptType = Value
        End Set
    End Property

    Public Property DepartmentHead() As String
        Get
            Return _msDeptHead
        End Get
        Set(ByVal Value As String)
            _msDeptHead = Value
        End Set
    End Property

    Public Property DepartmentMinistry() As String
        Get
            Return _msDeptMinistry
        End Get
        Set(ByVal Value As String)
            _msDeptMinistry = Value
        End Set
    End Property

    Public Property ParentID() As Int32
        Get
            Return _miParentID
        End Get
        Set(ByVal Value As Int32)
            _miParentID = Value
        End Set
    End Property

    Public Property OrgID() As Int32
        Get
            Return _miOrgID
        End Get
        Set(ByVal Value As Int32)
            _miOrgID = Value
        End Set
    End Property

    Public Property CreatedByClsID() As Byte
        Get
            Return _mbtCreatedByClsID
        End Get
        Set(ByVal Value As Byte)
            _mbtCreatedByClsID = Value
        End Set
    End Property

    Public Property CreatedByID() As Int32
        Get
            Return _miCreatedByID
        End Get
        Set(ByVal Value As Int32)
            _miCreatedByID = Value
        End Set
    End Property

    Public Property ModifiedByClsID() As Byte
        Get
            Return _mbtModifiedByClsID
        End Get
        Set(ByVal Value As Byte)
            _mbtModifiedByClsID = Value
        End Set
    End Property

    Public Property ModifiedByID() As Int32
        Get
            Return _miModifiedByID
        End Get
        Set(ByVal Value As Int32)
            _miModifiedByID = Value
        End Set
    End Property

    Public Property CreatedOn() As DateTime
        Get
            Return _mdtCreatedOn
        End Get
        Set(ByVal Value As DateTime)
            _mdtCreatedOn = Value
        End Set
    End Property

    Public Property ModifiedOn() As DateTime
        Get
            Return _mdtModifiedOn
        End Get
        Set(ByVal Value As DateTime)
            _mdtModifiedOn = Value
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

    Public Property DepartmentHeadID() As Long
        Get
            Return _mlDeptHeadID
        End Get
        Set(ByVal Value As Long)
            _mlDeptHeadID = Value
        End Set
    End Property
#End Region
#Region "Constructor"


#End Region

#Region "Public Methods"
    Public Sub CreateDepartment()
        ' Creates a new record for a Department object in the database
        Dim lsMessage As String
        Dim lsSql As String
        Dim llErrNo As Long
        Dim blnTrans As Boolean
        Dim lsErrorDescription As String
        Dim lsProcName As String = "CreateDepartment"

        VErr = Nothing
        Try
            ' The transaction is opened before the duplicate checks, so a duplicate found by them
            ' also passes through RollbackTransaction in the catch.
            blnTrans = BeginTransaction()

            ' Check for duplication of Department name and type category
            If DuplicateName(DepartmentName) Then
                ' The catch strips the single quotes before matching, so this text must stay
                ' identical to the ERROR_DUPLICATE_DEPARTMENTNAME Case label below.
                Throw New Exception("'ERROR_DUPLICATE_DEPARTMENTNAME'")
            End If

            'Check for duplication of Department short name and type category
            If DuplicateShortName(DepartmentShortName) Then
                Throw New Exception("'ERROR_DUPLICATE_DEPARTMENTSHORTNAME'")
            End If

            'Check for duplication of Department code and type category
            If DuplicateCode(DepartmentCode) Then
                Throw New Exception("'ERROR_DUPLICATE_DEPARTMENTCODE'")
            End If

            ' DeptID is left out of the column list. The object's DepartmentID is not used for the
            ' insert and is set afterwards from the new row's key.
            lsSql = "INSERT INTO Department(CreatedOfficeID,DeptName, DeptShortName,DeptCode,DeptType,DeptHead,DeptMinistry,ParentID,OrgID, CreatedByClsID,CreatedByID,ModifiedByClsID, ModifiedByID,CreatedOn,ModifiedOn,Status, DeptHeadID )  VALUES (" & _
                        CreatedOfficeID & "," & _
                         GetQuote(DepartmentName, False) & "," & _
                         GetQuote(DepartmentShortName, False) & ", " &
                         GetQuote(DepartmentCode, False) & ", " &
                         DepartmentType & ", " & _
                         GetQuote(DepartmentHead, False) & "," & _
                         GetQuote(DepartmentMinistry, False) & ", " & _
                         ParentID & ", " & _
                         OrgID & " ," & _
                         CreatedByClsID & ", " & _
                         CreatedByID & "," & _
                         ModifiedByClsID & ", " & _
                         ModifiedByID & ", " & _
                         GetQuote(CreatedOn, False) & "," & _
                         GetQuote(ModifiedOn, False) & " ," & _
                         Status & " ," &
                         DepartmentHeadID & ") "

            'Inserting data into the database
            DepartmentID = AddData(lsSql, "Department", "DataSource")

            CommitTransaction(blnTrans)
        Catch ex As Exception
            ' Only the create path writes to ErrorLog; the update and delete catches go straight
            ' to rollback.
            ErrorLog(Today, "Department", "Department", lsProcName, ex.Message)

            RollbackTransaction(blnTrans)
            VErr = New VError
            lsErrorDescription = ex.Message
            ' After quotes are removed and spaces trimmed, the whole remaining message must equal
            ' a Case label. For example, the quoted ERROR_DUPLICATE_DEPARTMENTCODE becomes
            ' ERROR_DUPLICATE_DEPARTMENTCODE and maps to ERROR_DUPLICATE_CODE, while any longer
            ' message falls to ERROR_UNKNOWN.
            lsErrorDescription = Trim(Replace(lsErrorDescription, "'", ""))
            Select Case lsErrorDescription
                Case "FK_Department_Organisation"
                    llErrNo = ERROR_NO_SUCH_ORGANISATION
                Case "FK_Department_OrgPerson__Info_Created"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "FK_Department_OrgPerson__Info_Modified"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "FK_Department_Record$Location_Created"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "ERROR_DUPLICATE_DEPARTMENTNAME"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "ERROR_DUPLICATE_DEPARTMENTSHORTNAME"
                    llErrNo = ERROR_DUPLICATE_SHORTNAME
                Case "ERROR_DUPLICATE_DEPARTMENTCODE"
                    llErrNo = ERROR_DUPLICATE_CODE
                Case Else
                    llErrNo = ERROR_UNKNOWN
            End Select
            lsMessage = GetErrorMessage(llErrNo)
            ' The caller learns of the failure only through VErr; nothing is rethrown from here.
            VErr.SetErrorMsg(llErrNo, lsMessage)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Filters are optional and combined with AND, and each non-empty one adds an IN clause. Number
    ''' lists go through ToIdList and text lists through GetQuoteForIn. The result includes rows
    ''' whose OrgID is NULL alongside those of piOrgID. It adds ParentName, the parent's DeptName,
    ''' or an empty string when no department has the ParentID.
    ''' </summary>
    Public Function GetDepartments(ByVal piOrgID As Int32, Optional ByVal psDepartmentID As String = "", Optional ByVal psDepartmentName As String = "", Optional ByVal psDepartmentShortName As String = "", Optional ByVal psDepartmentType As String = "", Optional ByVal psDepartmentHead As String = "", Optional ByVal psDepartmentMinistry As String = "", Optional ByVal psParentID As String = "", Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "DeptName", Optional ByVal pbSortOrder As Boolean = True, Optional ByVal psDeptHeadIDs As String = "") As DataTable
        'Returns the table of Departments for the given Organisation ID
        'Input Parameters:- Organisation ID
        'Output parameters:- Table of Departments

        Dim lsSql As String
        Dim ldrData As DataTable
        Try

            lsSql = "SELECT Dsg.DeptID,Dsg.CreatedOfficeID,Dsg.DeptName, Dsg.DeptShortName, Dsg.DeptType, Dsg.DeptHead,Dsg.DeptMinistry,Dsg.ParentID,Dsg.OrgID,Dsg.CreatedByClsID,Dsg.CreatedByID, Dsg.ModifiedByClsID,Dsg.ModifiedByID, Dsg.CreatedOn,Dsg.ModifiedOn,Dsg.Status, Dsg.DeptHeadID,Dsg.DeptCode,  isnull((Select Dsg1.DeptName from Department Dsg1 Where Dsg1.DeptID=Dsg.ParentID),'') as ParentName  FROM Department Dsg  WHERE (Dsg.OrgID IS NULL OR Dsg.OrgID = " & piOrgID & ")"

            ' This test and those below, except the one for psDeptHeadIDs, skip only the empty
            ' string. A value of spaces still adds a clause, and for number lists ToIdList then
            ' throws ArgumentException.
            If psDepartmentID <> "" Then
                lsSql = lsSql & " AND  Dsg.DeptID IN (" & ToIdList(psDepartmentID) & ")"
            End If

            If psDepartmentName <> "" Then
                lsSql = lsSql & " AND  Dsg.DeptName IN (" & GetQuoteForIn(psDepartmentName) & ")"
            End If
            If psDepartmentShortName <> "" Then
                lsSql = lsSql & " AND  Dsg.DeptShortName IN (" & GetQuoteForIn(psDepartmentShortName) & ")"
            End If

            If psDepartmentType <> "" Then
                lsSql = lsSql & " AND  Dsg.DeptType IN (" & ToIdList(psDepartmentType) & ")"
            End If

            If psDepartmentHead <> "" Then
                lsSql = lsSql & " AND  Dsg.DeptHead IN (" & GetQuoteForIn(psDepartmentHead) & ")"
            End If

            If psDepartmentMinistry <> "" Then
                lsSql = lsSql & " AND  Dsg.DeptMinistry IN (" & GetQuoteForIn(psDepartmentMinistry) & ")"
            End If

            If psParentID <> "" Then
                lsSql = lsSql & " AND  Dsg.ParentID IN (" & ToIdList(psParentID) & ")"
            End If

            If psStatus <> "" Then
                lsSql = lsSql & " AND  Dsg.Status IN (" & ToIdList(psStatus) & ")"
            End If

            If psDeptHeadIDs.Trim.Length > 0 Then
                lsSql = lsSql & " AND  Dsg.DeptHeadID IN (" & ToIdList(psDeptHeadIDs) & ")"
            End If

            ' The column name goes inside brackets with any ] doubled, so it is read as one
            ' identifier; for example, DeptCode gives Order by Dsg.[DeptCode]. It must name a
            ' column of Department itself, since the alias Dsg is prefixed, so ParentName cannot
            ' be used.
            lsSql = lsSql & " Order by Dsg.[" & psSortOn.Trim().Replace("]", "]]") & "]  "

            ' True appends Asc and False DESC; with the defaults the clause is Order by
            ' Dsg.[DeptName]  Asc.
            lsSql = lsSql & IIf(pbSortOrder, "Asc", "DESC")
            ldrData = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            Return ldrData
        Catch ex As Exception
            ' Raises again with the Err object's number, source and description for the caught
            ' exception, so callers get an error rather than an empty table.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns True when another row of the same DeptType has this name. The row whose key equals
    ''' DepartmentID is excluded, so an update that keeps its own name passes. For department 7
    ''' named Finance, the only match is row 7 itself, which DeptID &lt;&gt; 7 removes. On create,
    ''' DepartmentID is whatever the object holds, 0 on a new object.
    ''' </summary>
    Private Function DuplicateName(ByVal psDepartmentName As String) As Boolean
        Dim lsSql As String
        Dim lsResult As Object
        ' Checks whether deparmtnet with same name already exsits or not?
        Try
            lsSql = "SELECT DeptID FROM Department " & _
                    "WHERE  DeptName = " & GetQuote(psDepartmentName, False) & _
                    " AND  DeptType = " & _
                    DepartmentType & "  AND DeptID <> " & DepartmentID & " "

            ' Any returned value counts as a duplicate; the code treats only a Nothing result as
            ' no match.
            lsResult = GetValue(lsSql, "DataSource")
            If lsResult IsNot Nothing Then
                'An entry with same Department name already exists hence showing error
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Same check as DuplicateName, on DeptShortName: unique per DeptType with the object's own row
    ''' excluded, so one short name may exist once under each type.
    ''' </summary>
    Private Function DuplicateShortName(ByVal psDepartmentShortName As String) As Boolean
        Dim lsSql As String
        Dim lsResult As Object
        ' Checks whether department with same short name already exsits or not?
        Try
            lsSql = "SELECT DeptID FROM Department " & _
                    "WHERE  DeptShortName = " & GetQuote(psDepartmentShortName, False) & _
                    " AND  DeptType = " & _
                    DepartmentType & "  AND DeptID <> " & DepartmentID & " "

            lsResult = GetValue(lsSql, "DataSource")
            If lsResult IsNot Nothing Then
                'An entry with same Department short name already exists hence showing error
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Keeps DeptCode unique within a DeptType in the same way. Create and update check it after
    ''' name and short name, so when several collide the name error is the one reported.
    ''' </summary>
    Private Function DuplicateCode(ByVal psDepartmentCode As String) As Boolean
        Dim lsSql As String
        Dim lsResult As Object

        Try
            lsSql = "SELECT DeptID FROM Department " & _
                    "WHERE  DeptCode = " & GetQuote(psDepartmentCode, False) & _
                    " AND  DeptType = " & _
                    DepartmentType & "  AND DeptID <> " & DepartmentID & " "

            lsResult = GetValue(lsSql, "DataSource")
            If lsResult IsNot Nothing Then
                'An entry with same department code already exists hence showing error
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Loads the department into this object's properties. The left join fills DepartmentHead with
    ''' the matching location's name and falls back to the stored DeptHead text when DeptHeadID
    ''' matches no location. When no row has this key, the method returns without touching any
    ''' property or raising an error.
    ''' </summary>
    Public Sub GetDepartmentByID(ByVal plDepartmentID As Long)

        'Purpose :- To get the Department according to the given Department ID 
        'Input Parameters:- The function requires Department ID
        'Output parameters:- Department object in the class

        Dim lsSql As String
        Dim ldtData As DataTable
        Try
            lsSql = "SELECT D.*,isnull(RL.LocationName,D.DeptHead) as DepartmentHead " & _
                    " FROM Department D " &
                    " Left Outer join Record$location RL on DeptHeadID = RL.LocationID " &
                    " WHERE(D.DeptID = " & plDepartmentID & ")"

            ldtData = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            If ldtData.Rows.Count = 0 Then Exit Sub
            Initialise_Department(Me, ldtData)

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Writes the object's editable columns back to the row keyed by DepartmentID, after the same
    ''' three duplicate checks as CreateDepartment. Errors map to VErr as on create.
    ''' </summary>
    Public Sub UpdateDepartment()
        ' Updates the current department object in the database
        Dim lsMessage As String
        Dim lsSql As String
        Dim llErrNo As Long
        Dim lsTrans As String
        Dim lsErrorDescription As String

        VErr = Nothing
        Try
            lsTrans = BeginTransaction()

            ' Check for duplicate Department name type category
            If DuplicateName(DepartmentName) Then
                Throw New Exception("'ERROR_DUPLICATE_DEPARTMENTNAME'")
            End If

            'Check for duplication of Department short name and type category
            If DuplicateShortName(DepartmentShortName) Then
                Throw New Exception("'ERROR_DUPLICATE_DEPARTMENTSHORTNAME'")
            End If

            'Check for duplication of Department Code and type category
            If DuplicateCode(DepartmentCode) Then
                Throw New Exception("'ERROR_DUPLICATE_DEPARTMENTCODE'")
            End If

            ' OrgID, CreatedOfficeID, the CreatedBy fields and CreatedOn are not in this SET list,
            ' so they keep their stored values whatever the object holds.
            lsSql = "UPDATE Department " & _
                    "SET  " & _
                    "DeptName = " & GetQuote(DepartmentName, False) & _
                    ", DeptShortName = " & GetQuote(DepartmentShortName, False) & _
                    ", DeptCode = " & GetQuote(DepartmentCode, False) & _
                    ", DeptType = " & GetQuote(CStr(DepartmentType), False) & _
                    ", DeptHead = " & GetQuote(DepartmentHead, False) & _
                    ", DeptMinistry = " & GetQuote(DepartmentMinistry, False) & _
                    ", ParentID = " & ParentID & _
                    ", ModifiedByClsID = " & ModifiedByClsID & _
                    ", ModifiedByID= " & ModifiedByID & _
                    ", ModifiedOn= " & GetQuote(ModifiedOn, False) & _
                    ", Status = " & Status & _
                    " ,  DeptHeadID = " & DepartmentHeadID & _
                    " WHERE DeptID = " & DepartmentID & " "

            UpdateData(lsSql, "DataSource")
            CommitTransaction(lsTrans)
        Catch ex As Exception
            RollbackTransaction(lsTrans)
            VErr = New VError
            lsErrorDescription = ex.Message
            lsErrorDescription = Trim(Replace(lsErrorDescription, "'", ""))
            Select Case lsErrorDescription
                Case "FK_Department_Organisation"
                    llErrNo = ERROR_NO_SUCH_ORGANISATION
                Case "FK_Department_OrgPerson__Info_Created"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "FK_Department_OrgPerson__Info_Modified"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "FK_Department_Record$Location_Created"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "ERROR_DUPLICATE_DEPARTMENTNAME"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "ERROR_DUPLICATE_DEPARTMENTSHORTNAME"
                    llErrNo = ERROR_DUPLICATE_SHORTNAME
                Case "ERROR_DUPLICATE_DEPARTMENTCODE"
                    llErrNo = ERROR_DUPLICATE_CODE
                Case Else
                    llErrNo = ERROR_UNKNOWN
            End Select
            lsMessage = GetErrorMessage(llErrNo)
            VErr.SetErrorMsg(llErrNo, lsMessage)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the row keyed by DepartmentID unless another department names it as parent. That
    ''' case is raised with the text FK_Department_Department, which the catch maps to
    ''' ERROR_REFERENCE_WITH_EXISTING_DEPARTMENT. Database errors whose whole message equals
    ''' FK_Person_Department or FK_Deputation_Department map to the person and deputation reference
    ''' errors.
    ''' </summary>
    Public Sub DeleteDepartment()
        ' Deletes the current department object from the database. 
        Dim lsMessage As String
        Dim llErrNo As Long
        Dim blnTrans As Boolean
        Dim lsErrorDescription As String
        Dim lsSql As String
        Dim lsResult As Object

        VErr = Nothing
        Try

            blnTrans = BeginTransaction()

            lsSql = "SELECT DeptID FROM Department WHERE ParentID = " & DepartmentID & ""
            lsResult = GetValue(lsSql, "DataSource")
            ' A child row returns its DeptID, which is greater than 0. The raise then jumps to the
            ' catch before DeleteData runs, so the SELECT held in lsSql is never passed on as a
            ' delete.
            If lsResult > 0 Then
                Err.Raise(13, , "'FK_Department_Department'")
            Else
                lsSql = "DELETE FROM Department " & _
                        " WHERE DeptID = " & DepartmentID & ""
            End If

            ' Reached only through the Else branch, so lsSql here holds the DELETE statement.
            DeleteData(lsSql, "DataSource")

            CommitTransaction(blnTrans)
        Catch ex As Exception
            RollbackTransaction(blnTrans)
            VErr = New VError
            lsErrorDescription = ex.Message
            lsErrorDescription = Trim(Replace(lsErrorDescription, "'", ""))
            Select Case lsErrorDescription
                Case "FK_Department_Department"
                    llErrNo = ERROR_REFERENCE_WITH_EXISTING_DEPARTMENT
                Case "FK_Department_OrgPerson__Info_Created"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "FK_Department_OrgPerson__Info_Modified"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "FK_Department_Record$Location_Created"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "ERROR_DUPLICATE_DEPARTMENTNAME"
                    llErrNo = ERROR_DUPLICATE_NAME
                Case "ERROR_DUPLICATE_DEPARTMENTSHORTNAME"
                    llErrNo = ERROR_DUPLICATE_SHORTNAME
                Case "FK_Person_Department"
                    llErrNo = ERROR_REFERENCE_WITH_EXISTING_PERSON
                Case "FK_Deputation_Department"
                    llErrNo = ERROR_REFERENCE_WITH_DEPUTATION
                Case Else
                    llErrNo = ERROR_UNKNOWN
            End Select
            lsMessage = GetErrorMessage(llErrNo)
            VErr.SetErrorMsg(llErrNo, lsMessage)
        Finally
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Trims each comma separated part, parses it as a whole number in the invariant culture, and
    ''' writes it back in plain form; for example, 3, 07,-2 becomes 3,7,-2. Any part that does not
    ''' parse throws ArgumentException, which GetDepartments raises to its caller. This includes an
    ''' empty part from an empty input or a trailing comma.
    ''' </summary>
    Private Shared Function ToIdList(ByVal psIDs As String) As String
        ' Rebuilds a comma separated list of numeric values
        Dim laParts() As String = psIDs.Split(","c)
        For liIndex As Integer = 0 To laParts.Length - 1
            Dim llValue As Long
            If Not Long.TryParse(laParts(liIndex).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, llValue) Then
                Throw New ArgumentException("Invalid numeric list.")
            End If
            laParts(liIndex) = llValue.ToString(CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", laParts)
    End Function

    ''' <summary>
    ''' Only the first row is read. A NULL OrgID, a department of no organisation, reads as 0; a
    ''' DBNull in any other column fails the conversion to the property type and is raised to the
    ''' caller. Fields assigned before that column keep their new values.
    ''' </summary>
    Private Sub Initialise_Department(ByRef pyDepartment As Department, ByVal pdtDepartment As DataTable)
        ' Initializes the fields of the class Department

        With pyDepartment
            .DepartmentID = pdtDepartment.Rows(0)("DeptID")
            .DepartmentName = pdtDepartment.Rows(0)("DeptName")
            .DepartmentShortName = pdtDepartment.Rows(0)("DeptShortName")
            .DepartmentCode = pdtDepartment.Rows(0)("DeptCode")
            .DepartmentType = pdtDepartment.Rows(0)("DeptType")
            ' Reads the alias built in GetDepartmentByID, not the DeptHead column, so this holds
            ' the head location's name when DeptHeadID matched one.
            .DepartmentHead = pdtDepartment.Rows(0)("DepartmentHead")
            .DepartmentMinistry = pdtDepartment.Rows(0)("DeptMinistry")
            .ParentID = pdtDepartment.Rows(0)("ParentID")
            ' IIf evaluates both arguments. This does no harm here, because reading a DBNull cell
            ' as Object does not convert it; only the chosen value is converted to Int32.
            .OrgID = IIf(IsDBNull(pdtDepartment.Rows(0)("OrgID")), 0, pdtDepartment.Rows(0)("OrgID"))
            .CreatedByClsID = pdtDepartment.Rows(0)("CreatedByClsID")
            .CreatedByID = pdtDepartment.Rows(0)("CreatedByID")
            .ModifiedByClsID = pdtDepartment.Rows(0)("ModifiedByClsID")
            .ModifiedByID = pdtDepartment.Rows(0)("ModifiedByID")
            .CreatedOn = pdtDepartment.Rows(0)("CreatedOn")
            .ModifiedOn = pdtDepartment.Rows(0)("ModifiedOn")
            .DepartmentID = pdtDepartment.Rows(0)("DeptID")
            .Status = pdtDepartment.Rows(0)("Status")
            .CreatedOfficeID = pdtDepartment.Rows(0)("CreatedOfficeID")
            .DepartmentHeadID = pdtDepartment.Rows(0)("DeptHeadID")
        End With
    End Sub


#Region " IDisposable Support "
    ''' <summary>
    ''' The class holds only numbers, strings, dates and the VError reference, so Dispose releases
    ''' nothing and only asks the runtime to skip finalisation.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
