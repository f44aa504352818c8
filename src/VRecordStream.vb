' Maps one row of the Record$Stream table onto an object that extends VRecord, and writes, reads,
' lists and deletes such rows with SQL text built in place. Create, update and delete each clear
' VErr, open a transaction, run a record step (CreateRecord, UpdaeRecord or DeleteRecord) together
' with the matching table statement, then commit. On an exception they roll back and turn the
' exception message into an error code stored in VErr for the caller to inspect. The private
' helpers they call raise any failure again so that it reaches that catch. GetStreamByID and
' GetStream only read, raising failures to the caller, and GetStream checks its numeric lists and
' sort column against patterns first.
Option Strict Off
Option Explicit On

Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports System

Public Class VRecordStream
	Inherits VRecord
	Implements IDisposable
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDStream As Long = 23
    Public Enum STATUS_TYPE
		CREATE = 1
		UPDATE = 2
		DELETE = 3
	End Enum
    '----Variables to hold values corresponding to columns in the Record$Stream  table ----
    Private _miStreamID As Integer
	Private _msStreamName As String
    Private _msStreamType As String
	Private _miCreatedOfficeID As Integer
	''' <summary>
	''' Byte-typed, like the other ClsID fields, so a stored value above 255 or below zero makes the
	''' conversion in Initialise_Stream raise.
	''' </summary>
	Private _mbtCreatedByClsID As Byte
	Private _miCreatedByID As Integer
	Private _mbtModifiedByClsID As Byte
	Private _miModifiedByID As Integer
    Private _mdtCreatedOn As DateTime
    Private _mdtModifiedOn As DateTime
    Private _mbtStatus As Byte
    Private _miOrgID As Integer
	

    ''' <summary>
    ''' Tags every instance, including the one GetStreamByID builds, with these fixed class,
    ''' subclass and type identifiers and a SubTypeID of 0 before any record call uses them.
    ''' </summary>
    Sub New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDStream
        SubTypeID = 0
    End Sub
	''' <summary>
	''' Used as the key in UpdateStream_Table and DeleteStream_Table and as the parent filter in
	''' DeleteStream, while InsertStream writes LeafID into the StreamID column instead;
	''' Initialise_Stream sets both from the same column, so a loaded object keeps them equal.
	''' </summary>
	Public Property StreamID() As Integer
		Get
			StreamID = _miStreamID
		End Get
		Set(ByVal Value As Integer)
			_miStreamID = Value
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
    Public Property StreamName() As String
		Get
			StreamName = _msStreamName
		End Get
		Set(ByVal Value As String)
			_msStreamName = Value
		End Set
	End Property
	Public Property StreamType() As String
		Get
			StreamType = _msStreamType
		End Get
		Set(ByVal Value As String)
			_msStreamType = Value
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
    Public Property CreatedOn() As System.DateTime
		Get
			CreatedOn = _mdtCreatedOn
		End Get
		Set(ByVal Value As System.DateTime)
			_mdtCreatedOn = Value
        End Set
    End Property
    Public Property ModifiedOn() As System.DateTime
        Get
            ModifiedOn = _mdtModifiedOn
        End Get
        Set(ByVal Value As System.DateTime)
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
	''' <summary>
	''' Cleared at the start of each create, update or delete, and assigned only when it fails.
	''' </summary>
	Public VErr As VError
    Public Sub CreateStream()

        Dim lbIsTransactionOpen As Boolean

        ' Cleared first so a caller that checks VErr after the call sees Nothing on success, not a
        ' failure left from an earlier call on this object.
        VErr = Nothing
        Try

            lbIsTransactionOpen = BeginTransaction()

            ' CreateRecord runs before InsertStream, which writes the inherited LeafID and
            ' ParentID; both sit between BeginTransaction and CommitTransaction, and the catch
            ' rolls back with the same flag BeginTransaction returned.
            CreateRecord()

            InsertStream()

            CommitTransaction(lbIsTransactionOpen)
        Catch Excep As Exception

            ErrorLog(Today, "Stream", "VRecordStream", "Create Stream", Excep.Message)
            RollBackTransaction(lbIsTransactionOpen)

            VErr = New VError
            Dim lsErrorMessage As String
            Dim llErrorCode As Long


            ' The match is on the whole message, so only a message that equals one of these
            ' constraint names exactly picks a specific code, and any longer text falls to
            ' ERROR_UNKNOWN. The created and modified user constraints both give
            ' ERROR_NO_SUCH_USER, and both location constraints give ERROR_NO_SUCH_LOCATION_EXIST.
            Select Case Excep.Message

                Case "FK_Record$Stream_Organisation"
                    llErrorCode = ERROR_NO_SUCH_ORGANISATION
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Stream_OrgPerson__Info_Created"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Stream_OrgPerson__Info_Modified"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Stream_Record$Location_Created"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Stream_Record$Location_Modified"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case Else
                    llErrorCode = ERROR_UNKNOWN
                    lsErrorMessage = GetErrorMessage(llErrorCode)
            End Select

            ' The error is only stored here and the exception goes no further, so callers must
            ' check VErr to learn that the create failed.
            VErr.SetErrorMsg(llErrorCode, lsErrorMessage)

        Finally
            'Do nothing
        End Try
    End Sub
    Private Sub InsertStream()

        Dim lsSql As String
        Dim lobjErr As Exception

        Try

            ' Text and date values pass through GetQuote while numbers are joined as they stand;
            ' the column list and the VALUES list must keep the same order, for example StreamName
            ' is third in both and OrgId is last in both.
            lsSql = " INSERT INTO Record$Stream(StreamID,CreatedOfficeID, StreamName, ParentID,StreamType, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,OrgId) VALUES ( " & LeafID & " , " & CreatedOfficeID & ", " & _
