' Stores qualification rows in the Record$Qualification table next to a base record kept by
' VRecord, and reads them back either as a single object or as a filtered table. The public
' create, update and delete calls each open a transaction, run a base-record step and a table step
' in a fixed order, then commit. On failure they roll back, map the exception message to an error
' number and store it in VErr instead of throwing. The private table helpers and the read methods
' build SQL text from the instance properties or the arguments, and raise any error again to their
' caller. GetQualification checks its id, status and sort arguments against character patterns
' before putting them into the query.
Imports System.Text.RegularExpressions
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions

Public Class VRecordQualification
    Inherits VRecord
    Implements IDisposable

    ''' <summary>
    ''' Fixed codes that the constructor copies into the base ClassID, SubClassID and TypeID
    ''' members.
    ''' </summary>
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDQualification As Long = 20
    ''' <summary>
    ''' Key of the qualification row. Update and delete select the row by this value, but the insert
    ''' writes LeafID into that column instead.
    ''' </summary>
    Private _miQualificationID As Integer
    Private _msQualificationType As String
    Private _miStreamID As Integer
    Private _miCreatedOfficeID As Integer
    ''' <summary>
    ''' The insert writes every Created and Modified value. UpdateQualification_Table writes only
    ''' the Modified ones, Status, StreamID, OrgID and QualificationType, so changes made later to
    ''' CreatedOfficeID or the Created fields are never saved by an update.
    ''' </summary>
    Private _mbtCreatedByClsID As Byte
    Private _miCreatedByID As Integer
    Private _mbtModifiedByClsID As Byte
    Private _miModifiedByID As Integer
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    Private _mbtStatus As Byte

    ''' <summary>
    ''' Owning organisation. The update writes it, and GetQualification always filters on the value
    ''' passed in.
    ''' </summary>
    Private _miOrgID As Integer
    ''' <summary>
    ''' Result of the last create, update or delete call. It is Nothing on success and otherwise
    ''' holds the mapped error number and message.
    ''' </summary>
    Public VErr As VError
    Public Property QualificationID() As Integer
        Get
            Return _miQualificationID
        End Get
        Set(ByVal value As Integer)
            _miQualificationID = value
        End Set
    End Property
    Public Enum STATUS_TYPE
        CREATE = 1
        UPDATE = 2
        DELETE = 3
    End Enum
    Public Property CreatedOfficeID() As Integer
        Get
            Return _miCreatedOfficeID
        End Get
        Set(ByVal Value As Integer)
            _miCreatedOfficeID = Value
        End Set
    End Property
    Public Property QualificationType() As String
        Get
            Return _msQualificationType
        End Get
        Set(ByVal Value As String)
            _msQualificationType = Value
        End Set
    End Property
    Public Property StreamID() As Integer
        Get
            Return _miStreamID
        End Get
        Set(ByVal Value As Integer)
            _miStreamID = Value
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
    ''' Sets the fixed class, subclass and type codes on the base members. This means every instance
    ''' carries them, including the ones GetQualificationByID builds with New.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDQualification
        SubTypeID = 0

    End Sub
    ''' <summary>
    ''' Failures are not rethrown. The caller must check VErr, which is cleared at the start of each
    ''' call and assigned only on failure.
    ''' </summary>
    Public Sub CreateQualification()
        ' Stays False if BeginTransaction itself throws, so RollBackTransaction then receives
        ' False.
        Dim pblnIsTransOn As Boolean
        VErr = Nothing
        Try
            pblnIsTransOn = BeginTransaction()

            ' The base record is written before the qualification row, and the insert takes its
            ' key from LeafID. Swapping these two calls changes which key the new row receives.
            CreateRecord()
            InsertQualification()
            CommitTransaction(pblnIsTransOn)
        Catch ex As Exception
            ErrorLog(Microsoft.VisualBasic.DateAndTime.Today, "PayCommission", "VRecordPaycommission", "Create PayCommission", ex.Message)
            RollBackTransaction(pblnIsTransOn)
            Dim plngErrNo As Long
            Dim psErrMsg As String
            VErr = New VError
            ' Only an exact match of the whole message is recognised. A message equal to
            ' "FK_Record$Qualification_Organisation" gives ERROR_NO_SUCH_ORGANISATION, and any
            ' other text, even one that contains a constraint name, falls through to
            ' ERROR_UNKNOWN.
            Select Case ex.Message
                Case "FK_Record$Qualification_Organisation"
                    plngErrNo = ERROR_NO_SUCH_ORGANISATION
                    psErrMsg = GetErrorMessage(plngErrNo)
                ' The Created and Modified variants of each constraint map to the same error, so
                ' VErr does not say which column failed.
                Case "FK_Record$Qualification_OrgPerson__Info_Created"
                    plngErrNo = ERROR_NO_SUCH_USER
                    psErrMsg = GetErrorMessage(plngErrNo)
                Case "FK_Record$Qualification_OrgPerson__Info_Modified"
                    plngErrNo = ERROR_NO_SUCH_USER
                    psErrMsg = GetErrorMessage(plngErrNo)
                Case "FK_Record$Qualification_Record$Location_Created"
                    plngErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    psErrMsg = GetErrorMessage(plngErrNo)
                Case "FK_Record$Qualification_Record$Location_Modified"
                    plngErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    psErrMsg = GetErrorMessage(plngErrNo)
                Case Else
                    plngErrNo = ERROR_UNKNOWN
                    psErrMsg = GetErrorMessage(plngErrNo)
            End Select
            VErr.SetErrorMsg(plngErrNo, psErrMsg)

        Finally
        End Try
    End Sub
#Region "Other methods"
    Private Sub InsertQualification()
        Dim psSql As String
        Try
            ' Numeric properties are joined in as text, while the type and both dates pass through
            ' GetQuote. The first value is LeafID, not QualificationID.
            psSql = " INSERT INTO Record$Qualification(QualificationID,CreatedOfficeID, QualificationType, StreamID, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,OrgId) VALUES ( " & LeafID & " , " & CreatedOfficeID & ",  " & GetQuote(QualificationType, False) & "," & StreamID _
                 & " ," & CreatedByClsID & " ," & CreatedByID & " , " & ModifiedByClsID & " , " & ModifiedByID & " , " & GetQuote(CreatedOn, False) & " , " & GetQuote(ModifiedOn, False) & " , " & Status & "," + OrgID.ToString() + " )"
            AddData(psSql, "Record$Qualification", "DataSource")
        Catch ex As Exception
            ' Err.Number, Source and Description are filled from the caught exception, so this
            ' raises it again with the same number and text into the public caller's Catch, where
            ' it is rolled back and mapped.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try

    End Sub
    Public Sub UpdateQualification()
        Dim pblnIsTransOn As Boolean
        VErr = Nothing
        Try
            pblnIsTransOn = BeginTransaction()
            ' Update writes the qualification row first and the base record second, which is the
            ' reverse of the create order.
            UpdateQualification_Table()
            UpdaeRecord()
            CommitTransaction(pblnIsTransOn)
        Catch ex As Exception
            ErrorLog(Microsoft.VisualBasic.DateAndTime.Today, "PayCommission", "VRecordPaycommission", "Create PayCommission", ex.Message)
            RollBackTransaction(pblnIsTransOn)
            Dim plngErrNo As Long
            Dim psErrMsg As String
            VErr = New VError
            Select Case ex.Message
                Case "FK_Record$Qualification_Organisation"
                    plngErrNo = ERROR_NO_SUCH_ORGANISATION
                    psErrMsg = GetErrorMessage(plngErrNo)
                Case "FK_Record$Qualification_OrgPerson__Info_Created"
                    plngErrNo = ERROR_NO_SUCH_USER
                    psErrMsg = GetErrorMessage(plngErrNo)
                Case "FK_Record$Qualification_OrgPerson__Info_Modified"
                    plngErrNo = ERROR_NO_SUCH_USER
                    psErrMsg = GetErrorMessage(plngErrNo)
                Case "FK_Record$Qualification_Record$Location_Created"
                    plngErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    psErrMsg = GetErrorMessage(plngErrNo)
                Case "FK_Record$Qualification_Record$Location_Modified"
                    plngErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                    psErrMsg = GetErrorMessage(plngErrNo)
                Case Else
                    plngErrNo = ERROR_UNKNOWN
                    psErrMsg = GetErrorMessage(plngErrNo)
            End Select
            VErr.SetErrorMsg(plngErrNo, psErrMsg)

        Finally
        End Try
    End Sub
    Private Sub UpdateQualification_Table()
        Dim psSql As String
        Try

            ' The WHERE clause uses QualificationID, so a property left at zero updates whatever
            ' row has key zero, or no row at all.
            psSql = "UPDATE Record$Qualification SET QualificationType = " & GetQuote(QualificationType, False) & "" & _
                    ",  StreamID= " & StreamID & ",  OrgID = " & _
            OrgID & ", ModifiedByClsID = " & ModifiedByClsID & "" & _
            ", ModifiedByID= " & ModifiedByID & ", ModifiedOn= " & GetQuote(ModifiedOn, False) & "" & _
            ", Status = " & Status & "" & _
            " WHERE QualificationID= " & QualificationID & " "
            UpdateData(psSql, "DataSource")


        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing when no row matches. Any error is raised again to the caller.
    ''' </summary>
    Public Function GetQualificationByID(ByVal piQualificationID As Integer) As VRecordQualification
        Dim psSql As String
        Dim pdtQualification As DataTable
        Dim pyQualification As VRecordQualification
        Try
            psSql = " SELECT QualificationID,CreatedOfficeID, QualificationType, StreamID, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID" & _
                    ",  CreatedOn,ModifiedOn,Status,OrgId" + _
                " FROM Record$Qualification WHERE(QualificationID = " & piQualificationID & ")"
            ' Only the first result set is used, and an empty result leaves Rows.Count at zero.
            pdtQualification = GetData(psSql, "", Nothing, "DataSource").Tables(0)
            ' The found row goes into a new object that is returned; the instance this method is
            ' called on is not filled.
            If (pdtQualification.Rows.Count <> 0) Then
                pyQualification = New VRecordQualification
                Initialise_Qualification(pyQualification, pdtQualification)
                Return pyQualification
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Only the first row is read. An error part way through is raised again to the caller.
    ''' </summary>
    Private Sub Initialise_Qualification(ByRef pyQualification As VRecordQualification, ByVal pdtQualification As Object)
        ' The table arrives as Object, so each Item read is late bound and converted to the
        ' property type. A DBNull in a numeric or date column fails that conversion, and the error
        ' is raised to the caller.
        Try
            With pyQualification
                .CreatedOfficeID = pdtQualification.Rows(0).Item("CreatedOfficeID")
                .QualificationType = pdtQualification.Rows(0).Item("QualificationType")
                .StreamID = pdtQualification.Rows(0).Item("StreamID")

                .CreatedByClsID = pdtQualification.Rows(0).Item("CreatedByClsID")
                .CreatedByID = pdtQualification.Rows(0).Item("CreatedByID")
                .CreatedOn = pdtQualification.Rows(0).Item("CreatedOn")
                .ModifiedOn = pdtQualification.Rows(0).Item("ModifiedOn")
                .ModifiedByClsID = pdtQualification.Rows(0).Item("ModifiedByClsID")
                .ModifiedByID = pdtQualification.Rows(0).Item("ModifiedByID")
                .Status = pdtQualification.Rows(0).Item("Status")
                .OrgID = pdtQualification.Rows(0).Item("OrgId")
                .QualificationID = pdtQualification.Rows(0).Item("QualificationID")

                ' LeafID gets the same key that InsertQualification writes from LeafID, so both
                ' members name the loaded row.
                .LeafID = pdtQualification.Rows(0).Item("QualificationID")
            End With
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally


        End Try
    End Sub

    Public Sub DeleteQualification()
        Dim pblnIsTransOn As Boolean
        VErr = Nothing
        Try
            pblnIsTransOn = BeginTransaction()
            ' Delete removes the qualification row before the base record, reversing the create
            ' order.
            DeleteQualification_Table()
            DeleteRecord()
            CommitTransaction(pblnIsTransOn)
        Catch ex As Exception
            RollBackTransaction(pblnIsTransOn)
            Dim plngErrNo As Long
            Dim psErrMsg As String
            VErr = New VError
            ' Only the stream foreign key gets its own error number; every other failure becomes
            ' ERROR_UNKNOWN.
            Select Case ex.Message
                Case "FK_Record$Qualification_Record$Stream"
                    plngErrNo = ERROR_REFERENCE_WITH_EXISTING_STREAM
                    psErrMsg = GetErrorMessage(plngErrNo)
                Case Else
                    plngErrNo = ERROR_UNKNOWN
                    psErrMsg = GetErrorMessage(plngErrNo)
            End Select
            VErr.SetErrorMsg(plngErrNo, psErrMsg)

        Finally
        End Try
    End Sub
    Private Sub DeleteQualification_Table()
        Dim psSql As String
        Try
            ' The row is selected by QualificationID, so that property must be set before
            ' DeleteQualification is called.
            psSql = "DELETE FROM Record$Qualification WHERE QualificationID = " & QualificationID & " "
            DeleteData(psSql, "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub
#End Region

#Region "GetQualification"
    ''' <summary>
    ''' Rows are always limited to piOrgID. Each optional list is comma separated, and an empty
    ''' string adds no filter. For example, psStreamID "3,5" adds " AND StreamID IN (3,5)". Any
    ''' failure, including the ArgumentExceptions below, is raised again to the caller.
    ''' </summary>
    Public Function GetQualification(ByVal piOrgID As Long, Optional ByVal psQualificationID As String = "", Optional ByVal psQualificationType As String = "", Optional ByVal psStreamID As String = "", Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "QualificationType", Optional ByVal pbSortOrder As Boolean = True) As DataTable
        Dim psSql As String
        Dim pdtbQualification As New DataTable
        Try
            psSql = " SELECT QualificationID,CreatedOfficeID, QualificationType, StreamID, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID," & _
                    "  CreatedOn,ModifiedOn,Status,OrgId" + _
                " FROM Record$Qualification" + _
                " WHERE(OrgId = " & piOrgID & ")"
            ' An empty string adds no filter; a non-empty list is checked before it is joined into
            ' the query unquoted.
            If (Not (psQualificationID = "")) Then
                If Not IsNumberList(psQualificationID) Then Throw New ArgumentException("Invalid qualification id list.")
                psSql = psSql & " AND  " & "QualificationID IN (" & psQualificationID & ")"
            End If
            If (Not (psQualificationType = "")) Then
                ' Type names are not pattern checked; GetQuoteForIn turns the list into the quoted
                ' IN values.
                psSql = psSql & " AND  " & "QualificationType IN (" & GetQuoteForIn(psQualificationType) & ")"
            End If
            If (Not (psStreamID = "")) Then
                If Not IsNumberList(psStreamID) Then Throw New ArgumentException("Invalid stream id list.")
                psSql = psSql & " AND  " & "StreamID IN (" & psStreamID & ")"
            End If
            If (Not (psStatus = "")) Then
                If Not IsNumberList(psStatus) Then Throw New ArgumentException("Invalid status list.")
                psSql = psSql & " AND  " & "Status IN (" & psStatus & ")"
            End If

            ' For example, "QualificationType" and "Record$Qualification.StreamID" both pass,
            ' while "StreamID;" is rejected with an ArgumentException.
            If Not IsColumnList(psSortOn) Then Throw New ArgumentException("Invalid sort column.")
            psSql = psSql & " Order by " & psSortOn & "  "
            ' With the defaults, the query ends in " Order by QualificationType  Asc"; a False
            ' pbSortOrder ends it in "DESC".
            psSql = psSql + IIf(pbSortOrder, "Asc", "DESC")
            pdtbQualification = GetData(psSql, "", Nothing, "DataSource").Tables(0)
            Return pdtbQualification
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try
    End Function

    Private Shared Function IsNumberList(ByVal psValue As String) As Boolean
        ' Accepts digits, whitespace, commas and hyphens only. "3, 5" passes and "3;5" fails,
        ' while Nothing and the empty string both return True.
        Return psValue Is Nothing OrElse Regex.IsMatch(psValue, "^[0-9\s,\-]*$")
    End Function

    Private Shared Function IsColumnList(ByVal psValue As String) As Boolean
        ' Accepts letters, digits, underscores, whitespace, commas, dots, square brackets and
        ' dollar signs, which is enough for qualified names such as
        ' "[Record$Qualification].Status".
        Return psValue Is Nothing OrElse Regex.IsMatch(psValue, "^[A-Za-z0-9_\s,\.\[\]\$]*$")
    End Function
#End Region


#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only suppresses finalization; no field or connection is released here.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
