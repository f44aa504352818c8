' Keeps one row of the Record$GIS table in a VRecord object and moves it to and from the database
' with SQL built by string concatenation. CreateGIS, UpdateGIS and DeleteGIS each open a
' transaction and pair a Record$GIS statement with a base-class step: CreateRecord, UpdaeRecord or
' DeleteRecord. Both steps then commit or roll back together, and any exception is turned into
' VErr. GetGISByID loads one row into a fresh object through Initialise_GIS, and GetGIS returns a
' filtered, sorted DataTable for one organisation. The private SQL helpers re-raise their errors,
' so the public wrapper's Catch decides the outcome.
Imports System.Text.RegularExpressions
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions

''' <summary>
''' Data record for one group insurance rate row in Record$GIS. Create, update and delete never
''' throw on database failure; they roll back and leave the outcome in VErr.
''' </summary>
Public Class VRecordGIS
    Inherits VRecord
    Implements IDisposable

#Region "Declarations"

    ''' <summary>
    ''' Fixed identifiers that the constructor assigns to the base-class ClassID, SubClassID and
    ''' TypeID on every instance.
    ''' </summary>
    Const CnstClsIdVidya As Integer = 6
    Const CnstSubClassIDRecord As Long = 9
    Const CnstTypeIDGIS As Long = 17

#End Region

