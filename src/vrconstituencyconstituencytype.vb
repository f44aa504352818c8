' Manages one row of Record$Constituency_Types together with the inherited constituency record it
' belongs to. The constructor fixes the base-class identifiers, and the properties hold the row's
' values. Create, Update and Delete each begin a transaction, write this table, the inherited
' record and the location in a fixed order, and then commit. On failure they roll back and report
' through VErr rather than raising. The reads return a filtered list, a single row loaded into a
' new instance, or a find-or-create by name. ConstituencyTypeID is the inherited LeafID, which
' ties this row to the base record.
Imports RALNETEC.DataAccess
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions

Public Class VRConstituencyConstituencyType : Inherits VRecordConstituency : Implements IDisposable

    ''' <summary>
    ''' The constructor copies these four constants into the inherited ClassID, SubClassID, TypeID
    ''' and SubTypeID, so every instance starts with the same classification.
    ''' </summary>
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDConstituency As Long = 11
    Private Const CnstSubTypeIDConstituencyType As Long = 1

    Private _miConstituencyTypeID As Integer
    Private _miCreatedOfficeId As Integer
    Private _mbtConstituencyTypeNo As Byte
    Private _msConstituencyTypeName As String
    Private _mbtConstituencyType As Byte
    Private _miOrgID As Integer
    Private _mdtCreatedOn As DateTime
    Private _mdtModifiedOn As DateTime
    '------------------------------------------------
    ' Class level Variables
    '-------------------------------------------------
    Private _msDistrictNames As String

    ''' <summary>
    ''' LOK_SABHA is 1 and the members after it are numbered 2 to 4 by implicit increment. The class
    ''' keeps the chosen value in the Byte ConstituencyType property, not in this enum.
    ''' </summary>
    Enum CONSTITUENCY_TYPE
        LOK_SABHA = 1
        RAJYA_SABHA
        VIDHAN_SABHA
        VIDHAN_PARISHAD
    End Enum

    ''' <summary>
    ''' A failure while setting the identifiers is only logged, so construction never throws.
    ''' </summary>
    Public Sub New()

        Try
            ClassID = CnstClsIdVidya
            SubClassID = CnstSubClassIDRecord
            TypeID = CnstTypeIDConstituency
            '------------------------------
            ' At the time of create SubTypeID is Constituency Type.
            ' SubTypeID of Constituency would be assigned in subsequent 
            ' update calls.
            '------------------------------
            SubTypeID = CnstSubTypeIDConstituencyType

        Catch ex As Exception
            ErrorLog(Today, "Constituency", "VRConstituencyConstituencyType ", "new", ex.Message)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Reads and writes the inherited LeafID, so this property is always the same value that the
    ''' INSERT, UPDATE and DELETE statements use.
    ''' </summary>
    Public Property ConstituencyTypeID() As Integer
        Get
            Return LeafID
        End Get
        Set(ByVal Value As Integer)
            LeafID = Value
        End Set
    End Property
    Public Property CreatedOfficeId() As Integer
        Get
            CreatedOfficeId = _miCreatedOfficeId
        End Get
        Set(ByVal Value As Integer)
            _miCreatedOfficeId = Value
        End Set
    End Property
    Public Property ConstituencyTypeNo() As Byte
        Get
            ConstituencyTypeNo = _mbtConstituencyTypeNo
        End Get
        Set(ByVal Value As Byte)
            _mbtConstituencyTypeNo = Value
        End Set
    End Property

    Public Property ConstituencyTypeName() As String
        Get
            ConstituencyTypeName = _msConstituencyTypeName
        End Get
        Set(ByVal Value As String)
            _msConstituencyTypeName = Value
        End Set
    End Property

    Public Property ConstituencyType() As Byte
        Get
            ConstituencyType = _mbtConstituencyType
        End Get
        Set(ByVal Value As Byte)
            _mbtConstituencyType = Value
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
    Public Property CreatedOn() As DateTime
        Get
            Return _mdtCreatedOn
        End Get
        Set(ByVal Value As DateTime)
            _mdtCreatedOn = Value
        End Set
    End Property
    Public Property ModifiedOn() As DateTime
        Get
            Return _mdtModifiedOn
        End Get
        Set(ByVal Value As DateTime)
            _mdtModifiedOn = Value
        End Set
    End Property
    Public Property DistrictNames() As String
        Get
            Return _msDistrictNames
        End Get
        Set(ByVal Value As String)
            _msDistrictNames = Value
        End Set
    End Property
    '*****************************************************
    '* Create ConstituencyType
    '* First Create Constituency then ConstituencyType
    '*****************************************************
    Public Sub CreateConstituencyType()
        Dim lsSQL As String
        Dim bBeginTransactionCalled As Boolean

        ' VErr is cleared here and set only in the Catch, so a VErr of Nothing after the call
        ' means the create went through; errors never reach the caller as exceptions.
        VErr = Nothing
        Try


            ' The flag returned here is handed to both CommitTransaction and RollBackTransaction.
            bBeginTransactionCalled = BeginTransaction()

            ' The base constituency is created before the duplicate check and the INSERT, so the
            ' row below takes whatever LeafID holds after this call. A duplicate found later still
            ' ends in RollBackTransaction after this call has already run.
            CreateConstituency()

            '------------------------------------
            ' Check before Duplicate ConstituencyCode
            '------------------------------------

            If DuplicateName(ConstituencyTypeName) Then
                Throw (New System.Exception("'ERROR_DUPLICATE_CONSTITUENCYNAME'"))
            End If
            ' Values are concatenated into the statement, with text and dates passed through
            ' GetQuote. ConstituencyTypeNo and ConstituencyTypeName go into the ConstituencyNo and
            ' ConstituencyName columns, so the column list and the VALUES list must stay in the
            ' same order.
            lsSQL = "INSERT INTO Record$Constituency_Types" & _
                    "(ConstituencyTypeID, CreatedOfficeId, " & _
                    " ConstituencyNo,ConstituencyName,District,ConstituencyType,OrgID, " & _
                    "CreatedOn,ModifiedOn) VALUES (" & LeafID & " " & _
                    " , " & CreatedOfficeId & " , " & _
                    ConstituencyTypeNo & ", " & GetQuote(ConstituencyTypeName) & ", " & _
                    GetQuote(DistrictNames) & ", " & _
                    ConstituencyType & ", " & OrgID & ", " & _
                     GetQuote(CreatedOn) & ", " & _
                GetQuote(ModifiedOn) & " )"

            AddData(lsSQL, "Record$Constituency_Types")
            '------------------------------------
            ' Create instance of Location associated with Constituency
            '------------------------------------
            InsertLocation()

            ' InsertLocation runs before the commit, so a failure there leads to
            ' RollBackTransaction instead of CommitTransaction.
            CommitTransaction(bBeginTransactionCalled)

        Catch ex As Exception

            ErrorLog(Today, "Get Connetion", "ModConnection", "ConnectionString", ex.Message)
            RollBackTransaction(bBeginTransactionCalled)
            Dim errNum As Long
            Dim errDesc As String
            VErr = New VError
            ' Each case compares the whole exception message with a constraint name. Only a
            ' message that equals one of these names gets a specific code; anything else becomes
            ' ERROR_UNKNOWN.
            Select Case ex.Message
                Case "FK_Record$Constituency_Types_Organisation"
                    errNum = ERROR_NO_SUCH_ORGANISATION
                    errDesc = GetErrorMessage(errNum)
                Case "FK_Record$Constituency_Types_Record$Location"
                    errNum = ERROR_NO_SUCH_LOCATION_EXIST
                    errDesc = GetErrorMessage(errNum)
                Case "ERROR_DUPLICATE_CONSTITUENCYNAME"
                    errNum = ERROR_UNKNOWN
                    errDesc = GetErrorMessage(errNum)
                Case Else
                    errNum = ERROR_UNKNOWN
                    errDesc = GetErrorMessage(errNum)
            End Select
            VErr.SetErrorMsg(errNum, errDesc)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Returns one organisation's rows, narrowed by each filter that is not empty; an empty filter
    ''' adds no condition. The ID, number and type filters take comma-separated integers, so "2, 4"
    ''' becomes IN (2,4). The Catch is empty, so any failure returns Nothing instead of a table,
    ''' including a bad filter or sort column.
    ''' </summary>
    Public Function GetConstituencyType(ByVal plOrgID As Long, _
                                     Optional ByVal psConstituencyTypeID As String = "", _
                                     Optional ByVal psConstituencyTypeNo As String = "", _
                                     Optional ByVal psConstituencyTypeName As String = "", _
                                     Optional ByVal psConstituencyType As String = "", _
                                     Optional ByVal psSortOn As String = "ConstituencyName", _
                                     Optional ByVal pbSortOrder As Boolean = True) As DataTable

        Dim lsSQL As String

        Try
            lsSQL = "SELECT ConstituencyTypeID,CreatedOfficeId, " & _
                    " ConstituencyNo, ConstituencyName, " & _
                    " ConstituencyType,District,OrgID,CreatedOn,ModifiedOn " & _
                    "FROM Record$Constituency_Types " & _
                    "WHERE" & _
                    "(OrgID = " & plOrgID & ")"
            ' ToIntegerList turns each item into a parsed integer before it is added to the SQL
            ' text.
            If Not psConstituencyTypeID = "" Then
                lsSQL = lsSQL & " AND   ConstituencyTypeID IN (" & ToIntegerList(psConstituencyTypeID) & ")"
            End If

            If Not psConstituencyTypeNo = "" Then
                lsSQL = lsSQL & " AND  ConstituencyNo IN (" & ToIntegerList(psConstituencyTypeNo) & ")"
            End If
            If Not psConstituencyTypeName = "" Then
                lsSQL = lsSQL & " AND  ConstituencyName IN (" & clsFunctions.GetQuoteForIn(psConstituencyTypeName) & ")"
            End If
            If Not psConstituencyType = "" Then
                lsSQL = lsSQL & " AND  ConstituencyType IN (" & ToIntegerList(psConstituencyType) & ")"
            End If
            ' SortColumn maps the request to a known column name, so only a listed column reaches
            ' the ORDER BY. A pbSortOrder of True gives Asc and False gives DESC.
            lsSQL = lsSQL & " Order by " & _
                SortColumn(psSortOn) & "  "
            lsSQL = lsSQL & _
                 IIf(pbSortOrder, "Asc", "DESC")
            GetConstituencyType = GetData(lsSQL).Tables(0)

        Catch ex As Exception


        Finally

        End Try
    End Function
    ''' <summary>
    ''' No As clause, so the return type is Object. Returns Nothing when no row matches; a failed
    ''' query or load is raised. District is not selected, so DistrictNames stays unset on the result.
    ''' </summary>
    Public Function GetConstituencytypeByID(ByVal plConstituencyTypeID As Long)

        Dim lsSQL As String
        Dim rsConstituencyType As DataTable
        Dim lyConstituencyType As VRConstituencyConstituencyType

        Try
            lsSQL = "SELECT ConstituencyTypeID,CreatedOfficeId, " & _
                    " ConstituencyNo, ConstituencyName, " & _
                    " ConstituencyType,OrgID,CreatedOn,ModifiedOn " & _
                    "FROM Record$Constituency_Types " & _
                    "WHERE" & _
                    "(ConstituencyTypeID = " & plConstituencyTypeID & ")"
            rsConstituencyType = GetData(lsSQL).Tables(0)

            ' Any row count other than zero converts to True, and only the first row is loaded.
            If rsConstituencyType.Rows.Count Then
                lyConstituencyType = New VRConstituencyConstituencyType
                Initialise_ConstituencyType(lyConstituencyType, rsConstituencyType)
            End If

            ' When no row matched, the variable is never assigned and Nothing is returned.
            Return lyConstituencyType

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally


        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as create, but the base constituency is updated after this row.
    ''' DuplicateName leaves out this row's own ID, so saving an unchanged name does not count as a
    ''' duplicate. CreatedOn and CreatedOfficeId are not in the SET list and keep their stored
    ''' values.
    ''' </summary>
    Public Sub UpdateConstituencyType()
        Dim lsSQL As String
        Dim bBeginTransactionCalled As String

        VErr = Nothing
        Try

            bBeginTransactionCalled = BeginTransaction()
            If DuplicateName(ConstituencyTypeName) Then Throw New Exception("ERROR_DUPLICATE_CONSTITUENCYNAME")
            lsSQL = "UPDATE Record$Constituency_Types  " & _
                                 "SET ConstituencyNo = " & ConstituencyTypeNo & ", " & _
                                "ConstituencyName= " & clsFunctions.GetQuote(ConstituencyTypeName) & ", " & _
                                 " ConstituencyType = " & ConstituencyType & ", " & _
                                "OrgID = " & OrgID & ", " & _
                                "District = " & clsFunctions.GetQuote(DistrictNames) & ", " & _
                                "ModifiedOn = " & clsFunctions.GetQuote(ModifiedOn) & _
                                    " WHERE ConstituencyTypeID = " & ConstituencyTypeID & " "

            UpdateData(lsSQL)
            UpdateConstituency()
            ' InsertLocation is called on update as well as on create, before the commit.
            InsertLocation()

            CommitTransaction(bBeginTransactionCalled)

        Catch ex As Exception

            ErrorLog(Today, "Get Connetion", "ModConnection", "ConnectionString", ex.Message)
            RollBackTransaction(bBeginTransactionCalled)
            Dim errNum As Long
            Dim errDesc As String
            VErr = New VError
            Select Case ex.Message
                Case "FK_Record$Constituency_Types_Organisation"
                    errNum = ERROR_NO_SUCH_ORGANISATION
                    errDesc = GetErrorMessage(errNum)
                Case "FK_Record$Constituency_Types_Record$Location"
                    errNum = ERROR_NO_SUCH_LOCATION_EXIST
                    errDesc = GetErrorMessage(errNum)
                Case "ERROR_DUPLICATE_CONSTITUENCYNAME"
                    errNum = ERROR_DUPLICATE_NAME
                    errDesc = GetErrorMessage(errNum)
                Case Else
                    errNum = ERROR_UNKNOWN
                    errDesc = GetErrorMessage(errNum)
            End Select
            VErr.SetErrorMsg(errNum, errDesc)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Deletes the type row first, then the inherited record, then the location, all between one
    ''' begin and one commit. If a constituency member still refers to this type, the foreign key
    ''' stops the delete. That message maps to ERROR_REFERENCE_WITH_CONSTITUENCYMEMBER, and the
    ''' transaction is rolled back.
    ''' </summary>
    Public Sub DeleteConstituencyType()
        Dim lsSQL As String
        Dim bBeginTransactionCalled As Boolean

        VErr = Nothing
        Try
            bBeginTransactionCalled = BeginTransaction()
            lsSQL = "DELETE FROM Record$Constituency_Types " & _
                "WHERE ConstituencyTypeID = " & ConstituencyTypeID & ""
            DeleteData(lsSQL)
            DeleteRecord()
            DeleteLocation()
            CommitTransaction(bBeginTransactionCalled)

        Catch ex As Exception
            ErrorLog(Today, "Get Connetion", "ModConnection", "ConnectionString", ex.Message)

            RollBackTransaction(bBeginTransactionCalled)
            Dim errNum As Long
            Dim errDesc As String
            VErr = New VError
            Select Case ex.Message
                Case "FK_Record$Constituency_Types_Organisation"
                    errNum = ERROR_NO_SUCH_ORGANISATION
                    errDesc = GetErrorMessage(errNum)
                Case "FK_Record$Constituency_Types_Record$Location"
                    errNum = ERROR_NO_SUCH_LOCATION_EXIST
                    errDesc = GetErrorMessage(errNum)
                Case "ERROR_DUPLICATE_CONSTITUENCYNAME"
                    errNum = ERROR_DUPLICATE_NAME
                    errDesc = GetErrorMessage(errNum)
                Case "FK_Record$Constituency_Member_Record$Constituency_Types"
                    errNum = ERROR_REFERENCE_WITH_CONSTITUENCYMEMBER
                    errDesc = GetErrorMessage(errNum)
                Case Else
                    errNum = ERROR_UNKNOWN
                    errDesc = GetErrorMessage(errNum)
            End Select
            VErr.SetErrorMsg(errNum, errDesc)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Copies the first row of the table into the given instance. The table must have at least one
    ''' row with non-null values, because each conversion throws on DBNull and the Catch re-raises.
    ''' District is not read here.
    ''' </summary>
    Private Sub Initialise_ConstituencyType(ByRef pyConstituencyType As VRConstituencyConstituencyType, _
                                            ByVal pdtConstituencyType As DataTable)

        Try
            With pyConstituencyType
                .ConstituencyTypeNo = CByte(pdtConstituencyType.Rows(0)("ConstituencyNo"))
                .ConstituencyTypeName = CStr(pdtConstituencyType.Rows(0)("ConstituencyName"))
                .ConstituencyType = CByte(pdtConstituencyType.Rows(0)("ConstituencyType"))
                .CreatedOn = CDate(pdtConstituencyType.Rows(0)("CreatedOn"))
                .ModifiedOn = CDate(pdtConstituencyType.Rows(0)("ModifiedOn"))
                .CreatedOfficeId = CInt(pdtConstituencyType.Rows(0)("CreatedOfficeId"))
                .ConstituencyTypeID = pdtConstituencyType.Rows(0)("ConstituencyTypeID")
                .OrgID = CInt(pdtConstituencyType.Rows(0)("OrgID"))
                .ConstituencyTypeID = CInt(pdtConstituencyType.Rows(0)("ConstituencyTypeID"))

                ' FillLocation is called on the loaded instance only after its ConstituencyTypeID
                ' has been set from the row.
                .FillLocation()
            End With

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Splits the text on commas, then trims each item, parses it as an Integer and rejoins the
    ''' list, so " 7, 12" becomes "7,12". An empty item, a non-number or a value outside Integer
    ''' range throws FormatException or OverflowException.
    ''' </summary>
    Private Function ToIntegerList(ByVal psList As String) As String
        Dim lsItems() As String = psList.Split(","c)
        Dim i As Integer
        For i = 0 To lsItems.Length - 1
            lsItems(i) = CStr(Integer.Parse(lsItems(i).Trim()))
        Next
        Return String.Join(",", lsItems)
    End Function
    ''' <summary>
    ''' Compares psSortOn with a fixed list of columns, ignoring case, and returns the list's own
    ''' spelling, so " constituencyname" gives "ConstituencyName". An unknown name throws
    ''' ArgumentException.
    ''' </summary>
    Private Function SortColumn(ByVal psSortOn As String) As String
        Dim lsColumns() As String = New String() {"ConstituencyTypeID", "CreatedOfficeId", _
            "ConstituencyNo", "ConstituencyName", "ConstituencyType", "District", _
            "OrgID", "CreatedOn", "ModifiedOn"}
        Dim lsColumn As String
        For Each lsColumn In lsColumns
            If String.Compare(lsColumn, psSortOn.Trim(), True) = 0 Then
                Return lsColumn
            End If
        Next
        Throw New ArgumentException("Unknown sort column", "psSortOn")
    End Function
    ''' <summary>
    ''' Looks for another row with the same name and the same ConstituencyType; the same name under
    ''' a different type is allowed. When ConstituencyTypeID is above zero, that row itself is left
    ''' out. Any row found counts as a duplicate, and a query failure is logged and re-raised.
    ''' </summary>
    Private Function DuplicateName(ByVal psConstituencyName As String) As Boolean
        Dim lsSQL As String


        Try

            lsSQL = "SELECT ConstituencyTypeID FROM Record$Constituency_Types WHERE " & _
            " ConstituencyType = " & ConstituencyType & " AND " & _
            " ConstituencyName = " & GetQuote(psConstituencyName) & _
                    "" & IIf(ConstituencyTypeID > 0, "AND ConstituencyTypeID <> " & ConstituencyTypeID & "", "")

            If Not GetValue(lsSQL) Is Nothing Then
                DuplicateName = True
            Else
                DuplicateName = False
            End If

        Catch ex As Exception
            ErrorLog(Today, "Get Connetion", "ModConnection", "DuplicateName", ex.Message)
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try
    End Function
#Region " Public Interface to search Constituency Type by Name, if not found Create"
    ''' <summary>
    ''' Find or create. An existing match returns its ID as text. Otherwise a type with number 0 and
    ''' OrgID 1 is created and read back by name under OrgID 1. The lookup itself ignores OrgID. Any
    ''' failure, including a create that left no row to read back, is raised.
    ''' </summary>
    Public Function GetConstituencyTypeByName(ByVal psConstituencyTypeName As String, _
                                         ByVal pbtconstituencyType As Byte, _
                                         ByVal piCreatedOfficeId As Integer) As String

        Try
            Dim lsSQL As String
            Dim rsConstituencyType As DataTable
            ' The match is exact on both name and type, and the first column of the first row is
            ' the existing ID.
            lsSQL = "SELECT ConstituencyTypeID FROM Record$Constituency_Types " & _
                    "WHERE(ConstituencyName = " & GetQuote(psConstituencyTypeName) & ")" & _
                    "  AND  ConstituencyType = " & pbtconstituencyType & ""

            rsConstituencyType = GetData(lsSQL).Tables(0)
            If rsConstituencyType.Rows.Count Then
                GetConstituencyTypeByName = CStr(rsConstituencyType.Rows(0).Item(0))
            Else
                Dim lyConstituencyType As New VRConstituencyConstituencyType
                lyConstituencyType.ConstituencyTypeName = psConstituencyTypeName
                lyConstituencyType.ConstituencyTypeNo = 0
                lyConstituencyType.CreatedOfficeId = piCreatedOfficeId
                lyConstituencyType.ConstituencyType = pbtconstituencyType
                ' LastAccessedDate is set to today on the new instance before it is created.
                lyConstituencyType.LastAccessedDate = Today
                lyConstituencyType.OrgID = 1

                ' CreateConstituencyType reports failure through VErr instead of raising. The
                ' read-back below is therefore what detects a failed create.
                lyConstituencyType.CreateConstituencyType()

                ' The Byte type goes into a String parameter and becomes its digits, so 3 becomes
                ' "3", which ToIntegerList then accepts.
                rsConstituencyType = lyConstituencyType.GetConstituencyType(1, "", "", psConstituencyTypeName, pbtconstituencyType, "ConstituencyName", True)
                GetConstituencyTypeByName = CStr(rsConstituencyType.Rows(0).Item(0))
            End If

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try
    End Function
#End Region
    ''' <summary>
    ''' Dispose only calls GC.SuppressFinalize; it releases nothing held by this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
End Class
