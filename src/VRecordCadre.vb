Imports CoUtility
Imports RALNETEC.DataAccess
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Represents one cadre row in the Record$Cadre table on top of the VRecord base. The public
''' Create, Update and Delete methods run the table change and the matching base-record call inside
''' one transaction. They report failure through VErr instead of throwing, while the private SQL
''' helpers and the two readers re-raise errors to their caller.
''' </summary>
Public Class VRecordCadre
    Inherits VRecord
    Implements IDisposable
    '--- Constants ---
    Private Const CnstClsIdVidya As Integer = 6
    ''' <summary>
    ''' The constructor copies these values into the base ClassID, SubClassID and TypeID, so every
    ''' VRecordCadre carries the same type identity before any record call is made.
    ''' </summary>
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDCadre As Long = 22

    ''' <summary>
    ''' This is the key in the WHERE clause of UpdateCadre_Table, DeleteCadre_Table and
    ''' GetCadreByID, so it must be set (for example by Initialise_Cadre) before an update or
    ''' delete. InsertCadre does not read it and writes LeafID into the CadreID column instead.
    ''' </summary>
    Private _miCadreID As Integer
    Private _msCadreName As String
    Private _msCadreShortName As String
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
    ''' This is reset to Nothing at the start of CreateCadre, UpdateCadre and DeleteCadre and is
    ''' assigned only in their catch blocks, so a non-Nothing value after one of those calls means
    ''' that call failed and was rolled back.
    ''' </summary>
    Public VErr As VError
    Public Enum STATUS_TYPE
        CREATE = 1
        UPDATE = 2
        DELETE = 3
    End Enum


    '--- Constructor ---
    Public Sub New()
        MyBase.New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDCadre
        SubTypeID = 0
    End Sub

#Region "Attribute Properties"

    ''''	Summary: 
    ''''	The Cadre ID field
    ''''	Calls: None
    Public Property CadreID() As Integer
        Get
            Return _miCadreID
        End Get
        Set(ByVal Value As Integer)
            _miCadreID = Value
        End Set
    End Property

    ''''	Summary: 
    ''''	Return the Created office id
    ''''	Exit Data: Return CreatedOfficeID
    Public Property CreatedOfficeID() As Integer
        Get
            Return _miCreatedOfficeID
        End Get
        Set(ByVal Value As Integer)
            _miCreatedOfficeID = Value
        End Set
    End Property

    ''''	Summary: 
    ''''	Return the Cadre name 
    ''''	Exit Data: Return Cadre name
    Public Property CadreName() As String
        Get
            Return _msCadreName
        End Get
        Set(ByVal Value As String)
            _msCadreName = Value
        End Set
    End Property

    ''''	Summary: 
    ''''	Return the Cadre Short name 
    ''''	Exit Data: Return Cadre Short name
    Public Property CadreShortName() As String
        Get
            Return _msCadreShortName
        End Get
        Set(ByVal Value As String)
            _msCadreShortName = Value
        End Set
    End Property


    ''' <summary>
    ''' OrgID is written by both insert and update, but GetCadre filters on its own piOrgID
    ''' argument, not on this property.
    ''' </summary>
    Public Property OrgID() As Integer
        Get
            Return _miOrgID
        End Get
        Set(ByVal Value As Integer)
            _miOrgID = Value
        End Set
    End Property

    ''''	Summary: 
    ''''	Return CreatedByClsID
    ''''	Exit Data: Returns CreatedByClsID
    Public Property CreatedByClsID() As Byte
        Get
            Return _mbtCreatedByClsID
        End Get
        Set(ByVal Value As Byte)
            _mbtCreatedByClsID = Value
        End Set
    End Property

    ''''	Summary: 
    ''''	Return CreatedByID
    ''''	Entry Data: CreatedByID
    ''''	Exit Data: Returns CreatedByID
    Public Property CreatedByID() As Integer
        Get
            Return _miCreatedByID
        End Get
        Set(ByVal Value As Integer)
            _miCreatedByID = Value
        End Set
    End Property

    ''''	Summary: 
    ''''	Return the ModifiedByClsID
    ''''	Exit Data: Return the ModifiedByClsID
    Public Property ModifiedByClsID() As Byte
        Get
            Return _mbtModifiedByClsID
        End Get
        Set(ByVal Value As Byte)
            _mbtModifiedByClsID = Value
        End Set
    End Property

    ''''	Summary: 
    ''''	Return the ModifiedByID
    ''''	Exit Data: Return the ModifiedByID
    Public Property ModifiedByID() As Integer
        Get
            Return _miModifiedByID
        End Get
        Set(ByVal Value As Integer)
            _miModifiedByID = Value
        End Set
    End Property

    ''''	Summary: 
    ''''	Returns created date and time
    ''''	Exit Data: Return created date and time
    Public Property CreatedOn() As Date
        Get
            Return _mdtCreatedOn
        End Get
        Set(ByVal Value As Date)
            _mdtCreatedOn = Value
        End Set
    End Property

    ''''	Summary: 
    ''''	Return the modified date and time
    ''''	Exit Data: modified date and time
    Public Property ModifiedOn() As Date
        Get
            Return _mdtModifiedOn
        End Get
        Set(ByVal Value As Date)
            _mdtModifiedOn = Value
        End Set
    End Property
    ''''	Summary: 
    ''''	Return the status
    ''''	Exit Data: Return status
    ''''	Calls: None
    Public Property Status() As Byte
        Get
            Return _mbtStatus
        End Get
        Set(ByVal Value As Byte)
            _mbtStatus = Value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' CreateRecord runs before InsertCadre because the insert takes its CadreID value from LeafID
    ''' rather than from the CadreID property. An exception from either step skips the commit and
    ''' goes to the rollback below.
    ''' </summary>
    Public Sub CreateCadre()
        Dim lngError As Long
        Dim strErrMesg As String
        Dim mbFromTransaction As Boolean
        VErr = Nothing
        Try
            ' The flag returned by BeginTransaction is passed back unchanged to CommitTransaction
            ' or RollBackTransaction, so both act on the same transaction state that was begun
            ' here.
            mbFromTransaction = BeginTransaction()
            CreateRecord()
            InsertCadre()
            CommitTransaction(mbFromTransaction)
        Catch ex As Exception
            ' The log entry is written with the raw exception message before the rollback and
            ' before the message is turned into an error code.
            ErrorLog(Today, "Cadre", "VRecordGIS", "Create Cadre", ex.Message)
            RollBackTransaction(mbFromTransaction)
            VErr = New VError()

            ' The whole exception message must equal a constraint name for a case to match. A
            ' message of exactly "FK_Record$Cadre_Organisation" maps to
            ' ERROR_NO_SUCH_ORGANISATION, while any longer text containing that name falls through
            ' to ERROR_UNKNOWN.
            Select Case ex.Message
                Case "FK_Record$Cadre_Organisation"
                    lngError = ERROR_NO_SUCH_ORGANISATION
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_OrgPerson__Info_Created"
                    lngError = ERROR_NO_SUCH_USER
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_OrgPerson__Info_Modified"
                    lngError = ERROR_NO_SUCH_USER
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_Record$Location_Created"
                    lngError = ERROR_NO_SUCH_LOCATION_EXIST
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_Record$Location_Modified"
                    lngError = ERROR_NO_SUCH_LOCATION_EXIST
                    strErrMesg = GetErrorMessage(lngError)

                Case Else
                    lngError = ERROR_UNKNOWN
                    strErrMesg = GetErrorMessage(lngError)
            End Select

            ' The exception is not rethrown, so CreateCadre returns normally even on failure, and
            ' the caller learns of the error only by checking VErr.
            VErr.SetErrorMsg(lngError, strErrMesg)
        Finally

        End Try
    End Sub
    Private Sub InsertCadre()
        Dim strSQLQuery As String

        Try
            ' Text and date values go through GetQuote, and numeric and byte values are joined
            ' directly into the statement. The CadreID column receives LeafID, so after
            ' CreateCadre the CadreID property still holds whatever it held before.
            strSQLQuery = " INSERT INTO Record$Cadre(CadreID,CreatedOfficeID, CadreName, CadreShortName, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,OrgId) VALUES ( " _
            & LeafID & " , " & CreatedOfficeID & ", " & GetQuote(CadreName) & "," & GetQuote(CadreShortName) & " ," & CreatedByClsID & " ," & CreatedByID & " , " & ModifiedByClsID & " , " & ModifiedByID & " , " & GetQuote(CreatedOn) & " , " & GetQuote(ModifiedOn) & " , " & Status & "," & OrgID & " )"
            clsDataAccessFunctions.AddData(strSQLQuery, "Record$Cadre", "DataSource")
        Catch ex As Exception
            ' Err.Raise re-raises from the Err object's number, source and description, so the
            ' failure reaches the catch in CreateCadre, which rolls back and fills VErr.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' This uses the reverse order of CreateCadre: the cadre row is changed first and UpdaeRecord
    ''' second, and a failure in either one rolls back both.
    ''' </summary>
    Public Sub UpdateCadre()
        Dim lngError As Long
        Dim strErrMesg As String
        Dim mbFromTransaction As Boolean
        VErr = Nothing
        Try
            mbFromTransaction = BeginTransaction()
            UpdateCadre_Table()
            UpdaeRecord()
            CommitTransaction(mbFromTransaction)
        Catch ex As Exception
            ErrorLog(Today, "Cadre", "VRecordGIS", "Create Cadre", ex.Message)
            RollBackTransaction(mbFromTransaction)
            VErr = New VError()

            ' The mapping is the same as in CreateCadre, with an exact whole-message match and
            ' every other message falling back to ERROR_UNKNOWN.
            Select Case ex.Message
                Case "FK_Record$Cadre_Organisation"
                    lngError = ERROR_NO_SUCH_ORGANISATION
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_OrgPerson__Info_Created"
                    lngError = ERROR_NO_SUCH_USER
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_OrgPerson__Info_Modified"
                    lngError = ERROR_NO_SUCH_USER
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_Record$Location_Created"
                    lngError = ERROR_NO_SUCH_LOCATION_EXIST
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_Record$Location_Modified"
                    lngError = ERROR_NO_SUCH_LOCATION_EXIST
                    strErrMesg = GetErrorMessage(lngError)

                Case Else
                    lngError = ERROR_UNKNOWN
                    strErrMesg = GetErrorMessage(lngError)
            End Select

            VErr.SetErrorMsg(lngError, strErrMesg)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Only the name, short name, OrgID, modifier fields, ModifiedOn and Status are rewritten.
    ''' CreatedOfficeID, CreatedByClsID, CreatedByID and CreatedOn keep their stored values whatever
    ''' the properties currently hold.
    ''' </summary>
    Private Sub UpdateCadre_Table()
        Dim strSQLQuery As String
        Try

            strSQLQuery = "UPDATE Record$Cadre SET " & "CadreName = " & GetQuote(CadreName) & ", " _
            & " CadreShortName = " & GetQuote(CadreShortName) & ", " _
            & " OrgID = " & OrgID & "," _
            & " ModifiedByClsID = " & ModifiedByClsID & "," _
            & " ModifiedByID= " & ModifiedByID & "," _
            & " ModifiedOn= " & GetQuote(ModifiedOn) & "," _
            & " Status = " & Status & " " _
            & "WHERE " _
            & "CadreID= " & CadreID & " "
            ' The statement is keyed by the CadreID property alone, so if CadreID is 0 or never
            ' loaded, the update touches whatever row has that ID, if any.
            clsDataAccessFunctions.UpdateData(strSQLQuery, "DataSource")

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' The current instance is not filled; a new VRecordCadre is built from the first matching row
    ''' and returned. When no row matches, for example piCadreID 5 with no such cadre, the result is
    ''' Nothing, so callers must test it before use.
    ''' </summary>
    Public Function GetCadreByID(ByVal piCadreID As Integer) As VRecordCadre
        Dim strSQLQuery As String
        Dim dtCadre As DataTable
        Dim yCadre As VRecordCadre

        ' yCadre is only assigned when a row exists, so this default together with the later
        ' assignment makes the no-row path return Nothing.
        GetCadreByID = Nothing

        Try

            strSQLQuery = " SELECT CadreID,CreatedOfficeID, CadreName, CadreShortName, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,OrgId FROM Record$Cadre " _
            & " WHERE(CadreID = " & piCadreID & ")"

            ' Get the name  values for the given Cadre id from the database
            dtCadre = clsDataAccessFunctions.GetData(strSQLQuery, , , "DataSource").Tables(0)

            ' Check if data has been returned
            If dtCadre.Rows.Count <> 0 Then

                ' Initialise VRecordCadre object with the values
                yCadre = New VRecordCadre
                ' Initialise_Cadre reads row 0 only, so it depends on the row-count check just
                ' above.
                Me.Initialise_Cadre(yCadre, dtCadre)
            End If

            ' Return the Cadre object
            GetCadreByID = yCadre
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try
    End Function
    '''	Summary: Initialise_Cadre
    '''	Entry Data: Cadre table values 
    '''	Exit Data: populated object
    '''	Called By: GetCadreByID
    Private Sub Initialise_Cadre(ByRef pyCadre As VRecordCadre, ByVal pdtCadre As Object)
        ' pdtCadre is typed Object, so every Rows(0).Item access is late-bound, and each value is
        ' converted implicitly to the property type on assignment. Any failure is re-raised to
        ' GetCadreByID, which re-raises it to its own caller.
        Try
            With pyCadre
                .CreatedOfficeID = pdtCadre.Rows(0).Item("CreatedOfficeID")
                .CadreName = pdtCadre.Rows(0).Item("CadreName")
                .CadreShortName = pdtCadre.Rows(0).Item("CadreShortName")
                .CreatedByClsID = pdtCadre.Rows(0).Item("CreatedByClsID")
                .CreatedByID = pdtCadre.Rows(0).Item("CreatedByID")
                .CreatedOn = pdtCadre.Rows(0).Item("CreatedOn")
                .ModifiedOn = pdtCadre.Rows(0).Item("ModifiedOn")
                .ModifiedByClsID = pdtCadre.Rows(0).Item("ModifiedByClsID")
                .ModifiedByID = pdtCadre.Rows(0).Item("ModifiedByID")
                .Status = pdtCadre.Rows(0).Item("Status")
                .OrgID = pdtCadre.Rows(0).Item("OrgId")
                .CadreID = pdtCadre.Rows(0).Item("CadreId")
                ' LeafID is set equal to CadreID, mirroring InsertCadre, which stored LeafID as
                ' CadreID, so a loaded object keeps the two values in step for the later update
                ' and delete calls.
                .LeafID = pdtCadre.Rows(0).Item("CadreId")
            End With
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        End Try
    End Sub
    ''' <summary>
    ''' The cadre row is removed before DeleteRecord, and both are undone together on failure. An
    ''' existing designation reference is expected to surface as the FK_Designation_Record$Cadre
    ''' case.
    ''' </summary>
    Public Sub DeleteCadre()
        Dim lngError As Long
        Dim strErrMesg As String
        Dim mbFromTransaction As Boolean
        VErr = Nothing
        Try
            mbFromTransaction = BeginTransaction()
            DeleteCadre_Table()
            DeleteRecord()
            CommitTransaction(mbFromTransaction)
        Catch ex As Exception
            ErrorLog(Today, "Cadre", "VRecordGIS", "Create Cadre", ex.Message)
            RollBackTransaction(mbFromTransaction)
            VErr = New VError()

            Select Case ex.Message

                ' This case applies only to delete and maps a cadre that is still referenced by a
                ' designation to ERROR_REFERENCE_WITH_DESIGNATION.
                Case "FK_Designation_Record$Cadre"
                    lngError = ERROR_REFERENCE_WITH_DESIGNATION
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_Organisation"
                    lngError = ERROR_NO_SUCH_ORGANISATION
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_OrgPerson__Info_Created"
                    lngError = ERROR_NO_SUCH_USER
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_OrgPerson__Info_Modified"
                    lngError = ERROR_NO_SUCH_USER
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_Record$Location_Created"
                    lngError = ERROR_NO_SUCH_LOCATION_EXIST
                    strErrMesg = GetErrorMessage(lngError)
                Case "FK_Record$Cadre_Record$Location_Modified"
                    lngError = ERROR_NO_SUCH_LOCATION_EXIST
                    strErrMesg = GetErrorMessage(lngError)

                Case Else
                    lngError = ERROR_UNKNOWN
                    strErrMesg = GetErrorMessage(lngError)
            End Select

            VErr.SetErrorMsg(lngError, strErrMesg)
        Finally

        End Try
    End Sub
    Private Sub DeleteCadre_Table()
        Dim strSQLQuery As String
        Try
            ' The row is chosen by the CadreID property, so the object must have been loaded or
            ' had CadreID set before DeleteCadre is called.
            strSQLQuery = "DELETE FROM Record$Cadre WHERE CadreID = " & CadreID & " "
            clsDataAccessFunctions.DeleteData(strSQLQuery, "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Returns all cadres of piOrgID as a DataTable. Each optional filter is applied only when its
    ''' string is non-empty, and the filters are ANDed. For example, psCadreID "3,7", psStatus "1"
    ''' and pbSortOrder False give "... WHERE(OrgID = n) AND CadreId IN (3,7) AND Status IN (1)
    ''' Order by CadreName DESC".
    ''' </summary>
    Public Function GetCadre(ByVal piOrgID As Long, Optional ByVal psCadreID As String = "", Optional ByVal psCadreName As String = "", Optional ByVal psCadreShortName As String = "", Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "CadreName", Optional ByVal pbSortOrder As Boolean = True) As DataTable

        Dim strSQLQuery As String
        GetCadre = Nothing
        Dim dtCadre As New DataTable
        Try

            ' Only id lists and plain column names may be placed in the query text
            If psCadreID Like "*[!0-9, ]*" OrElse psStatus Like "*[!0-9, ]*" OrElse psSortOn Like "*[!A-Za-z0-9_$., ]*" Then
                ' A failed pattern check returns Nothing rather than raising an error. For
                ' example, psCadreID "3,7" passes but "3;7" fails, and callers must handle Nothing
                ' separately from an empty table.
                Return Nothing
            End If

            strSQLQuery = " SELECT CadreID,CreatedOfficeID, CadreName, CadreShortName, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,OrgId FROM Record$Cadre " _
            & " WHERE(OrgID = " & piOrgID & ")"

            ' psCadreID is inserted as-is, so it must already be a comma-separated list of
            ' numbers, which the pattern check above allows.
            If psCadreID <> "" Then
                strSQLQuery = strSQLQuery + " AND  CadreId IN (" & psCadreID & ")"
            End If
            If psCadreName <> "" Then
                ' The name and short-name lists are not pattern-checked; they go through
                ' GetQuoteForIn to be turned into quoted IN-list values.
                strSQLQuery = strSQLQuery & " AND  CadreName IN (" & GetQuoteForIn(psCadreName) & ")"
            End If
            If psCadreShortName <> "" Then
                strSQLQuery = strSQLQuery & " AND  CadreShortName IN (" & GetQuoteForIn(psCadreShortName) & ")"
            End If
            If psStatus <> "" Then
                strSQLQuery = strSQLQuery & " AND  Status IN (" & psStatus & ")"
            End If
            ' psSortOn may name several columns, such as "CadreName, Status", since commas and
            ' spaces pass the check. The direction chosen next applies only to the last column
            ' listed.
            strSQLQuery = strSQLQuery & " Order by " & psSortOn & "  "
            ' True gives ascending order, which is the default, and False gives descending.
            strSQLQuery = strSQLQuery & IIf(pbSortOrder, "Asc", "DESC")

            ' Get the name  values for the given Cadre id from the database
            dtCadre = clsDataAccessFunctions.GetData(strSQLQuery, , , "DataSource").Tables(0)

            '   Return the table object

            Return dtCadre


        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try
    End Function
#End Region
#Region "IDisposable Members"

    ''' <summary>
    ''' No resources are released here. Dispose only stops finalization, so calling it has no effect
    ''' on the data or on VErr.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