#Region "Member variables"
    Private _miGISID As Integer
    Private _miEmpClassID As Integer
    ''' <summary>
    ''' Both rates are held as text. SQL writes them through GetQuote rather than as bare numbers,
    ''' and loading uses CStr, so no numeric format is checked in this class.
    ''' </summary>
    Private _msCompRate As String
    Private _msPremiumRate As String
    ''' <summary>
    ''' ValidFromDate and ValidTillDate are not compared with each other anywhere here, so any pair
    ''' is written as given.
    ''' </summary>
    Private _mdtValidFromDate As Date
    Private _mdtValidTillDate As Date
    Private _msRemarks As String
    Private _miCreatedOfficeID As Integer
    ''' <summary>
    ''' Like _mbtModifiedByClsID and _mbtStatus, this is a Byte, so its range is 0 to 255. On load,
    ''' CByte throws for a stored value outside that range, and the error is raised out of
    ''' GetGISByID.
    ''' </summary>
    Private _mbtCreatedByClsID As Byte
    Private _miCreatedByID As Integer
    Private _mbtModifiedByClsID As Byte
    Private _miModifiedByID As Integer
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    Private _mbtStatus As Byte
    Private _miOrgID As Integer
#End Region

#Region "Public Objects"

    ''' <summary>
    ''' Each public write sets this to Nothing before it starts, so a value left by an earlier
    ''' failed call does not survive a later success.
    ''' </summary>
    Public VErr As VError

#End Region


#Region "Constructor"
    ''' <summary>
    ''' Every instance gets the same class, subclass and type identifiers, with SubTypeID fixed at
    ''' 0.
    ''' </summary>
    Public Sub New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDGIS
        SubTypeID = 0
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' This key is used in the WHERE clause of UpdateGIS_Table and DeleteGIS_Table. InsertGIS
    ''' ignores it and writes LeafID into the GISID column instead.
    ''' </summary>
    Public Property GISID() As Integer
        Get
            Return _miGISID
        End Get
        Set(ByVal Value As Integer)
            _miGISID = Value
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


    Public Property EmpClassID() As Integer
        Get
            Return _miEmpClassID
        End Get
        Set(ByVal Value As Integer)
            _miEmpClassID = Value
        End Set
    End Property
    Public Property CompRate() As String
        Get
            Return _msCompRate
        End Get
        Set(ByVal Value As String)
            _msCompRate = Value
        End Set
    End Property
    Public Property PremiumRate() As String
        Get
            Return _msPremiumRate
        End Get
        Set(ByVal Value As String)
            _msPremiumRate = Value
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

#Region "Methods"

    Public Enum STATUS_TYPE
        CREATE = 1
        UPDATE = 2
        [DELETE] = 3
    End Enum

#Region "Create"
    ''' <summary>
    ''' CreateRecord runs first and InsertGIS second, in one transaction, so a failure in either
    ''' rolls back both. VErr is cleared first, so on success it is Nothing.
    ''' </summary>
    Public Sub CreateGIS()
        Dim lbTransact As Boolean
        VErr = Nothing
        Try
            ' If BeginTransaction itself throws, lbTransact keeps its default of False, and that
            ' False is what RollBackTransaction then receives.
            lbTransact = BeginTransaction()
            CreateRecord()
            InsertGIS()
            CommitTransaction(lbTransact)
        Catch lex As Exception
            ' The raw message is logged before rollback and before it is mapped to an error
            ' number, so the log keeps detail that VErr loses.
            ErrorLog(Today, "GIS", "VRecordGIS", "Create GIS", lex.Message)
            RollBackTransaction(lbTransact)
            Dim llErrorNo As Long
            Dim lsErrorDesc As String
            VErr = New VError
            ' The whole exception message is compared with each constraint name. A message with
            ' any extra text around the name falls to ERROR_UNKNOWN, while the bare
            ' "FK_Record$GIS_Record$Misc" maps to ERROR_NO_SUCH_CLASS.
            Select Case lex.Message
                Case "FK_Record$GIS_Organisation"
                    llErrorNo = ERROR_NO_SUCH_ORGANISATION
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case "FK_Record$GIS_OrgPerson__Info_Created"
                    llErrorNo = ERROR_NO_SUCH_USER
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case "FK_Record$GIS_OrgPerson__Info_Modified"
                    llErrorNo = ERROR_NO_SUCH_USER
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case "FK_Record$GIS_Record$Location_Created"
                    llErrorNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case "FK_Record$GIS_Record$Location_Modified"
                    llErrorNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case "FK_Record$GIS_Record$Misc"
                    llErrorNo = ERROR_NO_SUCH_CLASS
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case Else
                    llErrorNo = ERROR_UNKNOWN
                    lsErrorDesc = GetErrorMessage(llErrorNo)
            End Select
            VErr.SetErrorMsg(llErrorNo, lsErrorDesc)
        Finally
        End Try

    End Sub
    ''' <summary>
    ''' LeafID is written into the GISID column, so LeafID must already hold the new id when this
    ''' runs; CreateGIS calls CreateRecord immediately before. Every column, including the created
    ''' and modified audit fields, comes from the current property values.
    ''' </summary>
    Private Sub InsertGIS()
        Dim lsSQL As String
        Try
            lsSQL = " INSERT INTO Record$GIS(GISID,CreatedOfficeID, EmpClassID, CompRate,PremiumRate,ValidFromDate, ValidTillDate,Remarks, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID, " & _
                    " CreatedOn,ModifiedOn,Status,OrgId) VALUES ( " & _
                     LeafID & " , " & _
                     CreatedOfficeID & ", " & _
                     EmpClassID & "," & _
                    GetQuote(CompRate, False) & " ," & _
                    GetQuote(PremiumRate, False) & "," & _
                    GetQuote(ValidFromDate, False) & _
                    ", " & GetQuote(ValidTillDate, False) & " , " & _
                    GetQuote(Remarks, False) & " , " & _
                     CreatedByClsID & " ," & _
                     CreatedByID & " , " & _
                     ModifiedByClsID & " , " & _
                     ModifiedByID & " , " & _
                    GetQuote(CreatedOn, False) & " , " & _
                    GetQuote(ModifiedOn, False) & " , " & _
                     Status & "," & _
                     OrgID & " )"
            AddData(lsSQL, "Record$GIS", "DataSource")
        Catch ex As Exception
            ' Err is filled by the Catch, so Err.Raise throws a new exception with the same
            ' number, source and description. The original exception object and its stack are not
            ' passed on. The description becomes the new Message, which is what CreateGIS matches
            ' against constraint names.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub
#End Region

