' Keeps one religion, caste type, caste or sub-caste entry in memory and moves it to and from the
' Record$Religion table and its Record$ReligionHist history table, building SQL text and handing
' it to the data access helpers. Callers fill the properties and then call CreateReligion,
' UpdateReligion or DeleteReligion. Each of these opens a transaction, runs private insert, update
' or delete steps, then commits or rolls back, and reports failure only through the public VErr
' field rather than by throwing. Once LeafID is above zero, the property setters record which
' values changed, and UpdateReligion writes only when one of those flags is set. GetReligion
' returns a filtered DataTable, and GetReligionById builds a new instance from one row.
Imports System.Text
Imports System.Data
Imports SEPL.DataAccess.clsDataAccessFunctions
Imports SEPL.DataAccess.clsFunctions
Imports CSWorkFlow.RecordWorkflow.Record
Imports System.Globalization
Public Class VRecordReligion
    Inherits VRecord
    Implements IDisposable

#Region "Classs Members Variables : VRecordReligion"
    ''' <summary>
    ''' These three constants are copied into the inherited ClassID, SubClassID and TypeID by the
    ''' constructor, so every instance carries the same classification (6, 9, 14).
    ''' </summary>
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDReligion As Long = 14

    Private _miReligionID As Integer
    Private _miReligionHistID As Integer
    Private _miCreatedOfficeID As Integer

    Private _mbtCreatedByClsID As Byte
    Private _miCreatedByID As Integer
    Private _mbtModifiedByClsID As Byte
    Private _miModifiedByID As Integer
    Private _mdtCreatedOn As DateTime
    Private _mdtModifiedOn As DateTime
    Private _mbtStatus As Byte
    ''' <summary>
    ''' Each tracked value has a matching Changed flag. A setter raises the flag only when LeafID is
    ''' above zero and the new value differs, and PropertyChanged reads the flags to decide whether
    ''' UpdateReligion writes anything.
    ''' </summary>
    Private _mbStatusChanged As Boolean
    Private _msReligionShortName As String
    Private _mbReligionShortNameChanged As Boolean
    Private _msReligionName As String
    Private _mbReligionNameChanged As Boolean
    Private _mbtReligionType As Byte
    Private _mbReligionTypeChanged As Boolean
    Private _miParentReligionID As Integer
    Private _mbParentReligionIDChanged As Boolean
    Private _mdtApplicableDate As Date
    Private _mbApplicableDateChanged As Boolean
    Private _mdPercentOfReservation As Double
    Private _mbPercentOfReservationChanged As Boolean
    Private _miOrgID As Integer
    Private _mbOrgIDChanged As Boolean
    Private _msRemark As String

    ''' <summary>
    ''' Set to Nothing at the start of each public create, update or delete call, and given a new
    ''' VError only when that call fails, so Nothing after a call means success.
    ''' </summary>
    Public VErr As VError


#End Region

#Region "Constructors"
    ''' <summary>
    ''' SubTypeID is set to 0 here, so the only classification values that differ between record
    ''' kinds come from the constants above.
    ''' </summary>
    Public Sub New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDReligion
        SubTypeID = 0
    End Sub
#End Region

#Region "Properties:ReligionFamily"
    Public Property ReligionID() As Integer
        Get
            ReligionID = _miReligionID
        End Get
        Set(ByVal Value As Integer)
            _miReligionID = Value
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

    Public Property ReligionHistID() As Integer
        Get
            ReligionHistID = _miReligionHistID
        End Get
        Set(ByVal Value As Integer)
            _miReligionHistID = Value
        End Set
    End Property

    Public Property ReligionShortName() As String
        Get
            ReligionShortName = _msReligionShortName
        End Get
        Set(ByVal Value As String)
            ' Change tracking starts only once LeafID is above zero. Assignments made before that,
            ' while a record is being built or loaded, never raise the flag. The same pattern is
            ' used by the other tracked setters below.
            If LeafID > 0 Then
                If _msReligionShortName <> Value Then _mbReligionShortNameChanged = True
            End If
            _msReligionShortName = Value
        End Set
    End Property

    Public Property ReligionName() As String
        Get
            ReligionName = _msReligionName
        End Get
        Set(ByVal Value As String)
            If (LeafID > 0) Then
                If (_msReligionName <> Value) Then
                    _mbReligionNameChanged = True
                End If
            End If
            _msReligionName = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the Flag column and compared by DuplicateName, so a name only clashes with rows at
    ''' the same level (for example two CASTE entries), not across levels.
    ''' </summary>
    Public Property ReligionType() As Byte
        Get
            ReligionType = _mbtReligionType
        End Get
        Set(ByVal Value As Byte)
            If LeafID > 0 Then
                If (_mbtReligionType <> Value) Then
                    _mbReligionTypeChanged = True
                End If
            End If
            _mbtReligionType = Value
        End Set
    End Property

    Public Property ParentReligionID() As Integer
        Get
            ParentReligionID = _miParentReligionID
        End Get
        Set(ByVal Value As Integer)
            If LeafID > 0 Then
                If _miParentReligionID <> Value Then _mbParentReligionIDChanged = True
            End If
            _miParentReligionID = Value
        End Set
    End Property

    Public Property ApplicableDate() As Date
        Get
            ApplicableDate = _mdtApplicableDate
        End Get
        Set(ByVal Value As Date)
            If LeafID > 0 Then
                If _mdtApplicableDate <> Value Then _mbApplicableDateChanged = True
            End If
            _mdtApplicableDate = Value
        End Set
    End Property

    Public Property PercentOfReservation() As Double
        Get
            PercentOfReservation = _mdPercentOfReservation
        End Get
        Set(ByVal Value As Double)
            If LeafID > 0 Then
                If _mdPercentOfReservation <> Value Then _mbPercentOfReservationChanged = True
            End If
            _mdPercentOfReservation = Value
        End Set
    End Property

    Public Property OrgID() As Integer
        Get
            OrgID = _miOrgID
        End Get
        Set(ByVal Value As Integer)
            If LeafID > 0 Then
                If _miOrgID <> Value Then _mbOrgIDChanged = True
            End If
            _miOrgID = Value
        End Set
    End Property

    ''' <summary>
    ''' Remark and the created and modified audit properties below have no Changed flag. A change to
    ''' only these leaves PropertyChanged False, and UpdateReligion then skips the table and history
    ''' writes.
    ''' </summary>
    Public Property Remark() As String
        Get
            Remark = _msRemark
        End Get
        Set(ByVal Value As String)
            _msRemark = Value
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

    Public Property CreatedOn() As DateTime
        Get
            CreatedOn = _mdtCreatedOn
        End Get
        Set(ByVal Value As DateTime)
            _mdtCreatedOn = Value

        End Set
    End Property

    Public Property ModifiedOn() As DateTime
        Get
            ModifiedOn = _mdtModifiedOn
        End Get
        Set(ByVal Value As DateTime)
            _mdtModifiedOn = Value
        End Set
    End Property

    ''' <summary>
    ''' Status is tracked like the data fields, and its value also picks the history path in
    ''' UpdateReligion: ACTUAL_UPDATE (4) rewrites the latest history row, and any other value
    ''' appends a new one.
    ''' </summary>
    Public Property Status() As Byte
        Get
            Status = _mbtStatus
        End Get
        Set(ByVal Value As Byte)
            If LeafID > 0 Then
                If _mbtStatus <> Value Then _mbStatusChanged = True
            End If
            _mbtStatus = Value
        End Set
    End Property

#End Region


#Region "Enums: Types of  Religion"
    ''' <summary>
    ''' Values written to the Flag column through ReligionType. ParentReligionID links an entry to
    ''' the one above it in this hierarchy.
    ''' </summary>
    Public Enum RELIGION_TYPE As Integer
        RELIGION = 1
        CASTE_TYPE = 2
        CASTE = 3
        SUB_CASTE = 4

    End Enum

#End Region

#Region "Enums : Status Types"

    ''' <summary>
    ''' Only ACTUAL_UPDATE is tested in this class, in UpdateReligion; the other values are stored
    ''' as ordinary Status numbers.
    ''' </summary>
    Public Enum STATUS_TYPE As Integer
        CREATE = 1
        UPDATE = 2
        DELETE = 3
        ACTUAL_UPDATE = 4

    End Enum
#End Region

#Region "SubClasses : VRecordReligion"

#Region "Methods Properties : Religion"

    '*****************************************************************
    'Purpose : This function create a religion name
    'Return  : None
    'Date    : 3/6/09
    '*****************************************************************
    Public Sub CreateReligion()
        ' Holds the value returned by BeginTransaction and is passed unchanged to
        ' CommitTransaction or RollBackTransaction, so both act on the same transaction decision.
        Dim lbBeginTransaction As Boolean
        VErr = Nothing
        Try
            'Begin Transaction
            lbBeginTransaction = BeginTransaction()
            ' CreateRecord runs inside the transaction and before the duplicate check, so a
            ' duplicate name throws afterwards and the rollback also undoes the base record.
            CreateRecord()
            If DuplicateName(ReligionName) Then
                Throw New Exception("ERROR_DUPLICATE_RELIGIONNAME")
            End If

            ' The main row is inserted before the history row; both happen in the one transaction,
            ' so a failure in either leaves neither.
            InsertReligion()
            InsertReligionHistory()
            CommitTransaction(lbBeginTransaction)

        Catch ex As Exception
            ErrorLog(Today, "Religion", "VRecordReligion", "Create CreateRecord", ex.Message)
            Dim llErrorCode As Long
            Dim lsMessage As String
            RollBackTransaction(lbBeginTransaction)
            ' VErr is cleared at the start of each call and assigned only on failure.
            VErr = New VError
            ' The exception text is compared exactly with known constraint names and the duplicate
            ' marker. For example, a message of "FK_Record$Religion_Organisation" becomes
            ' ERROR_NO_SUCH_ORGANISATION. Any other text, including a message that only contains
            ' one of these names, falls to ERROR_UNKNOWN.
            Select Case ex.Message
                Case "ERROR_DUPLICATE_RELIGIONNAME"
                    llErrorCode = ERROR_DUPLICATE_RELIGIONNAME
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_Organisation"
                    llErrorCode = ERROR_NO_SUCH_ORGANISATION
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_Role_Created"
                    llErrorCode = ERROR_NO_SUCH_ROLE
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_Role_Modified"
                    llErrorCode = ERROR_NO_SUCH_ROLE
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_OrgPerson__Info_Created"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_OrgPerson__Info_Modified"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_Record$Location_Created"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_Record$Location_Modified"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsMessage = GetErrorMessage(llErrorCode)
                Case Else
                    llErrorCode = ERROR_UNKNOWN
                    lsMessage = GetErrorMessage(llErrorCode)
            End Select

            VErr.SetErrorMsg(llErrorCode, lsMessage)

        Finally
        End Try
    End Sub

    '**************************************************************
    'Purpose :Insert a Data In Religion Name Table
    'Return  : None
    'Date    : 3/6/09
    '****************************************************************
    Private Sub InsertReligion()
        Dim lsSQL As String
        Try
            ' LeafID, not ReligionID, is written as the ReligionId key, and ReligionType goes into
            ' the Flag column. Numeric values are joined straight into the text, while strings and
            ' dates pass through GetQuote.
            lsSQL = " INSERT INTO Record$Religion(" &
                                            "ReligionId," &
                                            "CreatedOfficeID," &
                                            " ReligionName, " &
                                            " ShortName," &
                                            "ParentId," &
                                            "ApplicableDate, " &
                                            " PercentOfReservation," &
                                            "Flag," &
                                            "OrgID," &
                                            "CreatedByClsID, " &
                                            " CreatedByID," &
                                            "ModifiedByClsID," &
                                            "ModifiedByID, " &
                                            " CreatedOn," &
                                            "ModifiedOn," &
                                            "Status," &
                                            "Remark" &
                                            ") VALUES ( " & LeafID & " , " & CreatedOfficeID & "," &
                                                  GetQuote(ReligionName, False) & "," &
                                                  GetQuote(ReligionShortName, False) & ", " &
                                                  ParentReligionID & "," &
                                                  GetQuote(ApplicableDate, False) & "," &
                                                  PercentOfReservation & ", " &
                                                  ReligionType & "," &
                                                  OrgID & ", " &
                                                  CreatedByClsID & " , " &
                                                  CreatedByID & " , " &
                                                  ModifiedByClsID & " , " &
                                                  ModifiedByID & " , " &
                                                  GetQuote(CreatedOn, False) & " , " &
                                                  GetQuote(ModifiedOn, False) & " , " &
                                                  Status & "," &
                                                  "" & GetQuote(Remark, False) & " )"
            ' Any exception is re-raised by the catch below, so CreateReligion's handler sees it
            ' and rolls the whole transaction back.
            AddData(lsSQL, "Record$Religion")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    '**************************************************************
    'Purpose : Insert a Data In Religion History Name Table
    'Return  : None
    'Date    : 3/6/09
    '****************************************************************
    Private Sub InsertReligionHistory()
        Dim lsSQL As String
        Try
            ' The history row copies the name, short name, parent, date, percentage, Flag and
            ' Status, keyed by LeafID. It takes no audit or OrgID columns.
            lsSQL = "INSERT INTO Record$ReligionHist(" &
                                            "ReligionID," &
                                            " ReligionName," &
                                            "ShortName," &
                                            "ParentID, " &
                                            " ApplicableDate," &
                                            "PercentOfReservation," &
                                            "Flag," &
                                            " Status" &
                                            ") VALUES (" & LeafID & "  , " & GetQuote(ReligionName, False) & ", " & GetQuote(ReligionShortName, False) & ", " & ParentReligionID & "," & GetQuote(ApplicableDate, False) & ", " & PercentOfReservation & ", " & ReligionType & ", " & Status & ")"
            AddData(lsSQL, "Record$ReligionHist")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    '*****************************************************************
    'Purpose : This function updates religion Name
    'Return  : None
    'Date    : 3/6/09
    '*****************************************************************
    Public Sub UpdateReligion()
        Dim lbBeginTransaction As Boolean
        VErr = Nothing
        Try
            ' The duplicate check runs inside the transaction and before any write. ReligionID is
            ' above zero here, so DuplicateName leaves this row out and saving an unchanged name
            ' does not count as a duplicate.
            lbBeginTransaction = BeginTransaction()
            If DuplicateName(ReligionName) Then Throw New Exception("ERROR_DUPLICATE_RELIGIONNAME")

            'function will check either properties were changed or not
            If PropertyChanged() = True Then
                UpdateReligion_Table()
                ' Example: Status 4 (ACTUAL_UPDATE) overwrites the newest history row in place,
                ' while Status 2 (UPDATE) inserts a further history row, keeping the earlier
                ' versions.
                If Status = STATUS_TYPE.ACTUAL_UPDATE Then
                    UpdateReligionHistory()
                Else
                    InsertReligionHistory()
                End If
            End If

            ' UpdaeRecord runs whether or not any tracked property changed, so the base record is
            ' updated even when the religion tables are left alone.
            UpdaeRecord()
            CommitTransaction(lbBeginTransaction)
        Catch ex As Exception
            ErrorLog(Today, "Religion", "VRecordReligion", "Create CreateRecord", ex.Message)
            Dim llErrorCode As Long
            Dim lsMessage As String
            RollBackTransaction(lbBeginTransaction)
            VErr = New VError
            ' Same message-to-code mapping as CreateReligion; text that matches none of the cases
            ' exactly ends as ERROR_UNKNOWN.
            Select Case ex.Message
                Case "ERROR_DUPLICATE_RELIGIONNAME"
                    llErrorCode = ERROR_DUPLICATE_RELIGIONNAME
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_Organisation"
                    llErrorCode = ERROR_NO_SUCH_ORGANISATION
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_Role_Created"
                    llErrorCode = ERROR_NO_SUCH_ROLE
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_Role_Modified"
                    llErrorCode = ERROR_NO_SUCH_ROLE
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_OrgPerson__Info_Created"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_OrgPerson__Info_Modified"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_Record$Location_Created"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Religion_Record$Location_Modified"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsMessage = GetErrorMessage(llErrorCode)
                Case Else
                    llErrorCode = ERROR_UNKNOWN
                    lsMessage = GetErrorMessage(llErrorCode)
            End Select

            VErr.SetErrorMsg(llErrorCode, lsMessage)

        Finally
        End Try
    End Sub


    Private Sub UpdateReligion_Table()
        Dim lsSQL As String
        Try
            ' Rewrites every editable column and the modified audit fields, matching the row on
            ' ReligionID. CreatedOfficeID, the created audit fields and Remark are not part of
            ' this statement.
            lsSQL = "UPDATE Record$Religion " &
                        " SET ShortName = " & GetQuote(ReligionShortName, False) & ", " &
                        " ReligionName = " & GetQuote(ReligionName, False) & ", " &
                        " Flag = " & ReligionType & ", " &
                        " ParentID = " & ParentReligionID & ", " &
                        " ApplicableDate = " & GetQuote(ApplicableDate, False) & "," &
                        " PercentOfReservation = " & PercentOfReservation & ", " &
                        " OrgID = " & OrgID & "," &
                        " ModifiedByClsID = " & ModifiedByClsID & "," &
                        " ModifiedByID= " & ModifiedByID & "," &
                        " ModifiedOn= " & GetQuote(ModifiedOn, False) & "," &
                        " Status = " & Status &
                        " WHERE ReligionID = " & ReligionID & " "

            UpdateData(lsSQL)


        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try

    End Sub

    Private Sub UpdateReligionHistory()
        Dim lsSQL As String
        Try

            'Get The maximum ID
            lsSQL = " SELECT MAX(ID) FROM Record$ReligionHist" & _
                    " WHERE ReligionId = " & ReligionID & " "
            Dim liHistID As Object
            ' GetValue returns an Object, which is turned into text with CStr when it is placed in
            ' the WHERE clause.
            liHistID = GetValue(lsSQL)

            'update table
            lsSQL = "UPDATE Record$ReligionHist " & _
                        " SET ReligionName = " & GetQuote(ReligionName, False) & ", " & _
                        " ShortName = " & GetQuote(ReligionShortName, False) & "," & _
                        " ParentID = " & ParentReligionID & " , " & _
                        " ApplicableDate = " & GetQuote(ApplicableDate, False) & " ," & _
                        " PercentOfReservation = " & PercentOfReservation & " ," & _
                        " Flag = " & ReligionType & ", " & _
                        " Status = " & Status & _
                        "  WHERE ReligionId = " & ReligionID & _
                        " AND   ID = " & CStr(liHistID) & " "
            UpdateData(lsSQL)

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try

    End Sub

    '*****************************************************************
    'Purpose : This function get religion  
    'Return  : DataTable
    'Date    : 3/6/09
    '*****************************************************************
    Public Function GetReligion(ByVal plOrgID As Long, Optional ByVal psReliogionID As String = "", Optional ByVal psReligionName As String = "", Optional ByVal psShortName As String = "", Optional ByVal psParentID As String = "", Optional ByVal psReligionType As String = "", Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "ReligionName", Optional ByVal pbSortOrder As Boolean = True) As DataTable
        Dim ldaReligion As New DataTable
        Dim lsSQL As String
        Try
            ' OrgId is the one filter that is always applied. Every optional argument is skipped
            ' when it is an empty string.
            lsSQL = "SELECT ReligionID,CreatedOfficeID, ReligionName, " &
                        " ShortName,ParentId,ApplicableDate, " &
                        " PercentOfReservation,Flag,OrgID,CreatedByClsID, " &
                        " CreatedByID,ModifiedByClsID,ModifiedByID, " &
                        " CreatedOn,ModifiedOn,Status,Remark " &
                        " FROM Record$Religion" & _
                        " WHERE(OrgId = " & plOrgID & ")"
            ' The list arguments are comma separated. For example, psStatus "1, 3" is rebuilt by
            ' GetSafeIdList as "1,3" and adds "AND Status IN (1,3)". Name and short name lists go
            ' through GetQuoteForIn instead.
            If psReliogionID <> "" Then lsSQL &= " AND  ReligionID IN (" & GetSafeIdList(psReliogionID) & ")"
            If psReligionName <> "" Then lsSQL &= " AND  ReligionName IN (" & GetQuoteForIn(psReligionName) & ")"
            If psShortName <> "" Then lsSQL &= " AND  ShortName IN (" & GetQuoteForIn(psShortName) & ")"
            If psParentID <> "" Then lsSQL &= " AND  ParentID IN (" & GetSafeIdList(psParentID) & ")"
            If psStatus <> "" Then lsSQL &= " AND  Status IN (" & GetSafeIdList(psStatus) & ")"
            If psReligionType <> "" Then lsSQL &= " AND  Flag IN (" & GetSafeIdList(psReligionType) & ")"

            ' With the defaults the query ends in "Order by ReligionName  Asc"; pbSortOrder False
            ' gives "DESC".
            lsSQL &= " Order by " & GetSafeSortColumn(psSortOn) & "  "
            lsSQL &= IIf(pbSortOrder, "Asc", "DESC")
            ' Only the first table of the returned DataSet is used.
            ldaReligion = GetData(lsSQL).Tables(0)
            Return ldaReligion
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    '*****************************************************************
    'Purpose : This function checks a comma separated list of numbers
    'Return  : The list rebuilt from its numbers
    '*****************************************************************
    Private Function GetSafeIdList(ByVal psIdList As String) As String
        ' Each item is parsed as a Long and written back in invariant form. " 07, -3" becomes
        ' "7,-3". An empty item (as in "1,,2"), a non-numeric item or a value outside the Long
        ' range throws, and that exception reaches the caller of GetReligion through its
        ' Err.Raise.
        Dim lsItems() As String = psIdList.Split(","c)
        For liIndex As Integer = 0 To lsItems.Length - 1
            lsItems(liIndex) = Long.Parse(lsItems(liIndex).Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", lsItems)
    End Function

    '*****************************************************************
    'Purpose : This function checks that the sort column is a plain column list
    'Return  : The sort column
    '*****************************************************************
    Private Function GetSafeSortColumn(ByVal psSortOn As String) As String
        ' Allows only letters, digits, underscore, dollar, square brackets, comma and space, one
        ' or more of them. "ReligionName, Status" and "[Flag] DESC" pass, while an empty string or
        ' text containing a semicolon or quote throws ArgumentException.
        If Not System.Text.RegularExpressions.Regex.IsMatch(psSortOn, "^[A-Za-z0-9_$\[\], ]+$") Then
            Throw New ArgumentException("Invalid sort column")
        End If
        Return psSortOn
    End Function

    '*****************************************************************
    'Purpose : This function get Religion
    'Return  : VRecordReligion
    'Date    : 3/6/09
    '*****************************************************************
    Public Function GetReligionById(ByVal plReligionID As Long) As VRecordReligion
        Dim llyReligion As VRecordReligion
        Try
            Dim lsSQL As String
            lsSQL = "SELECT ReligionID,CreatedOfficeID, ReligionName, " &
                        " ShortName,ParentId,ApplicableDate, " &
                        " PercentOfReservation,Flag,OrgID,CreatedByClsID, " &
                        " CreatedByID,ModifiedByClsID,ModifiedByID, " &
                        " CreatedOn,ModifiedOn,Status,Remark FROM Record$Religion" &
                        " WHERE(ReligionID = " & plReligionID & ")"
            ' The filter is the primary key, so at most one row is expected, and
            ' Initialise_Religion reads only the first row.
            Dim ldaReligion As DataTable = GetData(lsSQL).Tables(0)
            ' When no row matches, the function returns Nothing.
            If (ldaReligion.Rows.Count <> 0) Then
                ' A fresh instance is filled, so the current object's own properties are left
                ' unchanged.
                llyReligion = New VRecordReligion
                Initialise_Religion(llyReligion, ldaReligion)

            End If

            Return llyReligion
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try

    End Function

    '*****************************************************************
    'Purpose :This function  Initilise Religion 	
    'Return  : None
    'Date    : 3/6/09
    '*****************************************************************
    Private Sub Initialise_Religion(ByRef pyReligion As VRecordReligion, ByVal pdtReligion As Object)
        ' pdtReligion is typed as Object, so the Rows and Item calls are resolved at run time. A
        ' DBNull in any column fails its conversion, and the error is re-raised to
        ' GetReligionById.
        Try
            With pyReligion
                .CreatedOfficeID = pdtReligion.Rows(0).Item("CreatedOfficeID")
                .ReligionName = pdtReligion.Rows(0).Item("ReligionName")
                .ReligionShortName = pdtReligion.Rows(0).Item("ShortName")
                .ParentReligionID = pdtReligion.Rows(0).Item("ParentID")
                .ApplicableDate = pdtReligion.Rows(0).Item("ApplicableDate")
                .PercentOfReservation = pdtReligion.Rows(0).Item("PercentOfReservation")
                .ReligionType = pdtReligion.Rows(0).Item("Flag")
                .OrgID = pdtReligion.Rows(0).Item("OrgId")
                .CreatedByClsID = pdtReligion.Rows(0).Item("CreatedByClsID")
                .CreatedByID = pdtReligion.Rows(0).Item("CreatedByID")
                .CreatedOn = pdtReligion.Rows(0).Item("CreatedOn")
                .ModifiedOn = pdtReligion.Rows(0).Item("ModifiedOn")
                .ModifiedByClsID = pdtReligion.Rows(0).Item("ModifiedByClsID")
                .ModifiedByID = pdtReligion.Rows(0).Item("ModifiedByID")
                .Remark = pdtReligion.Rows(0).Item("Remark")
                .Status = pdtReligion.Rows(0).Item("Status")
                ' LeafID is assigned last, after all the tracked setters above have run. On a new
                ' instance whose LeafID is not yet above zero, loading therefore raises no Changed
                ' flags.
                .ReligionID = pdtReligion.Rows(0).Item("ReligionID")
                .LeafID = pdtReligion.Rows(0).Item("ReligionID")
            End With

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub

    '*****************************************************************
    'Purpose : This function Check Duplicate Religion
    'Return  : True if another Religion are exists with same name
    'Date    : 3/6/09
    '*****************************************************************
    Private Function DuplicateName(ByVal psReligionName As String) As Boolean
        Dim lsSQL As String

        Try

            ' Example: ReligionType 3 and name "X" match another Flag 3 row named "X". When
            ' ReligionID is above zero, that row itself is left out so an update does not clash
            ' with its own stored name.
            lsSQL = "SELECT ReligionID" & _
                    " FROM Record$Religion" & _
                    " WHERE " & _
                    " ReligionName = " & GetQuote(psReligionName, False) & _
                    " AND " & _
                    " Flag = " & ReligionType & " " & _
                    IIf(ReligionID > 0, "AND ReligionID <> " & ReligionID & " ", "")

            Dim liValue As Object
            liValue = GetValue(lsSQL)
            ' Any non-Nothing value from GetValue counts as a duplicate; the actual ID found is
            ' not used.
            If liValue IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function


    '*****************************************************************
    'Purpose : This function check that any property has been changed or not
    'Return  : True id anu property has been changed
    'Date    : 3/6/09
    '*****************************************************************
    Private Function PropertyChanged() As Boolean
        Try
            ' Any single raised flag is enough, and the flags are combined with Or, so every
            ' operand is evaluated.
            If (_mbReligionShortNameChanged = True) Or (_mbReligionNameChanged = True) Or (_mbReligionTypeChanged = True) Or (_mbParentReligionIDChanged = True) Or (_mbApplicableDateChanged = True) Or (_mbPercentOfReservationChanged = True) Or (_mbReligionTypeChanged = True) Or (_mbOrgIDChanged = True) Or (_mbStatusChanged = True) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        Finally
        End Try
    End Function

    '*****************************************************************
    'Purpose : This function delete religion
    'Return 
    'Date    : 3/6/09
    '*****************************************************************
    Public Sub DeleteReligion()
        Dim lbBeginTransaction As Boolean
        VErr = Nothing
        Try
            ' The reference checks run before BeginTransaction. When one throws, the catch rolls
            ' back with lbBeginTransaction still False and maps the message to a VErr code.
            IsRefferedWith("Person$Expert", "CasteId")
            IsRefferedWith("Person", "ReleigionId")
            'Begin Transaction
            lbBeginTransaction = BeginTransaction()
            ' History rows are removed first, then the religion row, then the base record, all in
            ' one transaction so a failure in any step undoes the others.
            DeleteReligionHistory()
            DeleteReligioin_Table()
            DeleteRecord()
            CommitTransaction(lbBeginTransaction)

        Catch ex As Exception
            Dim llErrorCode As Long
            Dim lsMessage As String
            RollBackTransaction(lbBeginTransaction)
            VErr = New VError
            ' IsRefferedWith throws "Reffered With Person" for both checked tables. Upper-casing
            ' it gives "REFFERED WITH PERSON", which both map to the one referenced error code,
            ' and every other failure becomes ERROR_UNKNOWN.
            Select Case ex.Message.ToUpper
                Case "REFFERED WITH PERSON"
                    llErrorCode = ERROR_REFERENCED_EITH_RELEGION_CASTE
                Case Else
                    llErrorCode = ERROR_UNKNOWN
            End Select
            lsMessage = GetErrorMessage(llErrorCode)
            VErr.SetErrorMsg(llErrorCode, lsMessage)
        Finally
        End Try
    End Sub

    '*****************************************************************
    'Purpose : This function delete Religion from table
    'Return 
    'Date    : 3/6/09
    '*****************************************************************
    Private Sub DeleteReligioin_Table()
        Dim lsSQL As String
        Try
            'hard delete
            lsSQL = "DELETE FROM Record$Religion " & _
                    " WHERE ReligionID = " & ReligionID & " "
            ' Removes the row outright. Its history rows have already been deleted by
            ' DeleteReligionHistory in the same transaction.
            DeleteData(lsSQL)
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    '*****************************************************************
    'Purpose : This function delete Religion from History table
    'Return 
    'Date    : 3/6/09
    '*****************************************************************
    Private Sub DeleteReligionHistory()
        Dim lsSQL As String
        Try
            'hard delete
            lsSQL = "DELETE FROM Record$ReligionHist " & _
                    " WHERE ReligionID = " & ReligionID & " "
            ' Removes every history version of this religion, not only the latest.
            DeleteData(lsSQL)
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    '*****************************************************************
    'Purposee: This function checks cast reffered in other table
    'Return 
    'Date    : 23/09/2010
    '*****************************************************************
    Private Sub IsRefferedWith(ByVal psCheckWithTable As String, ByVal psCheckWithColumn As String)
        ' The table and column names are joined in as given. LeafID, not ReligionID, is the value
        ' that is searched for.
        Dim lsSQL As New System.Text.StringBuilder
        Dim lsTable As String
        lsSQL.Append("SELECT ").Append(psCheckWithColumn).Append(" FROM ").Append(psCheckWithTable).Append(" WHERE ").Append(psCheckWithColumn).Append("=").Append(LeafID)

        Dim ldtCheck As DataTable = GetData(lsSQL.ToString).Tables(0)

        ' Any matching row counts as a reference. The row contents are not read.
        If ldtCheck.Rows.Count > 0 Then

            Select Case psCheckWithTable.ToUpper
                ' Both checked tables report the same name, so DeleteReligion needs only one
                ' message case to recognise a reference from either.
                Case "PERSON$EXPERT", "PERSON"
                    lsTable = "Person"
            End Select
            Throw New Exception("Reffered With " & lsTable)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' No resources are released here; the method only tells the garbage collector not to run a
    ''' finalizer for this object.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
