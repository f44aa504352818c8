Imports System.Text.RegularExpressions
Imports RALNETEC.Verification
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions
#Region "VRecordHoliday Class"
''' <summary>
''' Holds one Record$Holiday row. The inherited LeafID is the key used when inserting, and HolidayID
''' is the key used for update, delete and lookup.
''' </summary>
Public Class VRecordHoliday
    Inherits VRecord
    Implements IDisposable

    ''' <summary>
    ''' The Byte values stored in HolidayType. The enum is not referenced inside this class.
    ''' </summary>
    Public Enum HOLIDAY_TYPE
        STATE_GOV_DECLARED = 1
        STATE_GOV_OPTIOONAL = 2
        COLLECTOR_DECLARED = 3
        WEEKLY_OFF = 4
    End Enum

    ''' <summary>
    ''' The Status byte values. The enum is not referenced inside this class.
    ''' </summary>
    Public Enum STATUS_TYPE
        CREATE = 1
        UPDATE = 2
        DELETE = 3
    End Enum


    'mention the Class,SubClass & Type of the Record
    Private Const CnstClsIdVidya As Integer = 6
    ''' <summary>
    ''' Assigned to the inherited ClassID, SubClassID and TypeID in New.
    ''' </summary>
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDHoliday As Long = 15

    Private _miHolidayID As Integer
    Private _miCreatedOfficeID As Integer
    Private _mbtCreatedByClsID As Byte
    Private _miCreatedByID As Integer
    Private _mbtModifiedByClsID As Byte
    Private _miModifiedByID As Integer
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    Private _mbtStatus As Byte
    Private _mdtHolidayDate As Date
    Private _mbtLocationCriteria As Byte
    Private _miLocationID As Integer
    Private _msLocationName As String
    Private _mbtHolidayType As Byte
    Private _msCityName As String
    Private _msDescription As String
    Private _miOrgID As Integer
    ''' <summary>
    ''' Cleared when a create, update or delete starts and set when it fails, so a reused instance
    ''' holds Nothing after a success.
    ''' </summary>
    Public VErr As VError

    Public Sub New()
        'Assign the class,subclassand type for the Record
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDHoliday
        SubTypeID = 0
    End Sub

    Public Property HolidayID() As Integer
        Get
            Return _miHolidayID
        End Get
        Set(ByVal Value As Integer)
            _miHolidayID = Value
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

    Public Property LocationID() As Integer
        Get
            Return _miLocationID
        End Get
        Set(ByVal Value As Integer)
            _miLocationID = Value
        End Set
    End Property

    Public Property LocationName() As String
        Get
            Return _msLocationName
        End Get
        Set(ByVal Value As String)
            _msLocationName = Value
        End Set
    End Property

    Public Property HolidayType() As Byte
        Get
            Return _mbtHolidayType
        End Get
        Set(ByVal Value As Byte)
            _mbtHolidayType = Value
        End Set
    End Property

    Public Property LocationCriteria() As Byte
        Get
            Return _mbtLocationCriteria
        End Get
        Set(ByVal Value As Byte)
            _mbtLocationCriteria = Value
        End Set
    End Property

    Public Property HolidayDate() As Date
        Get
            Return _mdtHolidayDate
        End Get
        Set(ByVal Value As Date)
            _mdtHolidayDate = Value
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

    Public Property CityName() As String
        Get
            Return _msCityName
        End Get
        Set(ByVal Value As String)
            _msCityName = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _msDescription
        End Get
        Set(ByVal Value As String)
            _msDescription = Value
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
    ''' InsertHoliday writes LeafID as HolidayId, so it runs after CreateRecord inside the same
    ''' transaction. Failures are not re-raised and show up only through VErr.
    ''' </summary>
    Public Sub CreateHoliday()
        Dim lbFuncResult As Boolean
        VErr = Nothing
        Try
            ' The same flag goes to CommitTransaction or RollBackTransaction so both act on the
            ' transaction begun here.
            lbFuncResult = BeginTransaction()
            CreateRecord()
            InsertHoliday()
            CommitTransaction(lbFuncResult)
        Catch ex As Exception
            ' The log is written before the rollback, so the message is kept even if the rollback
            ' raises.
            Call ErrorLog(Today, "Religion", "VRecordReligion", "Create CreateRecord", ex.Message)
            RollBackTransaction(lbFuncResult)
            VErr = New VError
            Dim lsErrMsg As String
            Dim llErrNum As Long
            ' The whole exception message must equal a constraint name. Any other text, even one
            ' that contains the name, falls to error 1.
            Select Case ex.Message
                Case "FK_Record$Holiday_Organisation"
                    llErrNum = ERROR_NO_SUCH_ORGANISATION
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case "FK_Record$Holiday_Record$Location"
                    llErrNum = ERROR_NO_SUCH_OFFICE
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case "FK_Record$Holiday_OrgPerson__Info_Created"
                    llErrNum = ERROR_NO_SUCH_USER
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case "FK_Record$Holiday_OrgPerson__Info_Modified"
                    llErrNum = ERROR_NO_SUCH_USER
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case "FK_Record$Holiday_Record$Location_Created"
                    llErrNum = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case "FK_Record$Holiday_Record$Location_Modified"
                    llErrNum = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case Else
                    llErrNum = ERROR_UNKNOWN
                    lsErrMsg = GetErrorMessage(llErrNum)
            End Select
            VErr.SetErrorMsg(llErrNum, lsErrMsg)
        Finally

        End Try
    End Sub

    Private Sub InsertHoliday()
        Dim lsSql As String
        Try
            lsSql = " INSERT INTO Record$Holiday(HolidayId,CreatedOfficeID, HolidayDate, LocationCriteria,LocationID,LocationName,HolidayType,CityName,"
            lsSql = lsSql & " Description,CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID, "
            ' HolidayId is taken from LeafID, not from the HolidayID property, so a value set on
            ' HolidayID before creating is not written.
            lsSql = lsSql & " CreatedOn,ModifiedOn,Status,OrgId) VALUES ( " & LeafID & " , " & CreatedOfficeID & ", " & GetQuote(HolidayDate, False) & "," & LocationCriteria & ","
            ' A LocationID of 0 means no location and is stored as NULL, and Initialise_Holiday
            ' reads NULL back as 0, so 0 round-trips.
            lsSql = lsSql & IIf(LocationID = 0, "NULL", LocationID) & "," & GetQuote(LocationName, False) & ", "
            lsSql = lsSql & HolidayType & ", " & GetQuote(CityName, False) & "," & GetQuote(Description, False) & ", " & CreatedByClsID & " , " & CreatedByID & " , " & ModifiedByClsID & " , " & ModifiedByID & " , "
            lsSql = lsSql & GetQuote(CreatedOn, False) & " , " & GetQuote(ModifiedOn, False) & " , " & Status & "," & OrgID & " )"

            clsDataAccessFunctions.AddData(lsSql, "Record$Holiday", "DataSource")
        Catch ex As Exception
            ' Re-raises so the caller's Catch rolls back the transaction.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' The holiday row and the base record change inside one transaction, and any failure rolls
    ''' both back and is reported through VErr.
    ''' </summary>
    Public Sub UpdateHoliday()
        Dim lbFuncResult As Boolean
        VErr = Nothing
        Try
            lbFuncResult = BeginTransaction()
            UpdateHoliday_Table()
            UpdaeRecord()
            CommitTransaction(lbFuncResult)
        Catch ex As Exception
            Call ErrorLog(Today, "Religion", "VRecordReligion", "Create CreateRecord", ex.Message)
            RollBackTransaction(lbFuncResult)
            VErr = New VError
            Dim lsErrMsg As String
            Dim llErrNum As Long
            Select Case ex.Message
                Case "FK_Record$Holiday_Organisation"
                    llErrNum = ERROR_NO_SUCH_ORGANISATION
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case "FK_Record$Holiday_Record$Location"
                    llErrNum = ERROR_NO_SUCH_OFFICE
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case "FK_Record$Holiday_OrgPerson__Info_Created"
                    llErrNum = ERROR_NO_SUCH_USER
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case "FK_Record$Holiday_OrgPerson__Info_Modified"
                    llErrNum = ERROR_NO_SUCH_USER
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case "FK_Record$Holiday_Record$Location_Created"
                    llErrNum = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case "FK_Record$Holiday_Record$Location_Modified"
                    llErrNum = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErrMsg = GetErrorMessage(llErrNum)
                Case Else
                    llErrNum = ERROR_UNKNOWN
                    lsErrMsg = GetErrorMessage(llErrNum)
            End Select
            VErr.SetErrorMsg(llErrNum, lsErrMsg)
        Finally

        End Try
    End Sub

    Private Sub UpdateHoliday_Table()
        Dim lsSql As String
        Try
            ' Rows are matched on the HolidayID property. CreatedOfficeID, CreatedOn and the
            ' created-by fields are never changed by an update.
            lsSql = "UPDATE Record$Holiday " _
                  & "SET HolidayDate = " & GetQuote(HolidayDate, False) & ", " _
                  & " LocationCriteria = " & GetQuote(LocationCriteria, False) & ", " _
                  & " LocationID = " & IIf(LocationID = 0, "NULL", LocationID) & ", " _
                  & " LocationName = " & GetQuote(LocationName, False) & ", " _
                  & " HolidayType = " & HolidayType & " , " _
                  & " CityName = " & GetQuote(CityName, False) & ", Description = " & GetQuote(Description, False) & ", " _
                  & " OrgID = " & OrgID & ", ModifiedByClsID = " & ModifiedByClsID & ", ModifiedByID= " & ModifiedByID _
                  & ", ModifiedOn= " & GetQuote(ModifiedOn, False) & ", Status = " & Status _
                  & " WHERE HolidayID = " & HolidayID & " "
            clsDataAccessFunctions.UpdateData(lsSql, "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Fills and returns a new instance and leaves this one unchanged. It returns Nothing when no
    ''' row matches and raises the error when the query throws.
    ''' </summary>
    Public Function GetHolidayById(ByVal piHolidayID As Integer) As VRecordHoliday
        Dim lsSql As String
        Dim ldtHoliday As DataTable
        Dim plyHoliday As VRecordHoliday = Nothing


        Try
            lsSql = "SELECT HolidayID,CreatedOfficeID, HolidayDate,LocationCriteria,LocationID,LocationName, " _
                  & " HolidayType,CityName,Description,CreatedByClsID, " _
                  & " CreatedByID,ModifiedByClsID,ModifiedByID, " _
                  & " CreatedOn,ModifiedOn,Status,OrgId FROM Record$Holiday " _
                  & " WHERE(HolidayID = " & piHolidayID & ")"
            ldtHoliday = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            If ldtHoliday.Rows.Count <> 0 Then
                plyHoliday = New VRecordHoliday
                Initialise_Holiday(plyHoliday, ldtHoliday)
            End If
            Return plyHoliday
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Only the first row is read. A failed conversion stops filling and is raised to the caller.
    ''' </summary>
    Private Sub Initialise_Holiday(ByRef pyHoliday As VRecordHoliday, ByVal pdtHoliday As Object)
        Try
            With pyHoliday
                .CreatedOfficeID = pdtHoliday.Rows(0).Item("CreatedOfficeID")
                .HolidayDate = pdtHoliday.Rows(0).Item("HolidayDate")
                .LocationCriteria = pdtHoliday.Rows(0).Item("LocationCriteria")
                .LocationID = IIf(IsDBNull(pdtHoliday.Rows(0).Item("LocationID")), 0, pdtHoliday.Rows(0).Item("LocationID"))
                .LocationName = pdtHoliday.Rows(0).Item("LocationName")
                .HolidayType = pdtHoliday.Rows(0).Item("HolidayType")
                .CityName = pdtHoliday.Rows(0).Item("CityName")
                .Description = pdtHoliday.Rows(0).Item("Description")
                .CreatedByClsID = pdtHoliday.Rows(0).Item("CreatedByClsID")
                .CreatedByID = pdtHoliday.Rows(0).Item("CreatedByID")
                .CreatedOn = pdtHoliday.Rows(0).Item("CreatedOn")
                .ModifiedOn = pdtHoliday.Rows(0).Item("ModifiedOn")
                .ModifiedByClsID = pdtHoliday.Rows(0).Item("ModifiedByClsID")
                .ModifiedByID = pdtHoliday.Rows(0).Item("ModifiedByID")
                .Status = pdtHoliday.Rows(0).Item("Status")
                .OrgID = pdtHoliday.Rows(0).Item("OrgId")
                ' HolidayID and the inherited LeafID come from the same column so that both refer
                ' to the same row.
                .HolidayID = pdtHoliday.Rows(0).Item("HolidayID")
                .LeafID = pdtHoliday.Rows(0).Item("HolidayID")
            End With
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' The holiday row is removed before the base record. Every failure maps to error 1 and no
    ''' error log is written.
    ''' </summary>
    Public Sub DeleteHoliday()
        Dim lbFuncResult As Boolean
        VErr = Nothing
        Try
            lbFuncResult = BeginTransaction()
            DeleteHoliday_Table()
            DeleteRecord()
            CommitTransaction(lbFuncResult)
        Catch ex As Exception
            RollBackTransaction(lbFuncResult)
            VErr = New VError
            Dim lsErrMsg As String
            Dim llErrNum As Long
            llErrNum = ERROR_UNKNOWN
            lsErrMsg = GetErrorMessage(llErrNum)
            VErr.SetErrorMsg(llErrNum, lsErrMsg)
        Finally

        End Try
    End Sub

    Private Sub DeleteHoliday_Table()
        Dim lsSql As String
        Try
            lsSql = "DELETE FROM Record$Holiday " _
                  & " WHERE HolidayID = " & HolidayID & " "
            clsDataAccessFunctions.DeleteData(lsSql, "DataSource")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Allows only digits, commas, whitespace and hyphens, so "1, 2,3" passes and "1;2" throws
    ''' ArgumentException. Nothing or empty is returned unchanged.
    ''' </summary>
    Private Shared Function CheckSqlList(ByVal psValue As String) As String
        If psValue Is Nothing OrElse psValue.Length = 0 Then Return psValue
        If Not Regex.IsMatch(psValue, "^[0-9,\s\-]*$") Then
            Throw New ArgumentException("Invalid filter value.")
        End If
        Return psValue
    End Function

    ''' <summary>
    ''' Allows letters, digits, underscore, comma, dot and whitespace, so "HolidayDate, CityName"
    ''' passes. An empty value passes too, so the caller must supply a column for the ORDER BY.
    ''' </summary>
    Private Shared Function CheckSqlSort(ByVal psValue As String) As String
        If psValue Is Nothing OrElse psValue.Length = 0 Then Return psValue
        If Not Regex.IsMatch(psValue, "^[A-Za-z0-9_,\.\s]*$") Then
            Throw New ArgumentException("Invalid sort column.")
        End If
        Return psValue
    End Function

    ''' <summary>
    ''' OrgId is always filtered, and each non-empty option adds one AND clause. List options are
    ''' comma-separated, so psHolidayType "1,3" gives HolidayType IN (1,3). Any error, including a
    ''' rejected filter, is raised to the caller.
    ''' </summary>
    Public Function GetHoliday(ByVal piOrgID As Long, Optional ByVal psHolidayID As String = "", Optional ByVal psFromHolidayDate As String = "", Optional ByVal psToHolidayDate As String = "", Optional ByVal psLocationCriteria As String = "", Optional ByVal psLocationID As String = "", Optional ByVal psLocationName As String = "", Optional ByVal psHolidayType As String = "", Optional ByVal psCityName As String = "", Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "HolidayDate", Optional ByVal pbSortOrder As Boolean = True, Optional ByVal psMonth As String = "", Optional ByVal psYear As String = "") As DataTable
        Dim lsSql As String
        Dim ldtHoliday As DataTable
        ldtHoliday = New DataTable

        Try
            lsSql = "SELECT HolidayID,CreatedOfficeID, HolidayDate,LocationCriteria,LocationID,LocationName, " _
                 & " HolidayType,CityName,Description,CreatedByClsID, " _
                 & " CreatedByID,ModifiedByClsID,ModifiedByID, " _
                 & " CreatedOn,ModifiedOn,Status,OrgId FROM Record$Holiday " _
                 & " WHERE(OrgId = " & piOrgID & ")"
            If psHolidayID <> "" Then
                lsSql = lsSql & " AND  HolidayID IN (" & CheckSqlList(psHolidayID) & ")"
            End If
            If psFromHolidayDate <> "" Then
                ' Both date bounds are inclusive.
                lsSql = lsSql & " AND  HolidayDate >= (" & GetQuoteForIn(psFromHolidayDate) & ")"
            End If
            If psToHolidayDate <> "" Then
                lsSql = lsSql & " AND  HolidayDate <= (" & GetQuoteForIn(psToHolidayDate) & ")"
            End If
            If psLocationCriteria <> "" Then
                lsSql = lsSql & " AND  LocationCriteria IN (" & CheckSqlList(psLocationCriteria) & ")"
            End If
            If psLocationID <> "" Then
                lsSql = lsSql & " AND  LocationID IN (" & CheckSqlList(psLocationID) & ")"
            End If
            If psLocationName <> "" Then
                lsSql = lsSql & " AND  LocationName IN (" & GetQuoteForIn(psLocationName) & ")"
            End If
            If psHolidayType <> "" Then
                lsSql = lsSql & " AND  HolidayType IN (" & CheckSqlList(psHolidayType) & ")"
            End If
            If psCityName <> "" Then
                lsSql = lsSql & " AND  CityName IN (" & GetQuoteForIn(psCityName) & ")"
            End If
            If psStatus <> "" Then
                lsSql = lsSql & " AND  Status IN (" & CheckSqlList(psStatus) & ")"
            End If
            If psMonth <> "" Then
                ' psMonth and psYear are numeric lists checked like the other list filters.
                lsSql = lsSql & " AND " & DBUser & "getDATEPART('m', HolidayDate) IN (" & CheckSqlList(psMonth) & ")"
            End If
            If psYear <> "" Then
                lsSql = lsSql & " AND " & DBUser & "getDATEPART('yy', HolidayDate) IN (" & CheckSqlList(psYear) & ")"
            End If
            lsSql = lsSql & " Order by " & CheckSqlSort(psSortOn) & "  "
            ' pbSortOrder True sorts ascending and False sorts descending.
            lsSql = lsSql & IIf(pbSortOrder = True, "Asc", "DESC")
            ldtHoliday = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            Return ldtHoliday
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' On any error the exception is logged and swallowed, and the function returns the default
    ''' Date value rather than raising.
    ''' </summary>
    Public Function GetNextWorkingDay(ByVal startDate As Date, ByVal NoofDays As Integer) As Date
        Dim lsSQL As String
        Dim liAdjDays As Integer
        Dim ldtDueDate As Date
        Dim ldtNewDate As Date
        Dim lsDBType As String
        Dim llrows As Integer
        Dim liHour As Integer
        Dim lsSQL1 As String
        Dim ldtSDate As Date
        Dim ldtSDate1 As Date
        Dim loDs As DataSet
        Dim loDs1 As DataSet
        Dim llTotCount As Integer
        Dim liNoofDays As Integer
        Try
            ' Upper-cased so the type matches whatever case the data source reports.
            lsDBType = UCase(GetDataSourceType())
            Select Case lsDBType
                Case "ORACLE"
                    ' The target is start plus NoofDays, shifted by the holiday count getHoliday
                    ' returns, then checked by isWorkingDay. For example, 1 Mar + 5 = 6 Mar, and a
                    ' count of 2 gives 8 Mar.
                    ldtSDate = DateAdd(DateInterval.Day, NoofDays, startDate)
                    ' Dates go into the SQL as 'yyyy-MM-dd HH:mm:ss'. Oracle needs FROM dual for a
                    ' table-less SELECT, which is why Case Else leaves it out.
                    lsSQL = " select " & DBUser & "getHoliday(" & GetQuote(startDate, False) & "," & GetQuote(ldtSDate, False) & ") FROM dual"
                    liAdjDays = GetValue(lsSQL, "DataSource")
                    ldtSDate = DateAdd(DateInterval.Day, liAdjDays, ldtSDate)
                    lsSQL = " select " & DBUser & "isWorkingDay(" & GetQuote(ldtSDate, False) & ") FROM dual "
                    ldtDueDate = GetValue(lsSQL, "DataSource")
                Case "DB2"
                    ldtSDate = DateAdd(DateInterval.Day, NoofDays, startDate)
                    ldtNewDate = DateAdd(DateInterval.Day, NoofDays + 1, startDate)
                    liHour = Hour(startDate)
                    ' Between 13:00 and 20:59 the count window ends one day later (NoofDays + 1).
                    ' For example, a start of 1 Mar 14:00 with NoofDays 5 counts up to 7 Mar 14:00
                    ' instead of 6 Mar.
                    If liHour > 12 And liHour < 21 Then
                        ' The dates are written as 'yyyy-MM-dd HH:mm:ss', which the TO_DATE mask
                        ' reads.
                        lsSQL1 = "Select count(HolidayDate) as TotalCount From Record$Holiday where BpamsLorretorDate(Replace(HolidayDate,'1/1/1900 12:00:00','1/1/1900 12:00:00 PM'))>= " & " TO_DATE(" & GetQuote(startDate, False) & ",'YYYY-MM-DD HH24:MI:SS') " & " and BpamsLorretorDate(Replace(HolidayDate,'1/1/1900 12:00:00','1/1/1900 12:00:00 PM'))<= " & " TO_DATE(" & GetQuote(ldtNewDate, False) & ",'YYYY-MM-DD HH24:MI:SS') "
                    Else
                        lsSQL1 = "Select count(HolidayDate) as TotalCount From Record$Holiday where BpamsLorretorDate(Replace(HolidayDate,'1/1/1900 12:00:00','1/1/1900 12:00:00 PM'))>= " & " TO_DATE(" & GetQuote(startDate, False) & ",'YYYY-MM-DD HH24:MI:SS') " & " and BpamsLorretorDate(Replace(HolidayDate,'1/1/1900 12:00:00','1/1/1900 12:00:00 PM'))<= " & " TO_DATE(" & GetQuote(ldtSDate, False) & ",'YYYY-MM-DD HH24:MI:SS') "

                    End If
                    loDs = GetData(lsSQL1, "", Nothing, "DataSource")
                    ' If the count returns no row, llTotCount stays 0 and the plain target date is
                    ' used.
                    If loDs.Tables(0).Rows.Count > 0 Then
                        llTotCount = loDs.Tables(0).Rows(0).Item("TotalCount")
                    End If
                    If llTotCount > 0 Then
                        If liHour > 12 And liHour < 21 Then
                            ldtSDate1 = ldtNewDate
                            ldtNewDate = DateAdd(DateInterval.Day, llTotCount, ldtNewDate)
                        Else
                            ldtSDate1 = ldtSDate
                            ldtNewDate = DateAdd(DateInterval.Day, llTotCount, ldtSDate)
                        End If
                        liNoofDays = 1
                        ' Each pass counts holidays in the stretch just added, after the end of the
                        ' window counted before, and pushes the end date forward by that many days,
                        ' repeating until a stretch holds none.
                        ' For example, 2 holidays extend by 2 days, 1 more in those extends by 1,
                        ' and 0 stops the loop.
                        While liNoofDays <> 0
                            lsSQL1 = "Select count(HolidayDate) as TotalCount From Record$Holiday where BpamsLorretorDate(Replace(HolidayDate,'1/1/1900 12:00:00','1/1/1900 12:00:00 PM'))> " & " TO_DATE(" & GetQuote(ldtSDate1, False) & ",'YYYY-MM-DD HH24:MI:SS') " & " and BpamsLorretorDate(Replace(HolidayDate,'1/1/1900 12:00:00','1/1/1900 12:00:00 PM'))<= " & " TO_DATE(" & GetQuote(ldtNewDate, False) & ",'YYYY-MM-DD HH24:MI:SS') "

                            loDs1 = GetData(lsSQL1, "", Nothing, "DataSource")
                            ' llrows adds up every extension's count and is only added to
                            ' llTotCount once the loop ends.
                            llrows = llrows + loDs1.Tables(0).Rows(0).Item("TotalCount")
                            ' COUNT always returns exactly one row, so Rows(0) exists on every
                            ' pass, and the loop ends on the first pass that counts zero.
                            liNoofDays = loDs1.Tables(0).Rows(0).Item("TotalCount")
                            ldtSDate1 = ldtNewDate
                            If liNoofDays > 0 Then
                                ldtNewDate = DateAdd(DateInterval.Day, liNoofDays, ldtSDate1)
                            End If
                            loDs1 = Nothing
                        End While
                        llTotCount = llTotCount + llrows
                        ' The final due date is the first plain target shifted by every holiday
                        ' counted, the extensions included.
                        ldtNewDate = DateAdd(DateInterval.Day, llTotCount, ldtSDate)
                        ldtDueDate = ldtNewDate
                    Else
                        ldtDueDate = ldtSDate
                    End If
                    ' Only the DB2 branch returns here; the other branches reach the Return after
                    ' End Select.
                    Return ldtDueDate
                Case Else
                    ldtSDate = DateAdd(DateInterval.Day, NoofDays, startDate)
                    lsSQL = " select " & DBUser & "getHoliday(" & GetQuote(startDate, False) & "," & GetQuote(ldtSDate, False) & ")"
                    liAdjDays = GetValue(lsSQL, "DataSource")
                    ldtSDate = DateAdd(DateInterval.Day, liAdjDays, ldtSDate)
                    lsSQL = " select " & DBUser & "isWorkingDay(" & GetQuote(ldtSDate, False) & ") "
                    ldtDueDate = GetValue(lsSQL, "DataSource")
            End Select
            Return ldtDueDate
        Catch ex As Exception
            RALNETEC.DataAccess.clsFunctions.ErrorLog(Today, "CoServer", "VRecordHoliday", "GetNextWorkingDay", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Nothing is released here. It only suppresses finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub

End Class
#End Region
