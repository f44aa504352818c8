' Maps one row of the Record$DepartmentExam table onto a VRecord subclass and runs its create,
' read, update, delete and list queries as SQL text built from the property values. The public
' create, update and delete methods each pair a step on this table with a step on the inherited
' record inside one transaction. They report failure through the VErr field rather than by
' throwing. The private table helpers and the two readers raise errors to their callers instead.
' List filters and the sort column are checked by two regex guards before they are placed in the
' SQL.
Imports System.Text.RegularExpressions
Imports RALNETEC.DataAccess

Public Class VRecordDepartmentExam
    Inherits VRecord
    Implements IDisposable

    ''' <summary>
    ''' The constructor copies these three constants to the base record's ClassID, SubClassID and
    ''' TypeID, so every instance is tagged with the same record kind.
    ''' </summary>
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDDepartmentExam As Long = 16

    Private _miDeptExamID As Integer
    Private _msDeptExamName As String
    Private _miDesignationID As Integer
    Private _mbtExamType As Byte
    Private _mbIsGazetted As Boolean
    ''' <summary>
    ''' Holds the subjects as free text, although the prefix suggests an integer; it is quoted into
    ''' SQL like the exam name.
    ''' </summary>
    Private _miSubjects As String
    Private _mdtFromDate As Date
    Private _mdtToDate As Date
    Private _miCreatedOfficeID As Integer
    Private _mbtCreatedByClsID As Byte
    Private _miCreatedByID As Integer
    Private _mbtModifiedByClsID As Byte
    Private _miModifiedByID As Integer
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    Private _mbtStatus As Byte
    Private _miOrgID As Integer

    ''' <summary>
    ''' Set to Nothing at the start of each public create, update or delete call, and left Nothing
    ''' when that call succeeds. On failure it is replaced by a VError carrying a number and
    ''' message, so callers must test it after each call.
    ''' </summary>
    Public VErr As VError

    Public Enum STATUS_TYPE
        CREATE = 1
        UPDATE = 2
        DELETE = 3
    End Enum

    ''' <summary>
    ''' SubTypeID is fixed at 0. The remaining fields keep their type defaults until the caller or
    ''' Initialise_DepartmentExam sets them.
    ''' </summary>
    Public Sub New()
        MyBase.ClassID = CnstClsIdVidya
        MyBase.SubClassID = CnstSubClassIDRecord
        MyBase.TypeID = CnstTypeIDDepartmentExam
        MyBase.SubTypeID = 0
    End Sub
    ''' <summary>
    ''' Update, delete and the by-id lookup key on this value, but InsertDepartmentExam writes the
    ''' inherited LeafID into the DeptExamID column instead. Initialise_DepartmentExam sets both
    ''' from the same column so they stay equal after a load.
    ''' </summary>
    Public Property DeptExamID() As Integer
        Get
            Return _miDeptExamID
        End Get
        Set(ByVal Value As Integer)
            _miDeptExamID = Value
        End Set
    End Property
    ''' <summary>
    ''' Written only by the insert; the update statement leaves the stored office untouched.
    ''' </summary>
    Public Property CreatedOfficeID() As Integer
        Get
            Return _miCreatedOfficeID
        End Get
        Set(ByVal Value As Integer)
            _miCreatedOfficeID = Value
        End Set
    End Property
    Public Property DeptExamName() As String
        Get
            Return _msDeptExamName
        End Get
        Set(ByVal Value As String)
            _msDeptExamName = Value
        End Set
    End Property
    ''' <summary>
    ''' Zero is the "no designation" value: it is written as SQL NULL, and a NULL read back becomes
    ''' 0 again.
    ''' </summary>
    Public Property DesignationID() As Integer
        Get
            Return _miDesignationID
        End Get
        Set(ByVal Value As Integer)
            _miDesignationID = Value
        End Set
    End Property
    Public Property ExamType() As Byte
        Get
            Return _mbtExamType
        End Get
        Set(ByVal Value As Byte)
            _mbtExamType = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as 1 or 0, because Boolean.GetHashCode returns 1 for True and 0 for False.
    ''' </summary>
    Public Property IsGazetted() As Boolean
        Get
            Return _mbIsGazetted
        End Get
        Set(ByVal Value As Boolean)
            _mbIsGazetted = Value
        End Set
    End Property
    Public Property Subjects() As String
        Get
            Return _miSubjects
        End Get
        Set(ByVal Value As String)
            _miSubjects = Value
        End Set
    End Property
    Public Property FromDate() As Date
        Get
            Return _mdtFromDate
        End Get
        Set(ByVal Value As Date)
            _mdtFromDate = Value
        End Set
    End Property
    Public Property ToDate() As Date
        Get
            Return _mdtToDate
        End Get
        Set(ByVal Value As Date)
            _mdtToDate = Value
        End Set
    End Property
    Public Property OrgID() As Integer
        Get
            Return _miOrgID
        End Get
        Set(ByVal Value As Integer)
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
    Public Property CreatedByID() As Integer
        Get
            Return _miCreatedByID
        End Get
        Set(ByVal Value As Integer)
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
    Public Property ModifiedByID() As Integer
        Get
            Return _miModifiedByID
        End Get
        Set(ByVal Value As Integer)
            _miModifiedByID = Value
        End Set
    End Property
    Public Property CreatedOn() As Date
        Get
            Return _mdtCreatedOn
        End Get
        Set(ByVal Value As Date)
            _mdtCreatedOn = Value
        End Set
    End Property
    Public Property ModifiedOn() As Date
        Get
            Return _mdtModifiedOn
        End Get
        Set(ByVal Value As Date)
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

    ''' <summary>
    ''' CreateRecord runs before InsertDepartmentExam because the insert uses LeafID from the
    ''' inherited record as the new row's id. The flag returned by BeginTransaction is handed to
    ''' both CommitTransaction and RollBackTransaction, so each path acts on the same transaction
    ''' state.
    ''' </summary>
    Public Sub CreateDepartmentExam()
        Dim mblnBeginTran As Boolean
        Dim mlErrNumber As Long
        Dim msErrMsg As String
        VErr = Nothing
        Try
            mblnBeginTran = BeginTransaction()
            CreateRecord()
            InsertDepartmentExam()
            CommitTransaction(mblnBeginTran)
        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Department-Exam", "VRecordDeptExam", "Create DepartmentExam", ex.Message)
            RollBackTransaction(mblnBeginTran)
            VErr = New VError
            ' Matches the whole exception message against constraint names. For example, a message
            ' of exactly "FK_Record$DepartmentExam_Designation" becomes
            ' ERROR_NO_SUCH_DESIGNATION_EXIST. Both user constraints map to ERROR_NO_SUCH_USER,
            ' and both location constraints map to ERROR_NO_SUCH_LOCATION_EXIST. Any other text,
            ' even a longer message that contains one of these names, falls to ERROR_UNKNOWN.
            Select Case ex.Message
                Case "FK_Record$DepartmentExam_Organisation"
                    mlErrNumber = ERROR_NO_SUCH_ORGANISATION
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case "FK_Record$DepartmentExam_Designation"
                    mlErrNumber = ERROR_NO_SUCH_DESIGNATION_EXIST
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case "FK_Record$DepartmentExam_OrgPerson__Info_Created"
                    mlErrNumber = ERROR_NO_SUCH_USER
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case "FK_Record$DepartmentExam_OrgPerson__Info_Modified"
                    mlErrNumber = ERROR_NO_SUCH_USER
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case "FK_Record$DepartmentExam_Record$Location_Modified"
                    mlErrNumber = ERROR_NO_SUCH_LOCATION_EXIST
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case "FK_Record$DepartmentExam_Record$Location_Created"
                    mlErrNumber = ERROR_NO_SUCH_LOCATION_EXIST
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case Else
                    mlErrNumber = ERROR_UNKNOWN
                    msErrMsg = GetErrorMessage(mlErrNumber)
            End Select
            VErr.SetErrorMsg(mlErrNumber, msErrMsg)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Builds one INSERT from the current properties, with column and value lists in the same
    ''' order. Text and dates go through clsFunctions.GetQuote, and numbers are concatenated
    ''' directly. A DesignationID of 0 is written as NULL.
    ''' </summary>
    Private Sub InsertDepartmentExam()
        Dim mstrCommand As String
        Dim e As Exception
        Try
            mstrCommand = " INSERT INTO Record$DepartmentExam" & _
                "(DeptExamID," & _
                "CreatedOfficeID, " & _
                "DeptExamName, " & _
                "DesignationID, " & _
                "ExamType," & _
                "IsGazetted," & _
                "Subjects, " & _
                "FromDate," & _
                "ToDate, " & _
                " " & _
                "CreatedByClsID, " & _
                "CreatedByID, " & _
                "ModifiedByClsID," & _
                "ModifiedByID, " & _
                " " & _
                "CreatedOn," & _
                "ModifiedOn," & _
                "Status," & _
                "OrgId" & _
                ") VALUES ( " & _
                LeafID & " , " & _
                CreatedOfficeID & "," & _
                clsFunctions.GetQuote(DeptExamName, False) & "," & _
                IIf(DesignationID = 0, "NULL", DesignationID) & "," & _
                ExamType & "," & _
                IsGazetted.GetHashCode() & "," & _
                clsFunctions.GetQuote(Subjects, False) & "," & _
                clsFunctions.GetQuote(FromDate, False) & "," & _
                clsFunctions.GetQuote(ToDate, False) & ", " & _
                CreatedByClsID & " , " & _
                CreatedByID & " , " & _
                ModifiedByClsID & " , " & _
                ModifiedByID & " , " & _
                clsFunctions.GetQuote(CreatedOn, False) & " , " & _
                clsFunctions.GetQuote(ModifiedOn, False) & " , " & _
                Status & "," & _
                OrgID & " )"
            clsDataAccessFunctions.AddData(mstrCommand, "Record$DepartmentExam", "DataSource")
        Catch e
            ' Raises the error again from Err's number, source and description, so the calling
            ' public method sees the same message text to match against constraint names.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Updates the table row first and the inherited record second, both in one transaction.
    ''' DeptExamID must already hold the target row's id, for example from GetDepartmentExamById.
    ''' Errors are logged, rolled back and mapped to VErr with the same constraint table as the
    ''' create path.
    ''' </summary>
    Public Sub UpdateDepartmemtExam()
        Dim mblnBeginTran As Boolean
        Dim mlErrNumber As Long
        Dim msErrMsg As String
        VErr = Nothing
        Try
            mblnBeginTran = BeginTransaction()
            UpdateDepartmentExam_Table()
            UpdaeRecord()
            CommitTransaction(mblnBeginTran)
        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Department-Exam", "VRecordDeptExam", "Create DepartmentExam", ex.Message)
            RollBackTransaction(mblnBeginTran)
            VErr = New VError
            Select Case ex.Message
                Case "FK_Record$DepartmentExam_Organisation"
                    mlErrNumber = ERROR_NO_SUCH_ORGANISATION
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case "FK_Record$DepartmentExam_Designation"
                    mlErrNumber = ERROR_NO_SUCH_DESIGNATION_EXIST
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case "FK_Record$DepartmentExam_OrgPerson__Info_Created"
                    mlErrNumber = ERROR_NO_SUCH_USER
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case "FK_Record$DepartmentExam_OrgPerson__Info_Modified"
                    mlErrNumber = ERROR_NO_SUCH_USER
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case "FK_Record$DepartmentExam_Record$Location_Modified"
                    mlErrNumber = ERROR_NO_SUCH_LOCATION_EXIST
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case "FK_Record$DepartmentExam_Record$Location_Created"
                    mlErrNumber = ERROR_NO_SUCH_LOCATION_EXIST
                    msErrMsg = GetErrorMessage(mlErrNumber)
                Case Else
                    mlErrNumber = ERROR_UNKNOWN
                    msErrMsg = GetErrorMessage(mlErrNumber)
            End Select
            VErr.SetErrorMsg(mlErrNumber, msErrMsg)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the editable columns and the modified-by audit fields of the row whose DeptExamID
    ''' matches. CreatedOfficeID, CreatedByClsID, CreatedByID and CreatedOn are left out, so they
    ''' keep their inserted values. If no row matches, the statement changes nothing.
    ''' </summary>
    Private Sub UpdateDepartmentExam_Table()
        Dim mstrCommand As String
        Dim e As Exception
        Try
            mstrCommand = "UPDATE Record$DepartmentExam SET" & _
                    " DeptExamName = " & clsFunctions.GetQuote(DeptExamName, False) & ", " & _
                    " DesignationID = " & IIf(DesignationID = 0, "NULL", DesignationID) & ", " & _
                    " ExamType = " & ExamType & ", " & _
                    "IsGazetted = " & IsGazetted.GetHashCode() & ", " & _
                    "Subjects = " & clsFunctions.GetQuote(Subjects, False) & ", " & _
                    "FromDate = " & clsFunctions.GetQuote(FromDate, False) & ", " & _
                    " ToDate= " & clsFunctions.GetQuote(ToDate, False) & ", " & _
                    " OrgID = " & OrgID & ", " & _
                    "ModifiedByClsID = " & ModifiedByClsID & ", " & _
                    "ModifiedByID= " & ModifiedByID & ", " & _
                    "ModifiedOn= " & clsFunctions.GetQuote(ModifiedOn, False) & ", " & _
                    "Status = " & Status & _
                    " WHERE DeptExamID= " & DeptExamID & " "
            clsDataAccessFunctions.UpdateData(mstrCommand, "DataSource")
        Catch e
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row has this id. Any error is raised to the caller.
    ''' </summary>
    Public Function GetDepartmentExamById(ByVal piDepartmentExamID As Integer) As VRecordDepartmentExam
        ' Fills and returns a fresh instance rather than this one; this instance's properties are
        ' not changed.
        Dim mobjValue As VRecordDepartmentExam
        Dim mstrCommand As String
        Dim e As Exception
        Dim mdt As DataTable
        Try
            mstrCommand = "SELECT DeptExamID,CreatedOfficeID, DeptExamName, DesignationID,FromDate,ToDate, " & _
                                "CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn," & _
                                "Status,OrgId, ExamType,IsGazetted,Subjects " & _
                                "FROM Record$DepartmentExam  WHERE(DeptExamID = " & piDepartmentExamID & ")"
            mdt = clsDataAccessFunctions.GetData(mstrCommand, "", Nothing, "DataSource").Tables(0)
            ' With zero rows the object is never created, so the function returns Nothing.
            If mdt.Rows.Count <> 0 Then
                mobjValue = New VRecordDepartmentExam
                Initialise_DepartmentExam(mobjValue, mdt)
            End If
            Return mobjValue
        Catch e
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads row 0 only. If one field fails to convert, the error is raised to the caller.
    ''' </summary>
    Private Sub Initialise_DepartmentExam(ByRef pyDeptExam As VRecordDepartmentExam, ByVal pdtDeptExam As Object)
        Dim e As Exception
        Try
            With pyDeptExam
                .CreatedOfficeID = pdtDeptExam.Rows(0).Item("CreatedOfficeID")
                .DeptExamName = pdtDeptExam.Rows(0).Item("DeptExamName")
                .FromDate = pdtDeptExam.Rows(0).Item("FromDate")
                ' A NULL designation is turned into 0 to match the insert and update convention.
                ' The other columns have no such check.
                .DesignationID = IIf(IsDBNull(pdtDeptExam.Rows(0).Item("DesignationID")), 0, pdtDeptExam.Rows(0).Item("DesignationID"))
                .ExamType = pdtDeptExam.Rows(0).Item("ExamType")
                .IsGazetted = pdtDeptExam.Rows(0).Item("IsGazetted")
                .Subjects = pdtDeptExam.Rows(0).Item("Subjects")
                .ToDate = pdtDeptExam.Rows(0).Item("ToDate")
                .CreatedByClsID = pdtDeptExam.Rows(0).Item("CreatedByClsID")
                .CreatedByID = pdtDeptExam.Rows(0).Item("CreatedByID")
                .CreatedOn = pdtDeptExam.Rows(0).Item("CreatedOn")
                .ModifiedOn = pdtDeptExam.Rows(0).Item("ModifiedOn")
                .ModifiedByClsID = pdtDeptExam.Rows(0).Item("ModifiedByClsID")
                .ModifiedByID = pdtDeptExam.Rows(0).Item("ModifiedByID")
                .Status = pdtDeptExam.Rows(0).Item("Status")
                .OrgID = pdtDeptExam.Rows(0).Item("OrgId")
                .DeptExamID = pdtDeptExam.Rows(0).Item("DeptExamID")
                ' Sets the inherited LeafID to the row id as well, so a later delete or update of
                ' the base record targets the same entry.
                .LeafID = pdtDeptExam.Rows(0).Item("DeptExamID")
            End With
        Catch e
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the table row before the inherited record, both in one transaction. Unlike create
    ''' and update, every failure is reported as ERROR_UNKNOWN, with no constraint matching.
    ''' </summary>
    Public Sub DeleteDepartmentExam()
        Dim mblnBeginTran As Boolean
        Dim mlErrNumber As Long
        Dim msErrMsg As String
        VErr = Nothing
        Try
            mblnBeginTran = BeginTransaction()
            DeleteDepartmentExam_Table()
            DeleteRecord()
            CommitTransaction(mblnBeginTran)
        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Department-Exam", "VRecordDeptExam", "Create DepartmentExam", ex.Message)
            RollBackTransaction(mblnBeginTran)
            VErr = New VError
            mlErrNumber = ERROR_UNKNOWN
            msErrMsg = GetErrorMessage(mlErrNumber)
            VErr.SetErrorMsg(mlErrNumber, msErrMsg)
        Finally
        End Try
    End Sub
    Private Sub DeleteDepartmentExam_Table()
        Dim mstrCommand As String
        Dim e As Exception
        Try
            ' Keys on DeptExamID alone, so that property must hold the row's id before the call.
            mstrCommand = "DELETE FROM Record$DepartmentExam  WHERE DeptExamID = " & DeptExamID & " "
            clsDataAccessFunctions.DeleteData(mstrCommand, "DataSource")
        Catch e
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Each optional filter is skipped when empty. The rows come back as a DataTable; an error is
    ''' raised to the caller. pbSortOrder True sorts ascending.
    ''' </summary>
    Public Function GetDepartmentExam(ByVal piOrgID As Long, Optional ByVal psDeptExamID As String = "", Optional ByVal psDeptExamName As String = "", Optional ByVal psDesignationID As String = "", Optional ByVal psFromDate As String = "", Optional ByVal psToDate As String = "", Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "DeptExamName", Optional ByVal pbSortOrder As Boolean = True) As DataTable
        Dim mdt As DataTable
        Dim mstrCommand As String
        Dim e As Exception
        Try
            ' The organisation filter is always applied; every optional filter below is added with
            ' AND. For example, piOrgID 3, psDeptExamID "4, 7" and psStatus "1" give WHERE(OrgId =
            ' 3) AND DeptExamID IN (4, 7) AND Status IN (1) Order by DeptExamName Asc.
            mstrCommand = "SELECT DeptExamID,CreatedOfficeID, DeptExamName, DesignationID,FromDate,ToDate, " & _
                                "CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn," & _
                                "Status,OrgId, ExamType,IsGazetted,Subjects " & _
                                "FROM Record$DepartmentExam" & _
                                " WHERE(OrgId = " & piOrgID & ")"
            If psDeptExamID <> "" Then
                mstrCommand = mstrCommand & " AND " & " DeptExamID IN (" & SafeIdList(psDeptExamID) & ")"
            End If
            If psDeptExamName <> "" Then
                ' Names are quoted for the IN list by clsFunctions.GetQuoteForIn rather than
                ' passed through SafeIdList.
                mstrCommand = mstrCommand & " AND " & " DeptExamName IN (" & clsFunctions.GetQuoteForIn(psDeptExamName) & ")"
            End If
            If psDesignationID <> "" Then
                mstrCommand = mstrCommand & " AND " & " DesignationID IN (" & SafeIdList(psDesignationID) & ")"
            End If

            ' The two date bounds are inclusive and independent. FromDate alone keeps exams
            ' starting on or after it, ToDate alone keeps exams ending on or before it, and
            ' together they keep exams that lie wholly inside the range.
            If psFromDate <> "" Then
                mstrCommand = mstrCommand & " AND " & " FromDate >= (" & clsFunctions.GetQuote(psFromDate, False) & ")"
            End If

            If psToDate <> "" Then
                mstrCommand = mstrCommand & " AND " & " ToDate <= (" & clsFunctions.GetQuote(psToDate, False) & ")"
            End If

            If psStatus <> "" Then
                mstrCommand = mstrCommand & " AND " & " Status IN (" & SafeIdList(psStatus) & ")"
            End If

            ' The direction is appended once, after the whole sort text. With "ToDate,
            ' DeptExamName", only the last column takes that direction, and ToDate keeps the SQL
            ' default ascending order.
            mstrCommand = mstrCommand & " Order by " & SafeSortOn(psSortOn) & "  "

            mstrCommand = mstrCommand & IIf(pbSortOrder, "Asc", "DESC")

            mdt = clsDataAccessFunctions.GetData(mstrCommand, "", Nothing, "DataSource").Tables(0)
            Return mdt
        Catch e
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ' Accepts only a comma separated list of whole numbers; anything else matches no row.
    Private Shared Function SafeIdList(ByVal psList As String) As String
        ' For example, "12, -3" passes unchanged, while "12;x" returns NULL. The result then
        ' becomes IN (NULL), which no row satisfies.
        If Regex.IsMatch(psList, "^\s*-?\d+(\s*,\s*-?\d+)*\s*$") Then
            Return psList
        End If
        Return "NULL"
    End Function

    ' Accepts only a comma separated list of column names; anything else sorts by name.
    Private Shared Function SafeSortOn(ByVal psSortOn As String) As String
        ' Only bare column names separated by commas pass. "ToDate DESC" fails because of the
        ' space without a comma, so it sorts by DeptExamName; the direction must come from
        ' pbSortOrder instead. Nothing, or an empty string, also falls back to DeptExamName.
        If psSortOn IsNot Nothing AndAlso Regex.IsMatch(psSortOn, "^\s*[A-Za-z_][A-Za-z0-9_]*(\s*,\s*[A-Za-z_][A-Za-z0-9_]*)*\s*$") Then
            Return psSortOn
        End If
        Return "DeptExamName"
    End Function

    ''' <summary>
    ''' Only suppresses finalization; no fields are released, and the object stays usable
    ''' afterwards.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
End Class
