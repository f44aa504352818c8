' Stores and retrieves pay commission records in the Record$PayCommission table, alongside a base
' VRecord entry handled by the inherited record methods. The create, update and delete methods
' each run the base record call and the table statement inside one transaction. On failure they
' roll back and report through the public VErr field instead of throwing. GetPayCommissionByID and
' GetPayCommssion re-raise errors to the caller. The insert and the Scale reference check key on
' LeafID, while the update and delete statements key on PayCommissionID, so an instance loaded by
' GetPayCommissionByID has both set to the same value.
Option Explicit On

Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions
Imports System.Text
Public Class VRecordPayCommission : Inherits VRecord : Implements IDisposable

    ''' <summary>
    ''' The constructor copies these three values into the inherited ClassID, SubClassID and TypeID,
    ''' so every instance carries the same three, including those built by GetPayCommissionByID.
    ''' </summary>
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDPayCommission As Long = 18

    Public Enum STATUS_TYPE
        CREATE = 1
        UPDATE = 2
        DELETE = 3
    End Enum

#Region "variable declartion"
    ''' <summary>
    ''' Each backing field maps to one column of Record$PayCommission; Initialise_PayCommssion reads
    ''' them back from a row, and the insert and update statements write them.
    ''' </summary>
    Private _miPayCommissionID As Integer
    Private _msPayCommissionName As String
    Private _mdtEffectiveDate As Date
    Private _mdtTillDate As Date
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
    ''' Nothing after a successful create, update or delete; after a failed one it holds a VError
    ''' carrying the mapped error number and the text from GetErrorMessage.
    ''' </summary>
    Public VErr As VError

#End Region
    ''' <summary>
    ''' SubTypeID is fixed at 0, so no subtype is distinguished for this record type.
    ''' </summary>
    Public Sub New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDPayCommission
        SubTypeID = 0

    End Sub

#Region "property"
    ''' <summary>
    ''' The update and delete statements use this value in their WHERE clauses. The insert never
    ''' reads it and writes LeafID into the PayCommissionID column instead.
    ''' </summary>
    Public Property PayCommissionID() As Integer
        Get
            Return _miPayCommissionID
        End Get
        Set(ByVal Value As Integer)
            _miPayCommissionID = Value
        End Set
    End Property

    Public Property CreatedOfficeID() As Integer
        Get
            Return _miCreatedOfficeID
        End Get
        Set(ByVal Value As Integer)
            _miCreatedOfficeID = Value
        End Set
    End Property

    Public Property PayCommissionName() As String
        Get
            Return _msPayCommissionName
        End Get
        Set(ByVal Value As String)
            _msPayCommissionName = Value
        End Set
    End Property

    Public Property EffectiveDate() As Date
        Get
            Return _mdtEffectiveDate
        End Get
        Set(ByVal Value As Date)
            _mdtEffectiveDate = Value
        End Set
    End Property

    Public Property TillDate() As Date
        Get
            Return _mdtTillDate
        End Get
        Set(ByVal Value As Date)
            _mdtTillDate = Value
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

