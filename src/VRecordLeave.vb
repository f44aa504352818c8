Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Text.RegularExpressions
Imports RALNETEC.DataAccess
''' <summary>
''' Keeps one leave definition (name, entitlement, yearly and per-service limits, flags, validity
''' dates, and created and modified audit fields) and moves it to and from the Record$Leave table.
''' It works alongside the inherited record row. CreateLeave writes the base record first and then
''' the leave row, UpdateLeave and DeleteLeave run their two steps in the other order, and each does
''' its work inside one transaction. On failure these three methods do not throw; they roll back and
''' leave a VError in VErr, so callers should check VErr afterwards. GetLeaveByID loads one leave
''' into a new instance. GetLeave returns a filtered, sorted DataTable of an organisation's leaves.
''' All SQL text is built by concatenation, with filter values passed through NumberList or the
''' inherited quoting helpers.
''' </summary>
Public Class VRecordLeave
	Inherits VRecord
    Implements IDisposable

    ''' <summary>
    ''' These three codes are copied into the inherited ClassID, SubClassID and TypeID in the
    ''' constructor, which marks every instance as this kind of record for the base record logic.
    ''' </summary>
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDLeave As Long = 24


    ''' <summary>
    ''' Only sets the classification codes, with SubTypeID fixed at 0. Every leave field keeps its
    ''' type default (0, Nothing or the minimum Date) until the caller assigns it or
    ''' Initialise_Leave fills it.
    ''' </summary>
    Public Sub New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDLeave
        SubTypeID = 0
    End Sub

    ''' <summary>
    ''' Each property below reads and writes one of these backing fields without any checks, so
    ''' whatever value is assigned is written unchanged into the INSERT or UPDATE text.
    ''' </summary>
    Private _miLeaveID As Integer
    Private _miCreatedOfficeID As Integer
    Private _mbtCreatedByClsID As Byte
    Private _miCreatedByID As Integer
    Private _mbtModifiedByClsID As Byte
    Private _miModifiedByID As Integer
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    Private _mbtStatus As Byte
    Private _msngLeavesPerYear As Single
    Private _msngCreditLimit As Single
    Private _msngNoticePeriod As Single
    Private _miNoOfTimesPerYear As Integer
    Private _msngMaxLeavesDuringService As Single
    Private _msngMaxLeavesInSingleStreach As Single
    Private _msngMaxLeavesWithoutMC As Single
    ''' <summary>
    ''' These flags are Bytes rather than Booleans, so they are written into SQL as bare numbers
    ''' such as 0 or 1.
    ''' </summary>
    Private _mbtLeaveCarryForward As Byte
    Private _mbtEncashable As Byte
    Private _msLeaveName As String
    Private _msLeaveShortName As String
    Private _miEntitlement As Integer
    Private _mbtTribalArea As Byte
    Private _msRemarks As String
    Private _mdtApplicableFromDate As Date
    Private _mdtApplicableToDate As Date


    ''' <summary>
    ''' OrgID is the one filter GetLeave always applies, and UpdateLeave_Table rewrites it on every
    ''' update.
    ''' </summary>
    Private _miOrgID As Integer
    Public Enum STATUS_TYPE

        CREATE = 1

        UPDATE = 2

        DELETE = 3

    End Enum

    ''' <summary>
    ''' Set to Nothing when CreateLeave, UpdateLeave or DeleteLeave starts, and replaced with a
    ''' VError only when that call fails, so after one of these calls Nothing means success.
    ''' </summary>
    Public VErr As VError

    Public Property LeaveID() As Integer
        Get
            LeaveID = _miLeaveID
        End Get
        Set(ByVal Value As Integer)
            _miLeaveID = Value
        End Set
    End Property

    Public Property CreatedOfficeID() As Integer
        Get
            CreatedOfficeID = _miCreatedOfficeID
        End Get
        Set(ByVal Value As Integer)
            _miCreatedOfficeID = Value
        End Set
    End Property

    Public Property LeaveName() As String
        Get
            LeaveName = _msLeaveName
        End Get
        Set(ByVal Value As String)
            _msLeaveName = Value
        End Set
    End Property
    Public Property LeaveShortName() As String
        Get
            LeaveShortName = _msLeaveShortName
        End Get
        Set(ByVal Value As String)
            _msLeaveShortName = Value
        End Set
    End Property
    Public Property Entitlement() As Integer
        Get
            Entitlement = _miEntitlement
        End Get
        Set(ByVal Value As Integer)
            _miEntitlement = Value
        End Set
    End Property
    Public Property TribalArea() As Byte
        Get
            TribalArea = _mbtTribalArea
        End Get
        Set(ByVal Value As Byte)
            _mbtTribalArea = Value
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
    Public Property ApplicableFromDate() As Date
        Get
            ApplicableFromDate = _mdtApplicableFromDate
        End Get
        Set(ByVal Value As Date)
            _mdtApplicableFromDate = Value
        End Set
    End Property
    Public Property ApplicableToDate() As Date
        Get
            ApplicableToDate = _mdtApplicableToDate
        End Get
        Set(ByVal Value As Date)
            _mdtApplicableToDate = Value
        End Set
    End Property
    Public Property CreatedByClsID() As Byte
        Get
            CreatedByClsID = _mbtCreatedByClsID
        End Get
        Set(ByVal Value As Byte)
            _mbtCreatedByClsID = Value
        End Set
    End Property

    Public Property CreatedByID() As Integer
        Get
            CreatedByID = _miCreatedByID
        End Get
        Set(ByVal Value As Integer)
            _miCreatedByID = Value
        End Set
    End Property

    Public Property ModifiedByClsID() As Byte
        Get
            ModifiedByClsID = _mbtModifiedByClsID
        End Get
        Set(ByVal Value As Byte)
            _mbtModifiedByClsID = Value
        End Set
    End Property

    Public Property ModifiedByID() As Integer
        Get
            ModifiedByID = _miModifiedByID
        End Get
        Set(ByVal Value As Integer)
            _miModifiedByID = Value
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
    Public Property Status() As Byte
        Get
            Status = _mbtStatus
        End Get
        Set(ByVal Value As Byte)
            _mbtStatus = Value
        End Set
    End Property
    Public Property LeavesPerYear() As Single
        Get
            LeavesPerYear = _msngLeavesPerYear
        End Get
        Set(ByVal Value As Single)
            _msngLeavesPerYear = Value
        End Set
    End Property
    Public Property CreditLimit() As Single
        Get
            CreditLimit = _msngCreditLimit
        End Get
        Set(ByVal Value As Single)
            _msngCreditLimit = Value
        End Set
    End Property
    Public Property NoticePeriod() As Single
        Get
            NoticePeriod = _msngNoticePeriod
        End Get
        Set(ByVal Value As Single)
            _msngNoticePeriod = Value
        End Set
    End Property
    Public Property NoOfTimesPerYear() As Integer
        Get
            NoOfTimesPerYear = _miNoOfTimesPerYear
        End Get
        Set(ByVal Value As Integer)
            _miNoOfTimesPerYear = Value
        End Set
    End Property
    Public Property MaxLeavesDuringService() As Single
        Get
            MaxLeavesDuringService = _msngMaxLeavesDuringService
        End Get
        Set(ByVal Value As Single)
            _msngMaxLeavesDuringService = Value
        End Set
    End Property

    Public Property MaxLeavesInSingleStreach() As Single
        Get
            MaxLeavesInSingleStreach = _msngMaxLeavesInSingleStreach
        End Get
        Set(ByVal Value As Single)
            _msngMaxLeavesInSingleStreach = Value
        End Set
    End Property
    Public Property MaxLeavesWithoutMC() As Single
        Get
            MaxLeavesWithoutMC = _msngMaxLeavesWithoutMC
        End Get
        Set(ByVal Value As Single)
            _msngMaxLeavesWithoutMC = Value
        End Set
    End Property
    Public Property LeaveCarryForward() As Byte
        Get
            LeaveCarryForward = _mbtLeaveCarryForward
        End Get
        Set(ByVal Value As Byte)
            _mbtLeaveCarryForward = Value
        End Set
    End Property
    Public Property Encashable() As Byte
        Get
            Encashable = _mbtEncashable
        End Get
        Set(ByVal Value As Byte)
            _mbtEncashable = Value
        End Set
    End Property


    ''' <summary>
    ''' Creates the base record and the leave row as one unit. If either insert fails, both are
    ''' rolled back and the error number is chosen from the constraint name found in the exception
    ''' message.
    ''' </summary>
    Public Sub CreateLeave()
        Dim lblnTransaction As Boolean

        ' Clears any error left from an earlier call, so VErr reflects only this attempt.
        VErr = Nothing
        Try
            ' The flag returned here is handed back to CommitTransaction or RollBackTransaction,
            ' so the same transaction context is closed on both paths.
            lblnTransaction = BeginTransaction()

            'Insert the record in the Record table
            Call CreateRecord()

            'Insert the Leave
            Call InsertLeave()

            ' Reached only when both inserts succeeded; the base record row and the leave row
            ' become visible together.
            Call CommitTransaction(lblnTransaction)

            ' Returning here skips the Catch block, so VErr stays Nothing on success.
            Exit Sub

        Catch ex As Exception
            ' The log entry is written before the rollback, so the failure is still recorded if
            ' the rollback itself raises.
            Call ErrorLog(Today, "Religion", "VRecordReligion", "Create CreateRecord", ex.Message)
            ' Undoes the base record insert too when InsertLeave fails after CreateRecord
            ' succeeded.
            Call RollBackTransaction(lblnTransaction)
            Dim llngErrNo As Long, lsDBErrMsg As String
            ' A fresh VError is built for each failure, so callers never see a number left over
            ' from an earlier call.
            VErr = New VError

            ' The whole message is compared with each constraint name. A match happens only when
            ' ex.Message is exactly that text; any longer provider message falls through to Case
            ' Else.
            Select Case ex.Message


                Case "FK_Record$Leave_Organisation"

                    llngErrNo = ERROR_NO_SUCH_ORGANISATION
                    lsDBErrMsg = GetErrorMessage(llngErrNo)

                Case "FK_Record$Leave_OrgPerson__Info_Created"
                    llngErrNo = ERROR_NO_SUCH_USER
                    lsDBErrMsg = GetErrorMessage(llngErrNo)

                Case "FK_Record$Leave_OrgPerson__Info_Modified"
                    llngErrNo = ERROR_NO_SUCH_USER
                    lsDBErrMsg = GetErrorMessage(llngErrNo)

                Case "FK_Record$Leave_Record$Location_Created"
                    llngErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsDBErrMsg = GetErrorMessage(llngErrNo)

                Case "FK_Record$Leave_Record$Location_Modified"
                    llngErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsDBErrMsg = GetErrorMessage(llngErrNo)


                ' Every failure not mapped above, including errors from the base record insert, is
                ' reported as ERROR_UNKNOWN.
                Case Else
                    llngErrNo = ERROR_UNKNOWN
                    lsDBErrMsg = GetErrorMessage(llngErrNo)


            End Select
            ' The error is stored rather than rethrown. Callers of CreateLeave get no exception
            ' and must inspect VErr.
            VErr.SetErrorMsg(llngErrNo, lsDBErrMsg)
            Exit Sub
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Inserts the leave row from the current property values. The LeaveID column takes the
    ''' inherited LeafID, so it must already be set when this runs, which is the case after
    ''' CreateRecord in CreateLeave.
    ''' </summary>
    Private Sub InsertLeave()

        Dim lSQL As String
        Try

            ' Every column is written, including the Modified fields and ModifiedOn, so callers
            ' must fill these before creating. Strings and dates go through GetQuote, and numbers
            ' and Byte flags are concatenated as their text form.
            lSQL = " INSERT INTO Record$Leave(LeaveID,CreatedOfficeID, LeaveName, LeaveShortName,Entitlement,TribalArea,Remarks,ApplicableFromDate, ApplicableToDate,CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,LeavesPerYear,CreditLimit,NoticePeriod,NoOfTimesPerYear,MaxLeavesDuringService,MaxLeavesInSingleStreach,MaxLeavesWithoutMC,LeaveCarryForward,Encashable,OrgId) VALUES ( " & LeafID & " , " & CreatedOfficeID & ", " & GetQuote(LeaveName, False) & "," & GetQuote(LeaveShortName, False) & "," & Entitlement & "," & TribalArea & ", " & GetQuote(Remarks, False) & ", " & GetQuote(ApplicableFromDate, False) & "," & GetQuote(ApplicableToDate, False) & ", " & CreatedByClsID & " , " & CreatedByID & " , " & ModifiedByClsID & " , " & ModifiedByID & " , " & GetQuote(CreatedOn, False) & " , " & GetQuote(ModifiedOn, False) & " , " & Status & "," & LeavesPerYear & "," & CreditLimit & "," & NoticePeriod & "," & NoOfTimesPerYear & "," & MaxLeavesDuringService & "," & MaxLeavesInSingleStreach & "," & MaxLeavesWithoutMC & "," & LeaveCarryForward & "," & Encashable & "," & OrgID & " )"
            Call AddData(lSQL, "Record$Leave", "DataSource")

        Catch ex As Exception

            ' Rethrows through Err with the caught error's number, source and description, so the
            ' failure reaches CreateLeave's Catch and rolls the transaction back.
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Updates the leave row and then the base record in one transaction. Failures are mapped to
    ''' VErr the same way as in CreateLeave, with two extra role constraint names.
    ''' </summary>
    Public Sub UpdateLeave()
        Dim lblnTransaction As Boolean
        VErr = Nothing
        Try
            ' The same transaction flag pattern as CreateLeave: it is returned here and passed to
            ' the commit or rollback below.
            lblnTransaction = BeginTransaction()

            'Update the Leave
            Call UpdateLeave_Table()

            'Update the record table 
            Call UpdaeRecord()

            ' Commits only after both updates ran without raising, so a failure in UpdaeRecord
            ' also undoes the leave row change.
            Call CommitTransaction(lblnTransaction)

            Exit Sub

        Catch ex As Exception
            ' As in CreateLeave, the log is written before rolling back, so the failure is
            ' recorded even if the rollback fails.
            Call ErrorLog(Today, "Religion", "VRecordReligion", "Create CreateRecord", ex.Message)
            Call RollBackTransaction(lblnTransaction)
            Dim llngErrNo As Long, lsDBErrMsg As String
            VErr = New VError

            ' Exact-text comparison again. A message must equal a listed constraint name, or it is
            ' reported as ERROR_UNKNOWN.
            Select Case ex.Message


                Case "FK_Record$Leave_Organisation"

                    llngErrNo = ERROR_NO_SUCH_ORGANISATION
                    lsDBErrMsg = GetErrorMessage(llngErrNo)

                ' The role constraint names map to ERROR_NO_SUCH_ROLE here. CreateLeave does not
                ' list them, so the same failure on insert would be reported as unknown.
                Case "FK_Record$Leave_Role_Created"
                    llngErrNo = ERROR_NO_SUCH_ROLE
                    lsDBErrMsg = GetErrorMessage(llngErrNo)

                Case "FK_Record$Leave_Role_Modified"
                    llngErrNo = ERROR_NO_SUCH_ROLE
                    lsDBErrMsg = GetErrorMessage(llngErrNo)

                Case "FK_Record$Leave_OrgPerson__Info_Created"
                    llngErrNo = ERROR_NO_SUCH_USER
                    lsDBErrMsg = GetErrorMessage(llngErrNo)

                Case "FK_Record$Leave_OrgPerson__Info_Modified"
                    llngErrNo = ERROR_NO_SUCH_USER
                    lsDBErrMsg = GetErrorMessage(llngErrNo)

                Case "FK_Record$Leave_Record$Location_Created"
                    llngErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsDBErrMsg = GetErrorMessage(llngErrNo)

                Case "FK_Record$Leave_Record$Location_Modified"
                    llngErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsDBErrMsg = GetErrorMessage(llngErrNo)


                Case Else
                    llngErrNo = ERROR_UNKNOWN
                    lsDBErrMsg = GetErrorMessage(llngErrNo)


            End Select
            ' Stored for the caller to read; UpdateLeave itself never throws for database errors
            ' caught here.
            VErr.SetErrorMsg(llngErrNo, lsDBErrMsg)
            Exit Sub
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Rewrites every editable column of the row whose LeaveID equals the current LeaveID.
    ''' CreatedOfficeID, CreatedByClsID, CreatedByID and CreatedOn are not in the SET list, so they
    ''' keep their inserted values.
    ''' </summary>
    Private Sub UpdateLeave_Table()

        Try
            Dim lSQL As String

            ' With LeaveID 0 or an id that has no row, the WHERE clause matches nothing and no row
            ' changes. The statement text is the same in both cases.
            lSQL = "UPDATE Record$Leave SET LeaveName = " & GetQuote(LeaveName, False) & ",  LeaveShortName = " & GetQuote(LeaveShortName, False) & ",  Entitlement = " & Entitlement & ",  TribalArea = " & TribalArea & ",  Remarks= " & GetQuote(Remarks, False) & " ,  ApplicableFromDate = " & GetQuote(ApplicableFromDate, False) & ", ApplicableToDate = " & GetQuote(ApplicableToDate, False) & ",  OrgID = " & OrgID & ", ModifiedByClsID = " & ModifiedByClsID & ", ModifiedByID= " & ModifiedByID & ", ModifiedOn= " & GetQuote(ModifiedOn, False) & ", Status = " & Status & ", LeavesPerYear = " & LeavesPerYear & ", CreditLimit = " & CreditLimit & ", NoticePeriod = " & NoticePeriod & ", NoOfTimesPerYear = " & NoOfTimesPerYear & ", MaxLeavesDuringService = " & MaxLeavesDuringService & ", MaxLeavesInSingleStreach = " & MaxLeavesInSingleStreach & ", MaxLeavesWithoutMC = " & MaxLeavesWithoutMC & ", LeaveCarryForward = " & LeaveCarryForward & ", Encashable = " & Encashable & " WHERE LeaveID= " & LeaveID & " "
            Call UpdateData(lSQL, "DataSource")

        Catch ex As Exception

            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Builds a new VRecordLeave from the row with the given id and returns it. The current
    ''' instance's leave fields are not assigned. If no row matches, the result is Nothing.
    ''' </summary>
    Public Function GetLeaveByID(ByVal piLeaveID As Integer) As VRecordLeave

        Dim lSQL As String
        Dim ldTable As DataTable
        Dim lLeave As VRecordLeave
        Try

            lSQL = " SELECT  LeaveID,CreatedOfficeID, LeaveName, LeaveShortName,Entitlement,TribalArea,Remarks,ApplicableFromDate, ApplicableToDate,CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,LeavesPerYear,CreditLimit,NoticePeriod,NoOfTimesPerYear,MaxLeavesDuringService,MaxLeavesInSingleStreach,MaxLeavesWithoutMC,LeaveCarryForward,Encashable,OrgId FROM Record$Leave " & "WHERE(LeaveID = " & piLeaveID & ")"


            ' Only the first table of the returned DataSet is used, and the SELECT lists the same
            ' columns that Initialise_Leave reads by name.
            ldTable = GetData(lSQL, "", Nothing, "DataSource").Tables(0)

            ' With zero rows, lLeave is never created and stays Nothing, which is then returned.
            ' Callers must test for Nothing before using the result.
            If ((ldTable.Rows.Count) <> 0) Then
                lLeave = New VRecordLeave
                Call Initialise_Leave(lLeave, ldTable)
            End If

            ' Setting the function name is how this function returns its value here.
            GetLeaveByID = lLeave

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally
        End Try

    End Function

    ''' <summary>
    ''' Copies row 0 of the table into the given object through late binding, which Option Strict
    ''' Off allows. Every listed column must hold a non-null value that converts to the property's
    ''' type, or the assignment raises and the error is rethrown.
    ''' </summary>
    Private Sub Initialise_Leave(ByRef pyLeave As VRecordLeave, ByVal pdtLeave As Object)

        Try
            With pyLeave

                Call Init_Record()

                ' Only the first row is read, so if the table held several rows the rest would be
                ' ignored. GetLeaveByID filters on one LeaveID, so it normally passes a single
                ' row.
                .CreatedOfficeID = pdtLeave.Rows(0).Item("CreatedOfficeID")
                .LeaveName = pdtLeave.Rows(0).Item("LeaveName")
                .LeaveShortName = pdtLeave.Rows(0).Item("LeaveShortName")
                .Entitlement = pdtLeave.Rows(0).Item("Entitlement")
                .TribalArea = pdtLeave.Rows(0).Item("TribalArea")
                .Remarks = pdtLeave.Rows(0).Item("Remarks")
                .ApplicableFromDate = pdtLeave.Rows(0).Item("ApplicableFromDate")
                .ApplicableToDate = pdtLeave.Rows(0).Item("ApplicableToDate")
                .CreatedByClsID = pdtLeave.Rows(0).Item("CreatedByClsID")
                .CreatedByID = pdtLeave.Rows(0).Item("CreatedByID")
                .CreatedOn = pdtLeave.Rows(0).Item("CreatedOn")
                .ModifiedOn = pdtLeave.Rows(0).Item("ModifiedOn")
                .ModifiedByClsID = pdtLeave.Rows(0).Item("ModifiedByClsID")
                .ModifiedByID = pdtLeave.Rows(0).Item("ModifiedByID")
                .Status = pdtLeave.Rows(0).Item("Status")
                .LeavesPerYear = pdtLeave.Rows(0).Item("LeavesPerYear")
                .CreditLimit = pdtLeave.Rows(0).Item("CreditLimit")
                .NoticePeriod = pdtLeave.Rows(0).Item("NoticePeriod")
                .NoOfTimesPerYear = pdtLeave.Rows(0).Item("NoOfTimesPerYear")
                .MaxLeavesDuringService = pdtLeave.Rows(0).Item("MaxLeavesDuringService")
                .MaxLeavesInSingleStreach = pdtLeave.Rows(0).Item("MaxLeavesInSingleStreach")
                .MaxLeavesWithoutMC = pdtLeave.Rows(0).Item("MaxLeavesWithoutMC")
                .LeaveCarryForward = pdtLeave.Rows(0).Item("LeaveCarryForward")
                .Encashable = pdtLeave.Rows(0).Item("Encashable")
                .OrgID = pdtLeave.Rows(0).Item("OrgId")

                ' LeaveID and the inherited LeafID are both taken from the same column, so a
                ' loaded object has them equal. This is what lets InsertLeave's LeafID and the
                ' WHERE LeaveID clauses in update and delete refer to the same row.
                .LeaveID = pdtLeave.Rows(0).Item("LeaveID")

                .LeafID = pdtLeave.Rows(0).Item("LeaveID")

            End With

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Deletes the leave row first and then the base record, inside one transaction. Any failure is
    ''' rolled back and reported as ERROR_UNKNOWN in VErr.
    ''' </summary>
    Public Sub DeleteLeave()
        Dim lblnTransaction As Boolean

        VErr = Nothing
        Try
            'Begin the transaction
            lblnTransaction = BeginTransaction()

            'First delete the Leave Table
            Call DeleteLeave_Table()

            'Then from the record table
            Call DeleteRecord()

            'commit the transaction 
            Call CommitTransaction(lblnTransaction)

        Catch ex As Exception

            ' If DeleteRecord fails after the leave row was removed, this rollback restores the
            ' leave row, so the two rows are never left half deleted.
            Call RollBackTransaction(lblnTransaction)
            Dim llngErrNo As Long, lsDBErrMsg As String
            VErr = New VError
            ' Only Case Else exists here, so every delete failure maps to ERROR_UNKNOWN whatever
            ' the message says. Unlike create and update, this path writes no ErrorLog entry.
            Select Case ex.Message
                Case Else
                    llngErrNo = ERROR_UNKNOWN
                    lsDBErrMsg = GetErrorMessage(llngErrNo)
            End Select
            VErr.SetErrorMsg(llngErrNo, lsDBErrMsg)

        Finally
        End Try

    End Sub
    ''' <summary>
    ''' Removes the row keyed by the current LeaveID. With an id that has no row, the statement
    ''' matches nothing.
    ''' </summary>
    Private Sub DeleteLeave_Table()
        Try

            Dim lSQL As String
            'Delete the Leave row with the current LeaveID
            lSQL = "DELETE FROM Record$Leave " & " WHERE LeaveID  = " & LeaveID & " "
            ' Errors from the delete are rethrown so that DeleteLeave's Catch rolls back before
            ' DeleteRecord runs.
            Call DeleteData(lSQL, "DataSource")

        Catch ex As Exception

            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Returns every leave of the organisation, narrowed by each optional filter that is not empty.
    ''' The list parameters take comma-separated values, and an empty string means no filter on that
    ''' column. Sorting defaults to LeaveName ascending.
    ''' </summary>
    Public Function GetLeave(ByVal piOrgID As Long, Optional ByVal psLeaveID As String = "", Optional ByVal psLeaveName As String = "", Optional ByVal psLeaveShortName As String = "", Optional ByVal psEntitlement As String = "", Optional ByVal psTribalArea As String = "", Optional ByVal psApplicableFromDate As String = "", Optional ByVal psApplicableToDate As String = "", Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "LeaveName", Optional ByVal pbSortOrder As Boolean = True) As DataTable

        Dim ldTable As DataTable
        Dim lSQL As String
        Try


            ' Numeric and string values go into the SQL text directly, so piOrgID is always the
            ' first condition and the optional filters are added after it with AND.
            lSQL = " SELECT LeaveID,CreatedOfficeID, LeaveName, LeaveShortName,Entitlement,TribalArea,Remarks,ApplicableFromDate, ApplicableToDate,CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,LeavesPerYear,CreditLimit,NoticePeriod,NoOfTimesPerYear,MaxLeavesDuringService,MaxLeavesInSingleStreach,MaxLeavesWithoutMC,LeaveCarryForward,Encashable,OrgId FROM Record$Leave " & "WHERE(OrgId = " & piOrgID & ")"

            ' The id, entitlement, tribal area and status lists are rebuilt by NumberList, so a
            ' value such as "5, 9" becomes IN (5,9) and a non-numeric entry stops the query with
            ' an ArgumentException.
            If psLeaveID <> "" Then
                lSQL = lSQL & " AND  LeaveID IN (" & NumberList(psLeaveID) & ")"
            End If
            If psLeaveName <> "" Then
                lSQL = lSQL & " AND  LeaveName IN (" & GetQuoteForIn(psLeaveName) & ")"
            End If
            If psLeaveShortName <> "" Then
                lSQL = lSQL & " AND  LeaveShortName IN (" & GetQuoteForIn(psLeaveShortName) & ")"
            End If
            If psEntitlement <> "" Then
                lSQL = lSQL & " AND  Entitlement IN (" & NumberList(psEntitlement) & ")"
            End If
            If psTribalArea <> "" Then
                lSQL = lSQL & " AND  TribalArea IN (" & NumberList(psTribalArea) & ")"
            End If
            ' Together with the to-date filter below, this keeps leaves whose validity starts on
            ' or after the given from date and ends on or before the given to date. Either bound
            ' can be left empty to leave that side open.
            If psApplicableFromDate <> "" Then
                lSQL = lSQL & " AND  ApplicableFromDate >= (" & GetQuoteForIn(psApplicableFromDate) & ")"
            End If
            If psApplicableToDate <> "" Then
                lSQL = lSQL & " AND  ApplicableToDate <= (" & GetQuote(psApplicableToDate, False) & ")"
            End If
            If psStatus <> "" Then
                lSQL = lSQL & " AND  Status IN (" & NumberList(psStatus) & ")"
            End If

            ' The sort text may contain only letters, digits, underscores, $, dots, brackets,
            ' commas and spaces. "LeaveName, Status" passes; anything with a quote, semicolon or
            ' parenthesis raises ArgumentException and runs no query.
            If Not Regex.IsMatch(psSortOn, "^[\w\$\.\[\], ]+$") Then
                Throw New ArgumentException("Invalid sort column.")
            End If

            ' Because commas are allowed, several columns can be given. The direction added next
            ' applies only to the last one: "LeaveName, Status" with pbSortOrder False gives ORDER
            ' BY LeaveName, Status DESC, so LeaveName stays ascending.
            lSQL = lSQL & " Order by " & psSortOn & "  "


            ' True gives ascending order and False gives descending; the two spaces added above
            ' keep the keyword separate from the column text.
            lSQL = lSQL & IIf(pbSortOrder, "Asc", "DESC")

            ' An organisation with no matching leaves gives an empty table rather than Nothing,
            ' unlike GetLeaveByID.
            ldTable = GetData(lSQL, "", Nothing, "DataSource").Tables(0)

            GetLeave = ldTable

        Catch ex As Exception
            ' Validation failures from NumberList or the sort check are rethrown here too, so
            ' callers get an exception from GetLeave rather than a VError.
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Normalises a comma-separated list of whole numbers into canonical text for an IN clause, for
    ''' example " 3, 07 ,12" becomes "3,7,12".
    ''' </summary>
    Private Function NumberList(ByVal psList As String) As String
        Dim lParts() As String = psList.Split(","c)
        For i As Integer = 0 To lParts.Length - 1
            Dim lValue As Long
            ' Each piece is trimmed and must parse as a Long. An empty piece, as in "3,,4" or a
            ' trailing comma, fails the parse and raises ArgumentException, as does "1.5".
            If Not Long.TryParse(lParts(i).Trim(), lValue) Then
                Throw New ArgumentException("Invalid number list.")
            End If
            ' The part is replaced with the parsed number's own text, so leading zeros and spaces
            ' are dropped and only digits and an optional minus sign reach the SQL.
            lParts(i) = lValue.ToString()
        Next
        ' A single value returns unchanged apart from normalisation, for example "8" gives "8".
        Return Join(lParts, ",")
    End Function

    ''' <summary>
    ''' Only stops finalization for this object; it releases nothing itself, so calling it does not
    ''' close any connection or transaction opened by the base class.
    ''' </summary>
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub

End Class
