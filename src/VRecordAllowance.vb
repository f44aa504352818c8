Imports System.Text.RegularExpressions
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions

Public Class VRecordAllowance
    Inherits VRecord
    Implements IDisposable
    ''' <summary>
    ''' Fixed values passed to the base-class ClassID, SubClassID and TypeID properties by the
    ''' constructor, so every instance of this class carries the same classification.
    ''' </summary>
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDAllowance As Long = 26
    ''' <summary>
    ''' Accepts one or more comma-separated identifiers, each optionally followed by ASC or DESC,
    ''' with surrounding spaces allowed. For example "Amount DESC, AllowanceID" matches, while
    ''' "Amount-1" or an empty string does not. GetAllowance checks psSortOn against this before
    ''' splicing it into the ORDER BY clause.
    ''' </summary>
    Private Const CnstSortOnPattern As String = "^\s*[A-Za-z_][A-Za-z0-9_]*(\s+(ASC|DESC))?(\s*,\s*[A-Za-z_][A-Za-z0-9_]*(\s+(ASC|DESC))?)*\s*$"
    Public Enum STATUS_TYPE
        CREATE = 1
        UPDATE = 2
        DELETE = 3
    End Enum

    Private _miAllowanceID As Integer
    Private _miCreatedOfficeID As Integer
    Private _mbtCreatedByClsID As Byte
    Private _miCreatedByID As Integer
    Private _mbtModifiedByClsID As Byte
    Private _miModifiedByID As Integer
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    Private _mbtFlag As Byte
    Private _mdAmount As Double
    Private _mbtPayMode As Byte
    Private _mbtCityClass As Byte
    Private _msRemarks As String
    Private _mdtValidFromDate As Date
    Private _mdtValidTillDate As Date
    Private _miOrgID As Integer
    ''' <summary>
    ''' Cleared at the start of CreateAllowance, UpdateAllowance and DeleteAllowance, and filled
    ''' only when that call fails. Those methods swallow their exceptions, so callers must test this
    ''' for Nothing afterwards to learn whether the change was applied.
    ''' </summary>
    Public VErr As VError

    ''' <summary>
    ''' Sets the base-class classification IDs with SubTypeID fixed at 0. All allowance fields keep
    ''' their type defaults until the caller or Initialise_Allowance fills them.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDAllowance
        SubTypeID = 0

    End Sub
    Public Property AllowanceID() As Integer
        Get
            Return _miAllowanceID
        End Get
        Set(ByVal piValue As Integer)
            _miAllowanceID = piValue
        End Set
    End Property
    Public Property CreatedOfficeID() As Integer
        Get
            Return _miCreatedOfficeID
        End Get
        Set(ByVal piValue As Integer)
            _miCreatedOfficeID = piValue
        End Set
    End Property


    Public Property Amount() As Double
        Get
            Return _mdAmount
        End Get
        Set(ByVal Value As Double)
            _mdAmount = Value
        End Set
    End Property
    Public Property PayMode() As Byte
        Get
            Return _mbtPayMode
        End Get
        Set(ByVal Value As Byte)
            _mbtPayMode = Value
        End Set
    End Property
    Public Property CityClass() As Byte
        Get
            Return _mbtCityClass
        End Get
        Set(ByVal Value As Byte)
            _mbtCityClass = Value
        End Set
    End Property
    Public Property Remarks() As String
        Get
            Return _msRemarks
        End Get
        Set(ByVal Value As String)
            _msRemarks = Value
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
    Public Property ValidFromDate() As Date
        Get
            Return _mdtValidFromDate
        End Get
        Set(ByVal Value As Date)
            _mdtValidFromDate = Value
        End Set
    End Property
    Public Property ValidTillDate() As Date
        Get
            Return _mdtValidTillDate
        End Get
        Set(ByVal Value As Date)
            _mdtValidTillDate = Value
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
    Public Property Flag() As Byte
        Get
            Return _mbtFlag
        End Get
        Set(ByVal piValue As Byte)
            _mbtFlag = piValue
        End Set
    End Property
    ''' <summary>
    ''' Runs the base record insert and then the allowance row insert inside one transaction, so a
    ''' failure in either rolls both back. The flag returned by BeginTransaction is handed back to
    ''' CommitTransaction or RollBackTransaction. On failure nothing is rethrown: the error is
    ''' logged, then VErr gets a code chosen from the exception message.
    ''' </summary>
    Public Sub CreateAllowance()
        Dim lbTran As Boolean
        VErr = Nothing
        Try
            lbTran = BeginTransaction()
            CreateRecord()
            InsertAllowance()
            CommitTransaction(lbTran)
        Catch ex As Exception
            Dim llErrorCode As Long
            Dim lsErrorDescription As String
            Call ErrorLog(Today, "Allowance", "VRecordAllowance", "Create CreateRecord", ex.Message)
            RollBackTransaction(lbTran)
            VErr = New VError

            ' The message is compared exactly with each foreign-key constraint name. The Created
            ' and Modified variants of the user and location constraints map to the same code. Any
            ' other text, including a longer database message that merely contains one of these
            ' names, falls to ERROR_UNKNOWN.
            Select Case ex.Message
                Case "FK_Record$Allowance_Organisation"
                    llErrorCode = ERROR_NO_SUCH_ORGANISATION
                    lsErrorDescription = GetErrorMessage(llErrorCode)
                Case "FK_Record$Allowance_OrgPerson__Info_Created"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsErrorDescription = GetErrorMessage(llErrorCode)
                Case "FK_Record$Allowance_OrgPerson__Info_Modified"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsErrorDescription = GetErrorMessage(llErrorCode)
                Case "FK_Record$Allowance_Record$Location_Created"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorDescription = GetErrorMessage(llErrorCode)
                Case "FK_Record$Allowance_Record$Location_Modified"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorDescription = GetErrorMessage(llErrorCode)
                Case Else
                    llErrorCode = ERROR_UNKNOWN
                    lsErrorDescription = GetErrorMessage(llErrorCode)
            End Select
            VErr.SetErrorMsg(llErrorCode, lsErrorDescription)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Builds a single INSERT from the current property values. Numbers are concatenated directly,
    ''' while text and dates go through GetQuote. Any failure is re-raised to CreateAllowance, which
    ''' rolls back.
    ''' </summary>
    Private Sub InsertAllowance()
        Dim lsSQL As String
        Try
            ' The AllowanceID column is filled from LeafID, not from the AllowanceID property.
            ' LeafID must therefore hold the intended key when this runs; CreateAllowance calls
            ' CreateRecord immediately before.
            lsSQL = " INSERT INTO Record$Allowance(" &
            "AllowanceID," &
            "CreatedOfficeID, " &
            "Amount, " &
            "PayMode," &
            "CityClass," &
            "Remarks," &
            "ValidFromDate, " &
            "ValidTillDate," &
            "CreatedByClsID, " &
            "CreatedByID, " &
            "ModifiedByClsID," &
            "ModifiedByID, " &
            " CreatedOn," &
            "ModifiedOn," &
            "Flag," &
            "OrgId" &
            ") VALUES ( " &
            Me.LeafID & " , " &
            Me.CreatedOfficeID & ", " &
            Me.Amount & "," &
            Me.PayMode & "," &
            Me.CityClass & ", " &
            GetQuote(Me.Remarks, False) & ", " &
            GetQuote(Me.ValidFromDate, False) & "," &
            GetQuote(Me.ValidTillDate, False) & ", " &
            Me.CreatedByClsID & " , " &
            Me.CreatedByID & " , " &
            Me.ModifiedByClsID & " , " &
            Me.ModifiedByID & " , " &
            GetQuote(Me.CreatedOn, False) & " , " &
            GetQuote(Me.ModifiedOn, False) & " , " &
            Me.Flag & "," & Me.OrgID & " )"

            Call AddData(lsSQL, "Record$Allowance", "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Mirrors CreateAllowance but updates the allowance row first and the base record second,
    ''' within one transaction. Failures are rolled back and reported only through VErr, using the
    ''' same constraint-name mapping.
    ''' </summary>
    Public Sub UpdateAllowance()
        Dim lbTran As Boolean
        VErr = Nothing
        Try
            lbTran = BeginTransaction()
            UpdateAllowance_Table()
            UpdaeRecord()
            CommitTransaction(lbTran)
        Catch ex As Exception
            Dim llErrorCode As Long
            Dim lsErrorDescription As String
            Call ErrorLog(Today, "Religion", "VRecordReligion", "Create CreateRecord", ex.Message)
            RollBackTransaction(lbTran)
            VErr = New VError

            Select Case ex.Message
                Case "FK_Record$Allowance_Organisation"
                    llErrorCode = ERROR_NO_SUCH_ORGANISATION
                    lsErrorDescription = GetErrorMessage(llErrorCode)
                Case "FK_Record$Allowance_OrgPerson__Info_Created"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsErrorDescription = GetErrorMessage(llErrorCode)
                Case "FK_Record$Allowance_OrgPerson__Info_Modified"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsErrorDescription = GetErrorMessage(llErrorCode)
                Case "FK_Record$Allowance_Record$Location_Created"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorDescription = GetErrorMessage(llErrorCode)
                Case "FK_Record$Allowance_Record$Location_Modified"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorDescription = GetErrorMessage(llErrorCode)
                Case Else
                    llErrorCode = ERROR_UNKNOWN
                    lsErrorDescription = GetErrorMessage(llErrorCode)
            End Select
            VErr.SetErrorMsg(llErrorCode, lsErrorDescription)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' The WHERE clause keys on the AllowanceID property, so it must be set, for example by
    ''' GetAllowanceByID, before the update. If no row has that ID, nothing changes.
    ''' CreatedOfficeID, the CreatedBy fields and CreatedOn are not written, so they keep the values
    ''' stored at insert.
    ''' </summary>
    Private Sub UpdateAllowance_Table()

        Dim lsSQL As String
        Try
            lsSQL = "UPDATE Record$Allowance" _
            & " SET" _
            & " Amount = " & Amount _
            & ",  PayMode = " & PayMode _
            & ",  CityClass = " & CityClass _
            & ",  Remarks= " & GetQuote(Remarks, False) _
            & " ,  ValidFromDate = " & GetQuote(ValidFromDate, False) _
            & ", ValidTillDate = " & GetQuote(ValidTillDate, False) _
            & ",  OrgID = " & OrgID _
            & ", ModifiedByClsID = " & ModifiedByClsID _
            & ", ModifiedByID= " & ModifiedByID _
            & ", ModifiedOn= " & GetQuote(ModifiedOn, False) _
            & ", Flag = " & Me.Flag _
            & " WHERE AllowanceID= " & AllowanceID & " "

            UpdateData(lsSQL, "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Creates a fresh instance rather than filling the current one, and returns Nothing when no
    ''' row has the given ID. Query failures are re-raised instead of being reported through VErr.
    ''' </summary>
    Public Function GetAllowanceByID(ByVal piAllowanceID As Integer) As VRecordAllowance
        Dim lsSQL As String
        Dim ldttAllowance As DataTable
        Dim loAllowance As VRecordAllowance
        Try
            lsSQL = " SELECT " &
            " AllowanceID," &
            "CreatedOfficeID, " &
            "Amount, " &
            "PayMode," &
            "CityClass," &
            "Remarks," &
            "ValidFromDate, " &
            "ValidTillDate," &
            "CreatedByClsID, " &
            "CreatedByID, " &
            "ModifiedByClsID," &
            "ModifiedByID, " &
            " CreatedOn," &
            "ModifiedOn," &
            "Flag," &
            "OrgId" &
            " FROM Record$Allowance WHERE(AllowanceID = " & piAllowanceID & ")"
            ' Only the first table of the returned data set is read.
            ldttAllowance = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
            If ldttAllowance.Rows.Count = 0 Then
            Else
                loAllowance = New VRecordAllowance
                Initialise_Allowance(loAllowance, ldttAllowance)
            End If
            Return loAllowance

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of the table into the target object; any further rows are ignored. The
    ''' table parameter is typed Object, so each column access is late-bound and a missing column
    ''' name fails only at run time.
    ''' </summary>
    Private Sub Initialise_Allowance(ByRef pyAllowance As VRecordAllowance, ByVal pdtAllowance As Object)
        Try
            With pyAllowance
                .CreatedOfficeID = pdtAllowance.Rows(0).Item("CreatedOfficeID")
                .Amount = pdtAllowance.Rows(0).Item("Amount")
                .PayMode = pdtAllowance.Rows(0).Item("PayMode")
                .CityClass = pdtAllowance.Rows(0).Item("CityClass")
                .Remarks = pdtAllowance.Rows(0).Item("Remarks")
                .ValidFromDate = pdtAllowance.Rows(0).Item("ValidFromDate")
                .ValidTillDate = pdtAllowance.Rows(0).Item("ValidTillDate")


                .CreatedByClsID = pdtAllowance.Rows(0).Item("CreatedByClsID")
                .CreatedByID = pdtAllowance.Rows(0).Item("CreatedByID")
                .CreatedOn = pdtAllowance.Rows(0).Item("CreatedOn")
                .ModifiedOn = pdtAllowance.Rows(0).Item("ModifiedOn")
                .ModifiedByClsID = pdtAllowance.Rows(0).Item("ModifiedByClsID")
                .ModifiedByID = pdtAllowance.Rows(0).Item("ModifiedByID")
                .Flag = pdtAllowance.Rows(0).Item("Flag")
                .OrgID = pdtAllowance.Rows(0).Item("OrgId")
                ' AllowanceID and LeafID are both loaded from the same column. This keeps a loaded
                ' object in step with InsertAllowance, which writes LeafID into that column, and
                ' with UpdateAllowance_Table and DeleteAllowance_Table, which key on AllowanceID.
                .AllowanceID = pdtAllowance.Rows(0).Item("AllowanceID")
                .LeafID = pdtAllowance.Rows(0).Item("AllowanceID")

            End With

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Removes the allowance row before the base record, the reverse of the creation order, inside
    ''' one transaction. Unlike create and update, this path does not call ErrorLog, and every
    ''' failure maps to ERROR_UNKNOWN.
    ''' </summary>
    Public Sub DeleteAllowance()
        Dim lbTran As Boolean
        VErr = Nothing
        Try
            lbTran = BeginTransaction()
            DeleteAllowance_Table()
            DeleteRecord()

            CommitTransaction(lbTran)
        Catch ex As Exception
            Dim llErrorCode As Long
            Dim lsErrorDescription As String
            RollBackTransaction(lbTran)
            VErr = New VError

            Select Case ex.Message
                Case Else
                    llErrorCode = ERROR_UNKNOWN
                    lsErrorDescription = GetErrorMessage(llErrorCode)
            End Select
            VErr.SetErrorMsg(llErrorCode, lsErrorDescription)

        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Deletes by the AllowanceID property; an ID with no matching row deletes nothing and raises
    ''' no error.
    ''' </summary>
    Private Sub DeleteAllowance_Table()
        Dim lsSQL As String
        Try
            lsSQL = "DELETE FROM Record$Allowance " _
                & " WHERE AllowanceID  = " & AllowanceID & " "
            DeleteData(lsSQL, "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Returns the allowances of one organisation as a DataTable. Each optional filter is applied
    ''' only when its string is non-empty, and the filters are joined with AND. The ID, pay-mode,
    ''' city-class and flag lists accept comma-separated numbers such as "1,3". Errors, including a
    ''' rejected sort column, are re-raised rather than reported through VErr.
    ''' </summary>
    Public Function GetAllowance(ByVal piOrgID As Long, _
     Optional ByVal psAllowanceID As String = "", _
     Optional ByVal psPayMode As String = "", _
    Optional ByVal psCityClass As String = "", _
    Optional ByVal psValidFromDate As String = "", _
    Optional ByVal psValidTillDate As String = "", _
    Optional ByVal psFlag As String = "", _
    Optional ByVal psSortOn As String = "AllowanceID", _
    Optional ByVal pbSortOrder As Boolean = True) As DataTable

        Dim lsSQL As String
        Dim ldttAllowance As DataTable
        Try
            lsSQL = " SELECT" &
           " AllowanceID," &
           "CreatedOfficeID, " &
           "Amount, " &
           "PayMode," &
           "CityClass," &
           "Remarks," &
           "ValidFromDate, " &
           "ValidTillDate," &
           "CreatedByClsID, " &
           "CreatedByID, " &
           "ModifiedByClsID," &
           "ModifiedByID, " &
           " CreatedOn," &
           "ModifiedOn," &
           "Flag," &
           "OrgId" &
           " FROM Record$Allowance WHERE(OrgId = " & piOrgID & ")"
            ' Every list filter passes through GetNumberList, so a list containing a non-numeric
            ' item throws before any query runs.
            If psAllowanceID <> "" Then
                lsSQL = lsSQL & " AND  AllowanceID IN (" & GetNumberList(psAllowanceID) & ")"
            End If
            If psPayMode <> "" Then
                lsSQL = lsSQL & " AND  PayMode IN (" & GetNumberList(psPayMode) & ")"
            End If
            If psCityClass <> "" Then
                lsSQL = lsSQL & " AND  CityClass IN (" & GetNumberList(psCityClass) & ")"
            End If
            ' Gives an inclusive lower bound on ValidFromDate and, together with the next filter,
            ' an inclusive upper bound on ValidTillDate. The lower bound is quoted with
            ' GetQuoteForIn and the upper bound with GetQuote.
            If psValidFromDate <> "" Then
                lsSQL = lsSQL & " AND  ValidFromDate >= (" & GetQuoteForIn(psValidFromDate) & ")"
            End If
            If psValidTillDate <> "" Then
                lsSQL = lsSQL & " AND  ValidTillDate <= (" & GetQuote(psValidTillDate, False) & ")"
            End If
            If psFlag <> "" Then
                lsSQL = lsSQL & " AND  Flag IN (" & GetNumberList(psFlag) & ")"
            End If
            ' Validation happens after the filters are built but before the query runs. For
            ' example, "Amount DESC" passes, while a value with brackets, dots or semicolons
            ' throws ArgumentException.
            If Not Regex.IsMatch(psSortOn, CnstSortOnPattern, RegexOptions.IgnoreCase) Then
                Throw New ArgumentException("Invalid sort column.", "psSortOn")
            End If
            lsSQL = lsSQL & " Order by " & psSortOn & "  "
            ' The direction from pbSortOrder is appended after the whole psSortOn text, so it
            ' applies to the last listed column. For example, "Amount" with True gives "Order by
            ' Amount  Asc".
            lsSQL = lsSQL & IIf(pbSortOrder = True, "Asc", "DESC")

            ldttAllowance = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)

            Return ldttAllowance
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Splits on commas, strips spaces and single quotes from each item, parses it as a Long and
    ''' rejoins the items. For example, " 1, '2',3" becomes "1,2,3". An empty item, as in "1,,2", or
    ''' a value outside the Long range makes Long.Parse throw.
    ''' </summary>
    Private Shared Function GetNumberList(ByVal psList As String) As String
        Dim lsItems() As String = psList.Split(","c)
        For liIndex As Integer = 0 To lsItems.Length - 1
            lsItems(liIndex) = Long.Parse(lsItems(liIndex).Trim().Trim("'"c)).ToString()
        Next
        Return String.Join(",", lsItems)
    End Function

    ''' <summary>
    ''' Releases nothing; it only suppresses finalization, so calling it has no effect on the
    ''' object's state.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
End Class