#End Region
#Region "Insert"

    ''' <summary>
    ''' Runs CreateRecord before InsertPayCommission, and both run inside the transaction opened
    ''' here. A failure in either one rolls back the whole pair.
    ''' </summary>
    Public Sub CreatePayCommission()
        Dim llErrorNo As Long
        Dim lsErrorMessage As String
        Dim lbFlag As Boolean
        VErr = Nothing
        Try
            ' The flag returned here is passed unchanged to both CommitTransaction and
            ' RollBackTransaction, so each call acts on the same transaction.
            lbFlag = BeginTransaction()
            CreateRecord()
            InsertPayCommission()
            CommitTransaction(lbFlag)
        Catch ex As Exception
            ' The raw exception message is logged before it is mapped, so the log keeps the
            ' original text even when VErr only says ERROR_UNKNOWN.
            ErrorLog(Today(), "PayCommission", "VRecordPaycommission", "Create PayCommission", ex.Message)
            RollBackTransaction(lbFlag)
            VErr = New VError
            ' The whole message is compared with each foreign key name, so it must equal the name
            ' exactly. A message that only contains a constraint name falls through to
            ' ERROR_UNKNOWN.
            Select Case ex.Message
                Case "FK_Record$PayCommission_Organisation"
                    llErrorNo = ERROR_NO_SUCH_ORGANISATION
                    lsErrorMessage = GetErrorMessage(llErrorNo)
                Case "FK_Record$PayCommission_OrgPerson__Info_Created"
                    llErrorNo = ERROR_NO_SUCH_USER
                    lsErrorMessage = GetErrorMessage(llErrorNo)
                Case "FK_Record$PayCommission_OrgPerson__Info_Modified"
                    llErrorNo = ERROR_NO_SUCH_USER
                    lsErrorMessage = GetErrorMessage(llErrorNo)
                Case "FK_Record$PayCommission_Record$Location_Created"
                    llErrorNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorMessage = GetErrorMessage(llErrorNo)
                Case "FK_Record$PayCommission_Record$Location_Modified"
                    llErrorNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorMessage = GetErrorMessage(llErrorNo)
                Case Else
                    llErrorNo = ERROR_UNKNOWN
                    lsErrorMessage = GetErrorMessage(llErrorNo)
            End Select
            ' VErr is cleared at the start of each call and assigned only on failure. Callers must
            ' check it, because no exception reaches them.
            VErr.SetErrorMsg(llErrorNo, lsErrorMessage)

        End Try
    End Sub


    ''' <summary>
    ''' Numeric properties are concatenated as they are, while the name and all four dates go
    ''' through GetQuote. For example, LeafID 12 and OrgID 3 put 12 first and 3 last in the VALUES
    ''' list.
    ''' </summary>
    Private Sub InsertPayCommission()

        Dim lsSQL As String
        Try

            lsSQL = " INSERT INTO Record$PayCommission" & _
            "(PayCommissionID,CreatedOfficeID, PayCommissionName, EffectiveDate,TillDate, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID, " & _
            " CreatedOn,ModifiedOn,Status,OrgId) VALUES ( " & _
         LeafID & " , " & CreatedOfficeID & ", " & _
          GetQuote(PayCommissionName, False) & "," & _
          GetQuote(EffectiveDate, False) & " ," & _
          GetQuote(TillDate, False) & "," & _
          CreatedByClsID & " ," & _
          CreatedByID & " , " & _
          ModifiedByClsID & " , " & _
          ModifiedByID & " , " & _
          GetQuote(CreatedOn, False) & " , " & _
          GetQuote(ModifiedOn, False) & " , " & _
          Status & "," & _
          OrgID & " )"

            AddData(lsSQL, "Record$PayCommission", "DataSource")

        Catch ex As Exception
            ' Re-raising passes the failure up to CreatePayCommission's Catch, which does the
            ' rollback and the VErr mapping.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

#End Region
#Region "update"

    ''' <summary>
    ''' Uses the same transaction and error mapping as create, but updates the table row before the
    ''' base record.
    ''' </summary>
    Public Sub UpdatePayCommission()
        Dim llErrorNo As Long
        Dim lsErrorMessage As String
        Dim lbFlag As Boolean
        VErr = Nothing
        Try

            lbFlag = BeginTransaction()
            ' This runs first, so a constraint failure in the UPDATE stops the method before
            ' UpdaeRecord is reached. The rollback then undoes the whole call.
            UpdatePayCommission_Table()
            UpdaeRecord()
            CommitTransaction(lbFlag)
        Catch ex As Exception
            ErrorLog(Today(), "PayCommission", "VRecordPayCommission", "Create PayCommission", ex.Message)
            RollBackTransaction(lbFlag)
            VErr = New VError
            Select Case ex.Message
                Case "FK_Record$PayCommission_Organisation"
                    llErrorNo = ERROR_NO_SUCH_ORGANISATION
                    lsErrorMessage = GetErrorMessage(llErrorNo)
                Case "FK_Record$PayCommission_OrgPerson__Info_Created"
                    llErrorNo = ERROR_NO_SUCH_USER
                    lsErrorMessage = GetErrorMessage(llErrorNo)
                Case "FK_Record$PayCommission_OrgPerson__Info_Modified"
                    llErrorNo = ERROR_NO_SUCH_USER
                    lsErrorMessage = GetErrorMessage(llErrorNo)
                Case "FK_Record$PayCommission_Record$Location_Created"
                    llErrorNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorMessage = GetErrorMessage(llErrorNo)
                Case "FK_Record$PayCommission_Record$Location_Modified"
                    llErrorNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorMessage = GetErrorMessage(llErrorNo)
                Case Else
                    llErrorNo = ERROR_UNKNOWN
                    lsErrorMessage = GetErrorMessage(llErrorNo)
            End Select
            VErr.SetErrorMsg(llErrorNo, lsErrorMessage)

        End Try


    End Sub
    Private Sub UpdatePayCommission_Table()
        Dim lsSQL As String
        Try
            ' The SET list leaves out CreatedOfficeID, CreatedByClsID, CreatedByID and CreatedOn,
            ' so those columns keep their inserted values no matter what the properties hold.
            lsSQL = "UPDATE Record$PayCommission SET " & _
                  "PayCommissionName = " & GetQuote(PayCommissionName, False) & ", " & _
                  " EffectiveDate = " & GetQuote(EffectiveDate, False) & ", " & _
                  " TillDate= " & GetQuote(TillDate, False) & ", " & _
                  " OrgID = " & OrgID & ", " & _
                  "ModifiedByClsID = " & ModifiedByClsID & ", " & _
                  "ModifiedByID= " & ModifiedByID & ", " & _
                  "ModifiedOn= " & GetQuote(ModifiedOn, False) & ", " & _
                  "Status = " & Status & " " & _
                  "WHERE PayCommissionID= " & PayCommissionID & " "

            UpdateData(lsSQL, "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Builds and returns a new instance rather than filling Me. The caller must use the returned
    ''' object, whose LeafID and PayCommissionID are then both set from the row.
    ''' </summary>
    Public Function GetPayCommissionByID(ByVal piPayCommissionID As Integer) As VRecordPayCommission

        Dim lsSQL As String
        Dim ldt As DataTable
        Dim lPayCommission As VRecordPayCommission

        Try
            lsSQL = "SELECT PayCommissionID,CreatedOfficeID, PayCommissionName, EffectiveDate,TillDate, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,OrgId FROM Record$PayCommission " & _
            " WHERE(PayCommissionID = " & piPayCommissionID & ")"
            ldt = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)

            ' An unknown ID yields Nothing rather than an error, so callers must test the result
            ' before using it.
            If ldt.Rows.Count = 0 Then
                GetPayCommissionByID = Nothing
                Exit Function
            End If
            lPayCommission = New VRecordPayCommission
            Initialise_PayCommssion(lPayCommission, ldt)

            GetPayCommissionByID = lPayCommission

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        End Try

    End Function

#Region "Initialise"
    ''' <summary>
    ''' Copies only the first row. LeafID and PayCommissionID both come from the same column, and
    ''' the delete path relies on both.
    ''' </summary>
    Private Sub Initialise_PayCommssion(ByRef pyPayCommission As VRecordPayCommission, ByVal pdtPayCommission As Object)
        Try
            With pyPayCommission
                ' Each Item is an Object that is converted on assignment. A NULL column arrives as
                ' DBNull, which cannot convert to these property types, so the assignment fails
                ' and the Catch below re-raises the error.
                .CreatedOfficeID = pdtPayCommission.Rows(0).Item("CreatedOfficeID")
                .PayCommissionName = pdtPayCommission.Rows(0).Item("PayCommissionName")
                .EffectiveDate = pdtPayCommission.Rows(0).Item("EffectiveDate")
                .TillDate = pdtPayCommission.Rows(0).Item("TillDate")
                .CreatedByClsID = pdtPayCommission.Rows(0).Item("CreatedByClsID")
                .CreatedByID = pdtPayCommission.Rows(0).Item("CreatedByID")
                .CreatedOn = pdtPayCommission.Rows(0).Item("CreatedOn")
                .ModifiedOn = pdtPayCommission.Rows(0).Item("ModifiedOn")
                .ModifiedByClsID = pdtPayCommission.Rows(0).Item("ModifiedByClsID")
                .ModifiedByID = pdtPayCommission.Rows(0).Item("ModifiedByID")
                .Status = pdtPayCommission.Rows(0).Item("Status")
                .OrgID = pdtPayCommission.Rows(0).Item("OrgId")
                .PayCommissionID = pdtPayCommission.Rows(0).Item("PayCommissionID")
                .LeafID = pdtPayCommission.Rows(0).Item("PayCommissionID")
            End With
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try

    End Sub

#End Region
#Region "Delete"
    ''' <summary>
    ''' Order matters: the Scale reference check runs first, then the table row is deleted, then the
    ''' base record, all in one transaction. Unlike create and update, failures here are not written
    ''' with ErrorLog.
    ''' </summary>
    Public Sub DeletePayCommission()
        Dim lbFlag As Boolean
        Dim llErrorNo As Long
        Dim lsErrorMessage As String

        VErr = Nothing
        Try
            lbFlag = BeginTransaction()
            ' A matching Scale row makes this throw the message "Reffered With Scale", which the
            ' Catch below maps to its own error number.
            IsRefferedWith("Record$Scale", "PayCommissionID")
            DeletePayCommission_Table()


            DeleteRecord()
            CommitTransaction(lbFlag)
        Catch ex As Exception
            RollBackTransaction(lbFlag)
            VErr = New VError
            ' Two cases lead to different codes. ERROR_REFFERED_WITH_SCALE comes from the
            ' pre-check finding a row, and ERROR_REFERENCE_WITH_SCALE comes from the database
            ' rejecting the delete through its foreign key.
            Select Case ex.Message
                Case "FK_Record$Scale_Record$PayCommission"
                    llErrorNo = ERROR_REFERENCE_WITH_SCALE 'Me is refered by Scale
                Case "Reffered With Scale"
                    llErrorNo = ERROR_REFFERED_WITH_SCALE  'Scale reffered While deleting
                Case Else
                    llErrorNo = ERROR_UNKNOWN
            End Select
            ' The message is looked up once after the Select, so every branch, including
            ' ERROR_UNKNOWN, gets its text here.
            lsErrorMessage = GetErrorMessage(llErrorNo)
            VErr.SetErrorMsg(llErrorNo, lsErrorMessage)
        End Try

    End Sub
    ''' <summary>
    ''' Deletes by the PayCommissionID property, while the reference check before it uses LeafID.
    ''' Both must identify the same row for the check to guard this delete.
    ''' </summary>
    Private Sub DeletePayCommission_Table()
        Dim lsSql As String
        Try
            lsSql = "DELETE FROM Record$PayCommission " & _
                       "WHERE PayCommissionID = " & PayCommissionID & " "
            DeleteData(lsSql, "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        End Try
    End Sub

    ''' <summary>
    ''' Counts rows in another table whose column equals LeafID. For ("Record$Scale",
    ''' "PayCommissionID") with LeafID 42, it runs SELECT PayCommissionID FROM Record$Scale WHERE
    ''' PayCommissionID=42 and throws if any row comes back.
    ''' </summary>
    Private Sub IsRefferedWith(ByVal psCheckWithTable As String, ByVal psCheckWithColumn As String)
        Dim lsCheckWithName As String
        Dim lcoStringBuilder As New StringBuilder
        Dim ldtbTable As DataTable
        With lcoStringBuilder
            .Append("SELECT ").Append(psCheckWithColumn)
            .Append(" FROM ").Append(psCheckWithTable)
            .Append(" WHERE ").Append(psCheckWithColumn).Append("=").Append(LeafID)
        End With
        ldtbTable = GetData(lcoStringBuilder.ToString, "", Nothing, "DataSource").Tables(0)
        If ldtbTable.Rows.Count > 0 Then
            ' The table name is upper-cased before matching, so "record$scale" and "Record$Scale"
            ' both yield the name Scale in the thrown message.
            Select Case psCheckWithTable.ToUpper
                Case "RECORD$SCALE"
                    lsCheckWithName = "Scale"
            End Select
            Throw New Exception("Reffered With " & lsCheckWithName)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Always filters on OrgId, then adds one AND clause for each optional argument that is not
    ''' empty. For example, piOrgID 5 and psStatus "1,2" with the defaults give WHERE(OrgId = 5) AND
    ''' Status IN (1,2) Order by PayCommissionName Asc.
    ''' </summary>
    Public Function GetPayCommssion(ByVal piOrgID As Long, _
                            Optional ByVal psPayCommissionID As String = "", _
                            Optional ByVal psPayCommissionName As String = "", _
                            Optional ByVal psEffectiveDate As String = "", _
                            Optional ByVal psTillDate As String = "", _
                            Optional ByVal psStatus As String = "", _
                            Optional ByVal psSortOn As String = "PayCommissionName", _
                            Optional ByVal pbSortOrder As Boolean = True) As DataTable


        Dim lsSQL As String
        Dim ldtTable As DataTable

        Try
            lsSQL = "SELECT PayCommissionID,CreatedOfficeID, PayCommissionName, EffectiveDate,TillDate, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,OrgId FROM Record$PayCommission " & _
           " WHERE(OrgId = " & piOrgID & ")"

            If psPayCommissionID <> "" Then
                ' A comma-separated list of numbers such as "3,7" becomes PayCommissionID IN
                ' (3,7). A rejected value throws ArgumentException, which the Catch below
                ' re-raises like any other failure.
                If Not IsSafeSqlList(psPayCommissionID, False) Then Throw New ArgumentException("psPayCommissionID")
                lsSQL = lsSQL & " AND  PayCommissionID IN (" & psPayCommissionID & ")"
            End If
            If psPayCommissionName <> "" Then
                ' Name values are passed through GetQuoteForIn rather than the character check,
                ' because names may contain letters and other text that IsSafeSqlList would
                ' reject.
                lsSQL = lsSQL & " AND  PayCommissionName IN (" & GetQuoteForIn(psPayCommissionName) & ")"
            End If
            If psEffectiveDate <> "" Then
                ' Both date filters use >=. That keeps rows whose EffectiveDate, or TillDate,
                ' falls on or after the given date. Neither filter is an upper bound.
                lsSQL = lsSQL & " AND  EffectiveDate >= (" & GetQuote(psEffectiveDate, False) & ")"
            End If
            If psTillDate <> "" Then
                lsSQL = lsSQL & " AND  TillDate >= (" & GetQuote(psTillDate, False) & ")"
            End If
            If psStatus <> "" Then
                If Not IsSafeSqlList(psStatus, False) Then Throw New ArgumentException("psStatus")
                lsSQL = lsSQL & " AND  Status IN (" & psStatus & ")"
            End If

            ' The sort text is checked in column-name mode, so "PayCommissionName,EffectiveDate"
            ' passes. "PayCommissionName DESC" fails because of the space; the direction must come
            ' through pbSortOrder instead.
            If Not IsSafeSqlList(psSortOn, True) Then Throw New ArgumentException("psSortOn")
            lsSQL = lsSQL & " Order by " & psSortOn & "  "
            ' True, which is the default, appends Asc; False appends DESC.
            lsSQL = lsSQL & IIf(pbSortOrder = True, "Asc", "DESC")

            ldtTable = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
            Return ldtTable
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        End Try

        Return ldtTable

    End Function

    ''' <summary>
    ''' Accepts digits and commas in both modes. Column mode also allows letters, underscores and
    ''' dots, and value mode also allows spaces and hyphens. Any other character returns False at
    ''' once. For example, "1, 2" passes value mode, but "1;2" fails in both modes.
    ''' </summary>
    Private Function IsSafeSqlList(ByVal psValue As String, ByVal pbColumnNames As Boolean) As Boolean
        ' Nothing and an empty string both return True: the first at this check, the second
        ' because the loop has no characters to test.
        If psValue Is Nothing Then Return True
        For Each lcChar As Char In psValue
            If Char.IsDigit(lcChar) OrElse lcChar = ","c Then Continue For
            If pbColumnNames AndAlso (Char.IsLetter(lcChar) OrElse lcChar = "_"c OrElse lcChar = "."c) Then Continue For
            If Not pbColumnNames AndAlso (lcChar = " "c OrElse lcChar = "-"c) Then Continue For
            Return False
        Next
        Return True
    End Function

#Region "IDisposable Members"

    ''' <summary>
    ''' Releases nothing itself and only suppresses finalization of this instance.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