GetQuote(StreamName) & "," & ParentID & " ," & _
GetQuote(StreamType) & "," & CreatedByClsID & " , " & CreatedByID & " , " & ModifiedByClsID & " , " & _
ModifiedByID & " , " & GetQuote(CreatedOn) & " , " & _
GetQuote(ModifiedOn) & " , " & Status & "," & OrgID & " )"
            AddData(lsSql, "Record$Stream")

        Catch lobjErr

            ' Raised again from the Err object, which holds the caught exception's number and
            ' message, so that message reaches the Select in CreateStream.
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally
            'Do nothing
        End Try
    End Sub

    Public Sub UpdateStream()

        Dim lbIsTransactionOpen As Boolean

        VErr = Nothing
        Try
            lbIsTransactionOpen = BeginTransaction()

            ' Here the stream row is written before the record step, the reverse of CreateStream;
            ' a failure in either reaches the same catch and rollback.
            UpdateStream_Table()

            UpdaeRecord()

            CommitTransaction(lbIsTransactionOpen)


        Catch Excep As Exception

            ErrorLog(Today, "Stream", "VRecordStream", "Create Stream", Excep.Message)
            RollBackTransaction(lbIsTransactionOpen)

            VErr = New VError

            Dim lsErrorMessage As String
            Dim llErrorCode As Long


            Select Case Excep.Message

                Case "FK_Record$Stream_Organisation"
                    llErrorCode = ERROR_NO_SUCH_ORGANISATION
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Stream_OrgPerson__Info_Created"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Stream_OrgPerson__Info_Modified"
                    llErrorCode = ERROR_NO_SUCH_USER
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Stream_Record$Location_Created"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case "FK_Record$Stream_Record$Location_Modified"
                    llErrorCode = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case Else
                    llErrorCode = ERROR_UNKNOWN
                    lsErrorMessage = GetErrorMessage(llErrorCode)
            End Select

            VErr.SetErrorMsg(llErrorCode, lsErrorMessage)

        Finally
            'Do nothing
        End Try
    End Sub
    Private Sub UpdateStream_Table()

        Dim lsSql As String
        Dim lobjErr As Exception

        Try


            ' Only the editable columns are set, so CreatedOfficeID, CreatedOn and the created-by
            ' columns keep their stored values. The row is chosen by StreamID, so that property
            ' must already hold the stream's ID, for example from GetStreamByID.
            lsSql = "UPDATE Record$Stream" & _
                                " SET StreamName = " & GetQuote(StreamName) & _
                                ",  ParentID = " & ParentID & _
                                ",  StreamType= " & GetQuote(StreamType) & _
                                ",  OrgID = " & OrgID & _
                                ", ModifiedByClsID = " & ModifiedByClsID & _
                                ", ModifiedByID= " & ModifiedByID & _
                                ", ModifiedOn= " & GetQuote(ModifiedOn) & _
                                ", Status = " & Status & _
                                " " & _
                            "WHERE StreamID= " & StreamID & _
                                " "

            UpdateData(lsSql)

        Catch lobjErr

            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally
            'Do Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing when no row matches. A failed query is raised again to the caller.
    ''' </summary>
    Public Function GetStreamByID(ByVal piStreamID As Integer) As VRecordStream

        Dim lsSql As String
        Dim ldtStream As DataTable
        Dim lobjStream As VRecordStream
        Dim lobjErr As Exception


        ' piStreamID is an Integer, so it is joined into the WHERE clause as plain digits.
        lsSql = " SELECT StreamID,CreatedOfficeID, StreamName, ParentID,StreamType, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  " & _
                  "CreatedOn,ModifiedOn,Status,OrgId" & _
                " FROM Record$Stream" & _
                " WHERE(StreamID= " & piStreamID & ")"


        Try

            ldtStream = GetData(lsSql).Tables(0)

            If ldtStream.Rows.Count <> 0 Then

                ' A fresh instance is filled and returned rather than Me, so the object this is
                ' called on keeps its own values.
                lobjStream = New VRecordStream

                Initialise_Stream(lobjStream, ldtStream)

                GetStreamByID = lobjStream

            End If


        Catch lobjErr
            Err.Raise(Err.Number, Err.Source, Err.Description)

        End Try
    End Function
    ''' <summary>
    ''' Reads only the first row and binds late, which needs Option Strict Off. If a column fails to
    ''' convert, the error is raised again to the caller.
    ''' </summary>
    Private Sub Initialise_Stream(ByRef pyStream As VRecordStream, ByVal pdtStream As Object)

        Dim lobjErr As Exception

        Try


            ' Each column is read from the first row through late binding and converted to the
            ' property's type on assignment; a DBNull in a column such as StreamName fails that
            ' conversion.
            With pyStream

                .CreatedOfficeID = pdtStream.Rows(0).Item("CreatedOfficeID")

                .StreamName = pdtStream.Rows(0).Item("StreamName")

                .ParentID = pdtStream.Rows(0).Item("ParentID")

                .StreamType = pdtStream.Rows(0).Item("StreamType")

                .CreatedByClsID = pdtStream.Rows(0).Item("CreatedByClsID")

                .CreatedByID = pdtStream.Rows(0).Item("CreatedByID")

                .CreatedOn = pdtStream.Rows(0).Item("CreatedOn")

                .ModifiedOn = pdtStream.Rows(0).Item("ModifiedOn")

                .ModifiedByClsID = pdtStream.Rows(0).Item("ModifiedByClsID")

                .ModifiedByID = pdtStream.Rows(0).Item("ModifiedByID")

                .Status = pdtStream.Rows(0).Item("Status")

                .OrgID = pdtStream.Rows(0).Item("OrgId")

                .StreamID = pdtStream.Rows(0).Item("StreamID")
                ' LeafID is set from the same StreamID column, keeping the two in step for later
                ' record calls or an InsertStream.
                .LeafID = pdtStream.Rows(0).Item("StreamID")
            End With

        Catch lobjErr
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally
            'Do Nothing
        End Try
    End Sub
    Public Sub DeleteStream()

        Dim lsSql As String
        Dim lbIsTransactionOpen As Boolean

        VErr = Nothing
        Try

            lbIsTransactionOpen = BeginTransaction()

            ' Looks for any stream that names this one as its parent before anything is deleted.
            lsSql = "SELECT StreamID FROM Record$Stream WHERE ParentID = " & StreamID & " "


            ' A child whose StreamID is greater than zero makes Err.Raise throw an exception with
            ' the message FK_Stream_Stream, which the catch maps to
            ' ERROR_REFERENCE_WITH_EXISTING_STREAM; nothing is deleted and the transaction is
            ' rolled back.
            If GetValue(lsSql) > 0 Then

                Err.Raise(35, , "FK_Stream_Stream")
            Else

                ' The stream row is removed before the record step, both inside the transaction
                ' opened above.
                DeleteStream_Table()

                DeleteRecord()
            End If


            CommitTransaction(lbIsTransactionOpen)

        Catch Excep As Exception

            RollBackTransaction(lbIsTransactionOpen)

            VErr = New VError

            Dim lsErrorMessage As String
            Dim llErrorCode As Long


            Select Case Excep.Message
                Case "FK_Record$Qualification_Record$Stream"

                    llErrorCode = ERROR_REFERENCE_WITH_QUALIFICATION
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case "FK_Stream_Stream"
                    llErrorCode = ERROR_REFERENCE_WITH_EXISTING_STREAM
                    lsErrorMessage = GetErrorMessage(llErrorCode)
                Case Else
                    llErrorCode = ERROR_UNKNOWN
                    lsErrorMessage = GetErrorMessage(llErrorCode)
            End Select

            VErr.SetErrorMsg(llErrorCode, lsErrorMessage)

        Finally
            'Do nothing
        End Try
    End Sub
    Private Sub DeleteStream_Table()

        Dim lsSql As String
        Dim lobjErr As Exception

        Try

            ' Keyed on StreamID, not LeafID, so StreamID must hold the stream's ID before
            ' DeleteStream is called.
            lsSql = "DELETE FROM Record$Stream" & " WHERE StreamID= " & StreamID & " "

            DeleteData(lsSql)
        Catch lobjErr

            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally
            'Do nothing
        End Try
    End Sub
    ''' <summary>
    ''' Each filter is a comma-separated list, and an empty string means no filter. For example,
    ''' psStreamID "4, 7" adds "StreamID IN (4, 7)". A failure in building or running the query
    ''' is raised again to the caller.
    ''' </summary>
    Public Function GetStream(ByVal piOrgID As Long, Optional ByVal psStreamID As String = "", Optional ByVal psStreamName As String = "", Optional ByVal psParentID As String = "", Optional ByVal psStreamType As String = "", Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "StreamName", Optional ByVal pbSortOrder As Boolean = True) As DataTable

        Dim lsSql As String
        Dim lobjErr As Exception
        Try


            ' OrgID always filters; each non-empty optional argument then adds one AND clause. For
            ' example, psStatus "1, 2" appends "AND Status IN (1, 2)" and leaves every other
            ' filter off.
            lsSql = " SELECT StreamID,CreatedOfficeID, StreamName, ParentID,StreamType, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  " & _
                          "CreatedOn,ModifiedOn,Status,OrgId" & _
                        " FROM Record$Stream" & _
                        " WHERE(OrgID = " & piOrgID & ")"

            If psStreamID <> "" Then

                ' Numeric lists may hold only digits, spaces, commas and hyphens. Anything else
                ' raises.
                lsSql = lsSql & " AND " & _
                  " StreamID IN (" & CheckSqlPart(psStreamID, "^[\s\d,\-]*$") & ")"

            End If

            ' Text lists go through GetQuoteForIn instead of the pattern check, since names may
            ' hold characters the numeric pattern rejects.
            If psStreamName <> "" Then

                lsSql = lsSql & " AND " & _
                  " StreamName IN (" & GetQuoteForIn(psStreamName) & ")"

            End If

            If psParentID <> "" Then

                lsSql = lsSql & " AND " & _
                  " ParentID IN (" & CheckSqlPart(psParentID, "^[\s\d,\-]*$") & ")"

            End If

            If psStreamType <> "" Then

                lsSql = lsSql & " AND " & _
                  " StreamType IN (" & GetQuoteForIn(psStreamType) & ")"

            End If

            If psStatus <> "" Then

                lsSql = lsSql & " AND " & _
                  " Status IN (" & CheckSqlPart(psStatus, "^[\s\d,\-]*$") & ")"

            End If


            ' The sort text may hold word characters, spaces, commas, dots, square brackets and
            ' dollar signs, so "StreamType, StreamName" passes while a value containing a
            ' semicolon or a quote raises.
            lsSql = lsSql & " Order by " & CheckSqlPart(psSortOn, "^[\w\s,\.\[\]\$]*$") & "  "

            ' The direction is appended once after the whole list, so with "StreamType,
            ' StreamName" and pbSortOrder False only StreamName sorts descending and StreamType
            ' stays ascending.
            lsSql = lsSql & IIf(pbSortOrder = True, "Asc", "DESC")

            GetStream = GetData(lsSql).Tables(0)

        Catch lobjErr
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally
            'Do nothing

        End Try
    End Function
    ' Accepts a value for a SQL text fragment only if it matches the given pattern.
    Private Function CheckSqlPart(ByVal psValue As String, ByVal psPattern As String) As String
        ' A Nothing value is returned unchecked, and an empty string always matches because each
        ' pattern used here allows zero characters.
        If psValue IsNot Nothing AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(psValue, psPattern) Then
            ' Raises error 5 with the text "Invalid value"; GetStream's catch raises it again to
            ' its caller.
            Err.Raise(5, , "Invalid value")
        End If
        CheckSqlPart = psValue
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose


        ' Only suppresses finalization; no other resource is released here.
        GC.SuppressFinalize(Me)
    End Sub

End Class
