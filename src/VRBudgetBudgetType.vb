' Holds one budget head from Record$Budget_BudgetTypes in memory and moves it to and from the
' database by building SQL strings for the shared data-access helpers. Create, update and delete
' each clear VErr and run inside a transaction. On failure they roll back and store a mapped error
' code in a new VError instead of throwing, so callers check VErr afterwards. Reads either return
' a DataTable from GetBudgetType or load the first matching row into this instance through
' Initialise_BudgetType. GetBudgetTypeByNumber chains these: it looks a head up and, when none
' matches, creates one through a second instance and reads its ID back.
Imports RALNETEC.DataAccess
Imports System.Text.RegularExpressions

Public Class VRBudgetBudgetType
    Implements IDisposable

    Private _miBudgetHeadID As Integer
    Private _miCreatedOfficeId As Integer
    Private _msBudgetTypeNumber As String
    Private _msBudgetTypeName As String
    Private _miParentID As Integer
    ''' <summary>
    ''' Written to the BudgetType column as the enum's integer value, so SchemeCode goes in as 7.
    ''' When a row is loaded, that integer is converted back to the enum.
    ''' </summary>
    Private _menBudgetType As enBudgetType
    Private _msRemarks As String
    Private _miOrgID As Integer
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    ''' <summary>
    ''' Nothing after a create, update or delete that succeeded. After one that failed, it holds a
    ''' VError with the mapped code and message, since those methods don't rethrow.
    ''' </summary>
    Public VErr As VError

    ''' <summary>
    ''' None (0) means no type filter when passed to GetBudgetType or GetBudgetTypeByNumber; any
    ''' other value is compared against the stored integer.
    ''' </summary>
    Enum enBudgetType
        None = 0
        GrantNo = 1
        MajorHeadNo = 2
        SubMajorHeadNo = 3
        MinorHeadNo = 4
        DetailHeadNo = 5
        DevelopmentCode = 6
        SchemeCode = 7
        SegmentCode = 8
        ObjectCode = 9
        RecieptHead = 10
    End Enum

    ''' <summary>
    ''' Zero on a new instance, and CreateBudgetType fills it from the insert. Update and delete
    ''' target the row with this ID, and DuplicateName leaves it out of the clash check when it is
    ''' above zero.
    ''' </summary>
    Public Property BudgetHeadID() As Integer
        Get
            Return _miBudgetHeadID
        End Get
        Set(ByVal value As Integer)
            _miBudgetHeadID = value
        End Set
    End Property

    Public Property CreatedOfficeId() As Integer
        Get
            Return _miCreatedOfficeId
        End Get
        Set(ByVal value As Integer)
            _miCreatedOfficeId = value
        End Set
    End Property

    Public Property BudgetTypeNumber() As String
        Get
            Return _msBudgetTypeNumber
        End Get
        Set(ByVal value As String)
            _msBudgetTypeNumber = value
        End Set
    End Property

    Public Property BudgetTypeName() As String
        Get
            Return _msBudgetTypeName
        End Get
        Set(ByVal value As String)
            _msBudgetTypeName = value
        End Set
    End Property

    Public Property ParentID() As Integer
        Get
            Return _miParentID
        End Get
        Set(ByVal value As Integer)
            _miParentID = value
        End Set
    End Property

    Public Property BudgetType() As enBudgetType
        Get
            Return _menBudgetType
        End Get
        Set(ByVal value As enBudgetType)
            _menBudgetType = value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return _msRemarks
        End Get
        Set(ByVal value As String)
            _msRemarks = value
        End Set
    End Property

    Public Property OrgID() As Integer
        Get
            Return _miOrgID
        End Get
        Set(ByVal value As Integer)
            _miOrgID = value
        End Set
    End Property

    Public Property CreatedOn() As Date
        Get
            Return _mdtCreatedOn
        End Get
        Set(ByVal value As Date)
            _mdtCreatedOn = value
        End Set
    End Property

    Public Property ModifiedOn() As Date
        Get
            Return _mdtModifiedOn
        End Get
        Set(ByVal value As Date)
            _mdtModifiedOn = value
        End Set
    End Property

    'Following method is used to create new Budget Type details.
    Public Sub CreateBudgetType()
        Dim lsSQL As String
        Dim llErrNo As Long
        Dim lbTrasacationPending As Boolean
        Dim lsMessage As String = ""

        VErr = Nothing
        Try
            ' The flag returned here is the one later handed to CommitTransaction or
            ' RollBackTransaction, so both calls act on the transaction this method opened.
            lbTrasacationPending = BeginTransaction()
            ' Runs before the insert so a clash aborts with no row written; the thrown message
            ' text is what the Catch below maps to ERROR_DUPLICATE_NAME.
            If DuplicateName(BudgetTypeNumber) Then Throw New Exception("ERROR_DUPLICATE_BUDGETNAME")

            ' Text values go through GetQuote, while numbers are concatenated as they are.
            ' CreatedOn and ModifiedOn come straight from the properties, so the caller has to set
            ' them before calling; nothing here stamps the current date.
            lsSQL = "INSERT INTO Record$Budget_BudgetTypes" & _
                    "(CreatedOfficeId," &
                     "BudgetHeadNumber," & _
                     "BudgetHeadName," & _
                     "ParentHeadID, " & _
                     "BudgetType," & _
                     "Remarks," & _
                     "OrgID," & _
                     "CreatedOn," & _
                     "ModifiedOn) VALUES (" & _
                     CreatedOfficeId & " , " & _
                     GetQuote(BudgetTypeNumber, False) & ", " & _
                     GetQuote(BudgetTypeName, False) & ", " & _
                     ParentID & ", " & _
                     BudgetType.GetHashCode() & ", " & _
                     GetQuote(Remarks, False) & ", " & _
                     OrgID & "," & _
                     GetQuote(CreatedOn, False) & ", " & _
                     GetQuote(ModifiedOn, False) & "  " & _
                    ");"
            ' The value AddData returns becomes BudgetHeadID, so after success this instance
            ' identifies the new row and can be updated or deleted directly.
            BudgetHeadID = AddData(lsSQL, "Record$Budget_BudgetTypes", "DataSource")
            CommitTransaction(lbTrasacationPending)

        Catch oExp As Exception
            ' Logged with the class and method names and the raw exception text, before that text
            ' is turned into a code below.
            ErrorLog(Today, "BudgetType", "VRBudgetBudgetType", "CreateBudgetType", oExp.Message)
            RollBackTransaction(lbTrasacationPending)
            ' VErr is cleared at the start of each call and set here only when it fails.
            VErr = New VError
            ' Only a message that equals one of these strings exactly gets a specific code. Any
            ' other text, including a message that merely contains a constraint name, ends up as
            ' ERROR_UNKNOWN.
            Select Case oExp.Message
                Case "FK_Record$Constituency_Types_Organisation"
                    llErrNo = ERROR_NO_SUCH_ORGANISATION
                    lsMessage = GetErrorMessage(llErrNo)
                Case "FK_Record$Budget_BudgetTypes_Record$Budget_BudgetTypes"
                    llErrNo = ERROR_NO_SUCH_BUDGET
                    lsMessage = GetErrorMessage(llErrNo)
                Case "FK_Record$Budget_BudgetTypes_Record$Location"
                    llErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsMessage = GetErrorMessage(llErrNo)
                Case "ERROR_DUPLICATE_BUDGETNAME"
                    llErrNo = ERROR_DUPLICATE_NAME
                    lsMessage = GetErrorMessage(llErrNo)
                Case Else
                    llErrNo = ERROR_UNKNOWN
                    lsMessage = GetErrorMessage(llErrNo)
            End Select
            VErr.SetErrorMsg(llErrNo, lsMessage)
        End Try
    End Sub

    '	Name 			:	GetBudgetType
    '	Input 			:	The record ID and the additional information accordingly
    '	Output			:	The datatable containing the Budget Type information
    '	Purpose			:	To get the Budget Type information for further processing
    '	Comments		:	This method returns the condition with the information mentioned and
    '					: sorted on the given coloumn name
    Public Function GetBudgetType( _
            ByVal plOrgID As Long, _
            Optional ByVal psBudgetHeadID As String = "", _
            Optional ByVal psBudgetHeadNumber As String = "", _
            Optional ByVal psBudgetHeadName As String = "", _
            Optional ByVal psParentHeadID As String = "", _
            Optional ByVal penParentHeadType As enBudgetType = enBudgetType.None, _
            Optional ByVal penBudgetType As enBudgetType = enBudgetType.None, _
            Optional ByVal psSortOn As String = "BudgetHeadNumber", _
            Optional ByVal pbSortOrder As Boolean = True) As DataTable
        Dim lsSQL As String
        Dim ldtBudgetInfo As DataTable

        ' Every failure, including the ArgumentExceptions thrown below for malformed lists or sort
        ' columns, lands in the empty Catch. The function then returns Nothing instead of a table,
        ' so the caller must test for that.
        Try
            ' OrgID is always a filter; each optional argument adds one AND clause only when it is
            ' non-empty or not the default.
            lsSQL = "SELECT BudgetHeadID,BudgetHeadNumber,BudgetHeadName, " & _
                "ParentHeadID,BudgetType,Remarks,OrgID,CreatedOn,ModifiedOn, " & _
                "CreatedOfficeId FROM Record$Budget_BudgetTypes " & _
                "" & _
                "WHERE(OrgID = " & plOrgID & ")"

            If psBudgetHeadID <> "" Then
                ' The list is spliced in unquoted, so it may hold only digits, spaces, commas and
                ' hyphens. For example, "3, 7,12" passes and becomes IN (3, 7,12), while "3;x"
                ' throws.
                If Not Regex.IsMatch(psBudgetHeadID, "^[\d\s,\-]+$") Then Throw New ArgumentException("Invalid budget head id list.")
                lsSQL &= " AND   BudgetHeadID IN (" & psBudgetHeadID & ")"
            End If
            If psBudgetHeadNumber <> "" Then
                lsSQL &= " AND  BudgetHeadNumber IN (" & _
                         GetQuoteForIn(psBudgetHeadNumber) & ")"
            End If
            If psBudgetHeadName <> "" Then
                lsSQL &= " AND  BudgetHeadName IN (" & _
                         GetQuoteForIn(psBudgetHeadName) & ")"
            End If
            ' Val reads only the leading number, so "" and "0" add no filter. A list such as "5,6"
            ' gives 5 and applies the whole list, while a list starting with 0, such as "0,5", is
            ' skipped entirely.
            If Val(psParentHeadID) <> 0 Then
                If Not Regex.IsMatch(psParentHeadID, "^[\d\s,\-]+$") Then Throw New ArgumentException("Invalid parent head id list.")
                lsSQL &= " AND  ParentHeadID in (" & psParentHeadID & ")"
            End If
            If penBudgetType <> enBudgetType.None Then
                ' Concatenating the enum writes its integer, so DetailHeadNo adds BudgetType = 5.
                lsSQL &= " AND  BudgetType = " & penBudgetType & " "
            End If

            ' The sort text is spliced in as it is, so it is limited to word characters, spaces,
            ' commas, dots and square brackets. With the defaults the query ends "Order by
            ' BudgetHeadNumber  Asc", and pbSortOrder False gives DESC instead.
            If psSortOn <> "" AndAlso Not Regex.IsMatch(psSortOn, "^[\w\s,.\[\]]+$") Then Throw New ArgumentException("Invalid sort column.")
            lsSQL &= " Order by " & psSortOn & "  "
            lsSQL &= IIf(pbSortOrder, "Asc", "DESC")
            ' Only the first table of the returned DataSet is kept.
            ldtBudgetInfo = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
        Catch oExp As Exception
        End Try

        Return ldtBudgetInfo
    End Function

    '	Name 			:	DuplicateName
    '	Input 			:	The budget head number
    '	Output			:	Boolean value : True or False
    '	Purpose			:	This function returns True if a budget head with the
    '					:	given number exists
    Private Function DuplicateName(ByVal psBudgetTypeNo As String) As Boolean
        Dim lsSQL As String
        Dim lvValue As Object
        Try
            ' A clash means another row of the same BudgetType with the same number, so numbers
            ' may repeat across types. When BudgetHeadID is above zero, that row is left out, so
            ' updating head 12 without changing its number doesn't match itself.
            lsSQL = "SELECT BudgetHeadID FROM Record$Budget_BudgetTypes " & _
                   "" & _
                   "WHERE  BudgetType = " & BudgetType & " AND  BudgetHeadNumber = " & GetQuote(psBudgetTypeNo, False) & "" & _
                   IIf(BudgetHeadID > 0, "AND BudgetHeadID  <> " & BudgetHeadID & "", "")

            ' Any value other than Nothing from GetValue counts as a duplicate.
            lvValue = GetValue(lsSQL, "DataSource")
            If Not lvValue Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch oExp As Exception
            ' Re-raising sends the failure to the calling method's Catch. There it is rolled back
            ' and, unless its message matches, reported as ERROR_UNKNOWN.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Fills this instance in place and returns Me. If no row matches, the fields keep their
    ''' previous values. A failed query or load is raised.
    ''' </summary>
    Public Function GetBudgetTypeByID(ByVal plBudgetTypeID As Long) As VRBudgetBudgetType
        Dim lsSQL As String
        Dim ldtBudgetType As DataTable

        Try
            lsSQL = "SELECT BudgetHeadID,BudgetHeadNumber,BudgetHeadName, " & _
                "ParentHeadID,BudgetType,Remarks,OrgID,CreatedOn,ModifiedOn, " & _
                "CreatedOfficeId FROM Record$Budget_BudgetTypes " & _
                "" & _
                "WHERE(BudgetHeadID = " & plBudgetTypeID & ")"
            ldtBudgetType = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)

            If ldtBudgetType.Rows.Count <> 0 Then
                ' Initialise_BudgetType only sets properties on the instance it is given, so
                ' passing Me fills this object in place.
                Initialise_BudgetType(Me, ldtBudgetType)
            End If
            Return Me
        Catch oExp As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function

    'Following method is used to update the Budget Type
    Public Sub UpdateBudgetType()
        Dim lsSQL As String
        Dim llErrNo As Long
        Dim lbTrasacationPending As Boolean
        Dim lsMessage As String

        VErr = Nothing
        Try
            lbTrasacationPending = BeginTransaction()
            ' Because BudgetHeadID is already set here, the head's own row is excluded. Keeping
            ' the same number therefore passes, and only another head of the same type with that
            ' number is a clash.
            If DuplicateName(BudgetTypeNumber) Then Throw New Exception("ERROR_DUPLICATE_BUDGETNAME")
            ' CreatedOfficeId and CreatedOn are not in the SET list, so an update keeps their
            ' stored values. ModifiedOn is taken from the property as the caller set it.
            lsSQL = "UPDATE Record$Budget_BudgetTypes SET" & _
                   " BudgetHeadNumber = " & GetQuote(BudgetTypeNumber, False) & ", " & _
                   "BudgetHeadName= " & GetQuote(BudgetTypeName, False) & ", " & _
                   "ParentHeadID = " & ParentID & ", " & _
                    "" & _
                   " BudgetType = " & BudgetType.GetHashCode() & "," & _
                   "Remarks = " & GetQuote(Remarks, False) & ", " & _
                   "" & _
                   "OrgID = " & OrgID & ", " & _
                   "ModifiedOn = " & GetQuote(ModifiedOn, False) & "  " & _
                   "WHERE BudgetHeadID = " & BudgetHeadID & " "

            ' The row is chosen only by BudgetHeadID, so this instance must have been created or
            ' loaded first.
            UpdateData(lsSQL, "DataSource")
            CommitTransaction(lbTrasacationPending)

        Catch oExp As Exception
            ErrorLog(Today, "BudgetType", "VRBudgetBudgetType", "CreateBudgetType", oExp.Message)
            RollBackTransaction(lbTrasacationPending)
            VErr = New VError
            ' As in CreateBudgetType, only an exact message match gets a specific code; anything
            ' else becomes ERROR_UNKNOWN.
            Select Case oExp.Message
                Case "FK_Record$Constituency_Types_Organisation"
                    llErrNo = ERROR_NO_SUCH_ORGANISATION
                    lsMessage = GetErrorMessage(llErrNo)
                Case "FK_Record$Budget_BudgetTypes_Record$Budget_BudgetTypes"
                    llErrNo = ERROR_NO_SUCH_BUDGET
                    lsMessage = GetErrorMessage(llErrNo)
                Case "FK_Record$Budget_BudgetTypes_Record$Location"
                    llErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsMessage = GetErrorMessage(llErrNo)
                Case "ERROR_DUPLICATE_BUDGETNAME"
                    llErrNo = ERROR_DUPLICATE_NAME
                    lsMessage = GetErrorMessage(llErrNo)
                Case Else
                    llErrNo = ERROR_UNKNOWN
                    lsMessage = GetErrorMessage(llErrNo)
            End Select
            VErr.SetErrorMsg(llErrNo, lsMessage)
        End Try
    End Sub

    'Following method is used to delete Budget Type details.
    Public Sub DeleteBudgetType()
        Dim lsSQL As String
        Dim llErrNo As Long
        Dim lbTrasacationPending As Boolean
        Dim lsMessage As String

        VErr = Nothing
        Try
            lbTrasacationPending = BeginTransaction()
            ' Deletion is refused while any head names this one as its parent, so a tree of heads
            ' has to be removed from the leaves upward.
            lsSQL = "SELECT BudgetHeadID FROM Record$Budget_BudgetTypes " & _
                    "" & _
                    "WHERE ParentHeadID = " & Me.BudgetHeadID & ""

            ' A child's ID above zero sends control through Err.Raise with the constraint's name
            ' as the message, which the Catch maps to ERROR_NO_SUCH_BUDGET. In that case nothing
            ' is deleted and the transaction is rolled back.
            If GetValue(lsSQL, "DataSource") > 0 Then
                Err.Raise(7, , "FK_Record$Budget_BudgetTypes_Record$Budget_BudgetTypes")
            Else
                lsSQL = "DELETE FROM Record$Budget_BudgetTypes " & _
                        "" & _
                        "WHERE BudgetHeadID = " & Me.BudgetHeadID & ""

                DeleteData(lsSQL, "DataSource")
            End If

            ' Reached only when no child was found and the delete ran.
            CommitTransaction(lbTrasacationPending)
        Catch oExp As Exception
            ' Unlike create and update, a failed delete is not written to ErrorLog.
            RollBackTransaction(lbTrasacationPending)
            VErr = New VError
            Select Case oExp.Message
                Case "FK_Record$Budget_BudgetTypes_Record$Budget_BudgetTypes"
                    llErrNo = ERROR_NO_SUCH_BUDGET
                    lsMessage = GetErrorMessage(llErrNo)
                Case Else
                    llErrNo = ERROR_UNKNOWN
                    lsMessage = GetErrorMessage(llErrNo)
            End Select
            VErr.SetErrorMsg(llErrNo, lsMessage)
        End Try
    End Sub

    '	Input 			:	Datatable having Budget Type details
    'This function initialises the information based on the values
    'given by the user
    Private Sub Initialise_BudgetType(ByRef pyBudgetType As VRBudgetBudgetType, _
      ByVal pdtBudgetType As DataTable)
        ' Only row 0 of the table is read. Remarks turns a DBNull into an empty string, but every
        ' other column is assigned directly, so a DBNull in any of them fails the conversion and
        ' is re-raised to the caller.
        Try
            With pyBudgetType
                .BudgetTypeNumber = pdtBudgetType.Rows(0)("BudgetHeadNumber")
                .BudgetTypeName = pdtBudgetType.Rows(0)("BudgetHeadName")
                .ParentID = pdtBudgetType.Rows(0)("ParentHeadID")
                ' The stored integer converts back to the enum, so 9 becomes ObjectCode.
                .BudgetType = pdtBudgetType.Rows(0)("BudgetType")
                .Remarks = IIf(IsDBNull(pdtBudgetType.Rows(0)("Remarks")), "", pdtBudgetType.Rows(0)("Remarks"))
                .OrgID = pdtBudgetType.Rows(0)("OrgID")
                .CreatedOn = pdtBudgetType.Rows(0)("CreatedOn")
                .ModifiedOn = pdtBudgetType.Rows(0)("ModifiedOn")
                .CreatedOfficeId = pdtBudgetType.Rows(0)("CreatedOfficeId")
                .BudgetHeadID = pdtBudgetType.Rows(0)("BudgetHeadID")
            End With
        Catch oExp As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Finds a head by number plus whichever optional filters are non-zero or non-empty, and
    ''' returns the BudgetHeadID of the first match. When nothing matches, it creates the head from
    ''' the same arguments and returns the new ID. A failed create, which leaves no row to read
    ''' back, is raised.
    ''' </summary>
    Public Function GetBudgetTypeByNumber(ByVal psBudgetHeadNumber As String, _
                                          Optional ByVal piCreatedOfficeId As Integer = 0, _
                                          Optional ByVal pbtBudgetType As enBudgetType = enBudgetType.None, _
                                          Optional ByVal psBudgetHeadName As String = "", _
                                          Optional ByVal piParentBudgetHeadID As Integer = 0 _
                                          ) As String
        Dim lsSQL As String
        Dim ldtBugetInfo As DataTable
        Dim loBudgetType As VRBudgetBudgetType
        Try
            ' The lookup has no OrgID condition, while a head created below always gets OrgID 1
            ' and is read back under OrgID 1.
            lsSQL = "SELECT BudgetHeadID FROM Record$Budget_BudgetTypes " & _
                  "WHERE(BudgetHeadNumber = " & GetQuote(psBudgetHeadNumber, False) & ") "
            If piCreatedOfficeId <> 0 Then
                lsSQL &= " AND  CreatedOfficeId = " & piCreatedOfficeId & " "
            End If
            If pbtBudgetType <> enBudgetType.None Then
                lsSQL &= " AND  BudgetType = " & pbtBudgetType.GetHashCode() & " "
            End If
            If psBudgetHeadName <> "" Then
                lsSQL &= " AND BudgetHeadName = " & GetQuote(psBudgetHeadName, False) & " "
            End If
            If piParentBudgetHeadID <> 0 Then
                lsSQL &= " AND ParentHeadID = " & piParentBudgetHeadID & " "
            End If
            ldtBugetInfo = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
            If ldtBugetInfo.Rows.Count <> 0 Then
                ' The first row's ID is returned as a String, so 42 comes back as "42".
                GetBudgetTypeByNumber = ldtBugetInfo.Rows(0)(0)
            Else
                ' A separate instance does the create, so this object's own fields stay untouched.
                ' CreatedOn and ModifiedOn are left at the default Date value on the new head.
                loBudgetType = New VRBudgetBudgetType
                loBudgetType.BudgetTypeName = psBudgetHeadName
                loBudgetType.BudgetTypeNumber = psBudgetHeadNumber
                loBudgetType.BudgetType = pbtBudgetType
                loBudgetType.ParentID = piParentBudgetHeadID
                loBudgetType.CreatedOfficeId = piCreatedOfficeId
                loBudgetType.OrgID = 1
                ' CreateBudgetType reports failure only through loBudgetType.VErr and leaves its
                ' BudgetHeadID at 0. The read-back then filters on BudgetHeadID IN (0) and, with
                ' no such row, Rows(0) throws into the Catch below.
                loBudgetType.CreateBudgetType()
                ' The parent ID goes in as a string, and Val of "0" is 0, so a zero parent adds no
                ' parent filter to the read-back. The new head's own ID picks the row just created,
                ' whichever office the lookup asked for.
                ldtBugetInfo = loBudgetType.GetBudgetType(1, CStr(loBudgetType.BudgetHeadID), psBudgetHeadNumber, psBudgetHeadName, piParentBudgetHeadID, enBudgetType.None, pbtBudgetType, "BudgetHeadNumber", True)
                GetBudgetTypeByNumber = ldtBugetInfo.Rows(0)(0)
            End If
        Catch oExp As Exception
            ' Re-raised so the caller sees the failure; no ID is returned in that case.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function

#Region "IDisposable Support"
    '	Name 			:	Dispose
    '	Input 			:	NIL
    '	Output			:	NIL
    '	Purpose			:	Dispose the object	
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only finalization is suppressed; no connection or other resource is released here.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