#Region "Update"

    ''' <summary>
    ''' UpdateGIS_Table runs before UpdaeRecord, the reverse of the create order, inside one
    ''' transaction. Failures are mapped to VErr with the same constraint-name table as CreateGIS.
    ''' </summary>
    Public Sub UpdateGIS()
        Dim lbTransact As Boolean
        VErr = Nothing
        Try
            lbTransact = BeginTransaction()
            UpdateGIS_Table()
            UpdaeRecord()
            CommitTransaction(lbTransact)
        Catch lex As Exception
            ErrorLog(Today, "GIS", "VRecordGIS", "Create GIS", lex.Message)
            RollBackTransaction(lbTransact)
            Dim llErrorNo As Long
            Dim lsErrorDesc As String
            VErr = New VError
            Select Case lex.Message
                Case "FK_Record$GIS_Organisation"
                    llErrorNo = ERROR_NO_SUCH_ORGANISATION
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case "FK_Record$GIS_OrgPerson__Info_Created"
                    llErrorNo = ERROR_NO_SUCH_USER
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case "FK_Record$GIS_OrgPerson__Info_Modified"
                    llErrorNo = ERROR_NO_SUCH_USER
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case "FK_Record$GIS_Record$Location_Created"
                    llErrorNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case "FK_Record$GIS_Record$Location_Modified"
                    llErrorNo = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case "FK_Record$GIS_Record$Misc"
                    llErrorNo = ERROR_NO_SUCH_CLASS
                    lsErrorDesc = GetErrorMessage(llErrorNo)
                Case Else
                    llErrorNo = ERROR_UNKNOWN
                    lsErrorDesc = GetErrorMessage(llErrorNo)
            End Select
            VErr.SetErrorMsg(llErrorNo, lsErrorDesc)
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Rewrites the editable columns and the modified audit fields of the row whose GISID equals
    ''' the GISID property. CreatedOfficeID, the created audit fields and the key itself stay as
    ''' stored. If GISID still holds its default of 0, the WHERE clause matches only a row keyed 0.
    ''' </summary>
    Private Sub UpdateGIS_Table()
        Dim lsSQL As String
        Try
            lsSQL = "UPDATE Record$GIS SET EmpClassID = " & EmpClassID & ", " & _
                    " CompRate = " & GetQuote(CompRate, False) & ", " & _
                    " PremiumRate= " & GetQuote(PremiumRate, False) & ", " & _
                    " ValidFromDate = " & GetQuote(ValidFromDate, False) & " , " & _
                    " ValidTillDate = " & GetQuote(ValidTillDate, False) & " , " & _
                    " Remarks = " & GetQuote(Remarks, False) & ", " & _
                    "OrgID = " & OrgID & ", " & _
                    "ModifiedByClsID = " & ModifiedByClsID & ", " & _
                    "ModifiedByID= " & ModifiedByID & ", " & _
                    "ModifiedOn= " & GetQuote(ModifiedOn, False) & ", " & _
                    "Status = " & Status & _
                    " WHERE GISID= " & GISID & " "

            UpdateData(lsSQL, "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub


#End Region

#Region "Get"
    ''' <summary>
    ''' Returns Nothing when no row matches; a database failure is raised to the caller.
    ''' </summary>
    Public Function GetGISByID(ByVal piGISID As Integer) As VRecordGIS
        Dim lsSQL As String
        Dim ldtGIS As DataTable
        Dim lobjGIS As VRecordGIS
        Try

            lsSQL = "SELECT " & _
                    "GISID,CreatedOfficeID, EmpClassID, CompRate,PremiumRate,ValidFromDate, ValidTillDate,Remarks, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID, " & _
                    " CreatedOn,ModifiedOn,Status,OrgId" & _
                    " FROM Record$GIS " & _
                    " WHERE(GISID = " & piGISID & ")"
            ' Only the first table of the returned set is read.
            ldtGIS = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
            ' Rows.Count is converted to Boolean, so any nonzero count counts as found, and only
            ' the first row is then used.
            If ldtGIS.Rows.Count Then
                ' The result is a new object; the instance this is called on is not filled in.
                lobjGIS = New VRecordGIS
                Initialise_GIS(lobjGIS, ldtGIS)
                Return lobjGIS
            End If

        Catch Exp As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function


    ''' <summary>
    ''' A DBNull in any column makes its cast throw, and the error is raised to the caller.
    ''' </summary>
    Private Sub Initialise_GIS(ByRef pyGIS As VRecordGIS, ByVal pdtGIS As Object)
        ' Only Rows(0) is read. Because pdtGIS is typed Object, the Rows and Item calls are
        ' late-bound and resolved at run time.
        Try
            With pyGIS
                .CreatedOfficeID = CInt(pdtGIS.Rows(0).Item("CreatedOfficeID"))
                .EmpClassID = CInt(pdtGIS.Rows(0).Item("EmpClassID"))
                .CompRate = CStr(pdtGIS.Rows(0).Item("CompRate"))
                .PremiumRate = CStr(pdtGIS.Rows(0).Item("PremiumRate"))
                .ValidFromDate = CDate(pdtGIS.Rows(0).Item("ValidFromDate"))
                .ValidTillDate = CDate(pdtGIS.Rows(0).Item("ValidTillDate"))
                .CreatedByClsID = CByte(pdtGIS.Rows(0).Item("CreatedByClsID"))
                .Remarks = CStr(pdtGIS.Rows(0).Item("Remarks"))
                .CreatedByID = CInt(pdtGIS.Rows(0).Item("CreatedByID"))
                .CreatedOn = CDate(pdtGIS.Rows(0).Item("CreatedOn"))
                .ModifiedOn = CDate(pdtGIS.Rows(0).Item("ModifiedOn"))
                .ModifiedByClsID = CByte(pdtGIS.Rows(0).Item("ModifiedByClsID"))
                .ModifiedByID = CInt(pdtGIS.Rows(0).Item("ModifiedByID"))
                .Status = CByte(pdtGIS.Rows(0).Item("Status"))
                .OrgID = CInt(pdtGIS.Rows(0).Item("OrgId"))
                .GISID = CInt(pdtGIS.Rows(0).Item("GISID"))
                ' LeafID is set from GISID as well, matching InsertGIS, which stores LeafID as
                ' GISID. An object loaded here therefore carries the GISID that the update and
                ' delete statements filter on.
                .LeafID = CInt(pdtGIS.Rows(0).Item("GISID"))
            End With
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Sub

#End Region

#Region "Delete"

    ''' <summary>
    ''' The Record$GIS row is deleted before DeleteRecord runs, the reverse of the create order. The
    ''' Select Case below has only Case Else, so every failure becomes ERROR_UNKNOWN, and this
    ''' method makes no ErrorLog call.
    ''' </summary>
    Public Sub DeleteGIS()
        Dim lbTransact As Boolean
        VErr = Nothing
        Try
            lbTransact = BeginTransaction()
            DeleteGIS_Table()
            DeleteRecord()
            CommitTransaction(lbTransact)
        Catch lex As Exception
            RollBackTransaction(lbTransact)
            Dim llErrorNo As Long
            Dim lsErrorDesc As String
            VErr = New VError

            Select Case lex.Message
                Case Else
                    llErrorNo = ERROR_UNKNOWN
                    lsErrorDesc = GetErrorMessage(llErrorNo)
            End Select
            VErr.SetErrorMsg(llErrorNo, lsErrorDesc)
        Finally
        End Try
    End Sub

    Private Sub DeleteGIS_Table()
        Dim lsSQL As String
        Try
            ' Filters on the GISID property, not LeafID, so GISID must be set before DeleteGIS is
            ' called.
            lsSQL = "DELETE FROM Record$GIS WHERE GISID = " & GISID & " "
            DeleteData(lsSQL, "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try

    End Sub


#End Region

#End Region

#Region "GetInfo"

#Region "GetGIS"
    ''' <summary>
    ''' Returns the rows of one organisation, joined to Record$Misc for the class name, narrowed by
    ''' whichever optional filters are non-empty. If a list or sort argument fails its pattern, the
    ''' function returns Nothing without querying.
    ''' </summary>
    Public Function GetGIS(ByVal piOrgID As Long, Optional ByVal psGISID As String = "", Optional ByVal psEmpClassID As String = "", Optional ByVal psValidFromDate As String = "", Optional ByVal psValidTillDate As String = "", Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "RGIS.GISID", Optional ByVal pbSortOrder As Boolean = True) As DataTable
        Dim lsSQL As String
        Dim ldtGIS As New DataTable

        Try
            ' Lists may hold only digits, minus signs, spaces and commas. For example, "3, 7,12"
            ' passes and is spliced into IN (3, 7,12), while "3;7" fails. Empty lists skip the
            ' check and add no filter.
            Const lsListPattern As String = "^[-\d\s,]+$"
            If (psGISID <> "" AndAlso Not Regex.IsMatch(psGISID, lsListPattern)) _
                OrElse (psEmpClassID <> "" AndAlso Not Regex.IsMatch(psEmpClassID, lsListPattern)) _
                OrElse (psStatus <> "" AndAlso Not Regex.IsMatch(psStatus, lsListPattern)) _
                OrElse Not Regex.IsMatch(If(psSortOn, ""), "^[\w\.\s,]*$") Then
                Return Nothing
            End If

            ' The LEFT OUTER JOIN keeps rates whose EmpClassID has no matching Record$Misc row;
            ' their ClassName is then DBNull.
            lsSQL = "SELECT RGIS.GISID,RGIS.CreatedOfficeID, RGIS.EmpClassID, RGIS.CompRate,RGIS.PremiumRate,RGIS.ValidFromDate, RGIS.ValidTillDate,RGIS.Remarks, RGIS.CreatedByClsID, RGIS.CreatedByID, RGIS.ModifiedByClsID,RGIS.ModifiedByID, " & _
                    " RGIS.CreatedOn,RGIS.ModifiedOn,RGIS.Status,RGIS.OrgId,RMISC.MiscName AS ClassName " & _
                    " FROM Record$GIS RGIS LEFT OUTER JOIN Record$Misc RMISC " & _
                    " ON RGIS.EmpClassID = RMISC.MiscID " & _
                    " WHERE(RGIS.OrgId = " & piOrgID & ")"

            If psGISID <> "" Then
                lsSQL += " AND  RGIS.GISID  IN (" & psGISID & ")"
            End If
            If psEmpClassID <> "" Then
                lsSQL += " AND  RGIS.EmpClassID IN (" & psEmpClassID & ")"
            End If
            ' The date filters are not pattern-checked and go through GetQuote instead. Both are
            ' lower bounds: ValidFromDate and ValidTillDate must each be on or after the value
            ' given.
            If psValidFromDate <> "" Then
                lsSQL += " AND  RGIS.ValidFromDate >= (" & GetQuote(psValidFromDate, False) & ")"
            End If
            If psValidTillDate <> "" Then
                lsSQL += " AND  RGIS.ValidTillDate >= (" & GetQuote(psValidTillDate, False) & ")"
            End If
            If psStatus <> "" Then
                lsSQL += " AND  RGIS.Status IN (" & psStatus & ")"
            End If

            ' An empty psSortOn passes the check but leaves ORDER BY without a column. The query
            ' then fails, and the error is raised to the caller.
            lsSQL += " Order by " & psSortOn & "  "
            ' True appends "Asc" and False appends "DESC", so with the defaults the query ends
            ' "Order by RGIS.GISID  Asc".
            lsSQL &= IIf(pbSortOrder, "Asc", "DESC")

            ' A failed query is raised to the caller, unlike the write methods, which report
            ' through VErr.
            ldtGIS = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
            Return ldtGIS

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

#End Region

#End Region

#Region "IDisposable Members"
    ''' <summary>
    ''' Only finalization is suppressed; no field is released or cleared.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
