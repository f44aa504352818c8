' Maps one row of the Organisation table to an object and back. Public and protected properties
' wrap private fields. CreateOrganisation, UpdateOrganisation and DeleterOrganisation build SQL
' text from those properties and run it between BeginTransaction and CommitTransaction, rolling
' back and setting VErr when anything throws. The two GetOrganisation overloads return raw
' DataTables, while GetOrganisationByID fills a new instance through Initialise_Organisation.
' ToNumberList and ToSortColumns check caller text before it is placed into the WHERE and ORDER BY
' clauses. The Password property holds the decrypted form: Encrypt is applied on every write and
' ModVariables.Decrypt on read.
Imports RALNETEC.Verification
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports System.Text.RegularExpressions
Public Class Organisation

    ''' <summary>
    ''' CreateOrganisation writes these four constants into OrgClsId, OrgSubClsId, OrgTypeId and
    ''' OrgSubTypeId, so every inserted row gets class 4 and zeros whatever the matching properties
    ''' hold.
    ''' </summary>
    Private Const CnstClsIDOrganisation As Integer = 4
    Private Const CnstSubClassIDOrganisation As Long = 0
    Private Const CnstTypeIDOrganisation As Long = 0
    Private Const CnstSubTypeIDOrganisation As Long = 0

    ''' <summary>
    ''' These four ids are filled by Initialise_Organisation when a row is loaded, but no write
    ''' method sends them to the database.
    ''' </summary>
    Private _mbtOrgClsId As Byte
    Private _mbtOrgSubClsId As Byte
    Private _mbtOrgTypeId As Byte
    Private _mbtOrgSubTypeId As Byte
    ''' <summary>
    ''' OrgId is the key that UpdateOrganisation and DeleterOrganisation filter on. In this class it
    ''' is assigned only by Initialise_Organisation, so an instance made with New keeps 0 unless a
    ''' derived class sets it.
    ''' </summary>
    Private _miOrgId As Integer
    Private _mdtIdCrDt As Date
    Private _mdtLastAccessed As Date
    Private _mdtLastModified As Date
    Private _msOrgNm As String
    Private _msOrgShortNm As String
    Private _msAddress As String
    Private _msCity As String
    Private _msState As String
    Private _msCntry As String
    Private _msZip As String
    Private _msEmail As String
    Private _msPhone As String
    Private _msFax As String
    Private _msMobile As String
    Private _msTimeZone As String
    Private _msDescription As String
    Private _msPicture As String
    Private _msLogo As String
    Private _msLoginNm As String
    Private _msPassword As String
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    Private _mbtStatus As Byte
    Private _msPTI As String
    ''' <summary>
    ''' Concatenated into the SQL as a bare number, not through GetQuote.
    ''' </summary>
    Private _miIsAutoChallanRequired As Short
    Private _msULBCode As String
    Private _msAuthorityID As String

    ''' <summary>
    ''' The insert writes District and ULBCategory as bare numbers, while the update passes them
    ''' through CStr and GetQuote.
    ''' </summary>
    Private _miDistrict As Integer
    Private _miULBCategory As Integer
    ''' <summary>
    ''' Replaced with a new VError each time create, update or delete fails. A successful call
    ''' leaves it Nothing.
    ''' </summary>
    Public VErr As VError
    ''' <summary>
    ''' Public fields sit next to the Ograde, ParentId and AutoDCRCode properties, so writing the
    ''' field or the property has the same effect.
    ''' </summary>
    Public _msOgrade As String
    Public _miParentId As Integer

    Public _msAutoDCRCode As String


    Public Property OrgClsId() As Byte
        Get
            Return _mbtOrgClsId
        End Get
        Set(ByVal Value As Byte)
            _mbtOrgClsId = Value
        End Set
    End Property

    Public Property OrgSubClsId() As Byte
        Get
            Return _mbtOrgSubClsId
        End Get
        Set(ByVal Value As Byte)
            _mbtOrgSubClsId = Value
        End Set
    End Property

    ''' <summary>
    ''' Protected, so outside code cannot set the type ids. Loaded values arrive only through
    ''' Initialise_Organisation.
    ''' </summary>
    Protected Property OrgTypeId() As Byte
        Get
            Return _mbtOrgTypeId
        End Get
        Set(ByVal Value As Byte)
            _mbtOrgTypeId = Value
        End Set
    End Property

    Protected Property OrgSubTypeId() As Byte
        Get
            Return _mbtOrgSubTypeId
        End Get
        Set(ByVal Value As Byte)
            _mbtOrgSubTypeId = Value
        End Set
    End Property

    ''' <summary>
    ''' Not in the INSERT column list, so CreateOrganisation leaves this object's OrgId unchanged
    ''' after the row is added.
    ''' </summary>
    Protected Property OrgId() As Integer
        Get
            Return _miOrgId
        End Get
        Set(ByVal Value As Integer)
            _miOrgId = Value
        End Set
    End Property

    Public Property IdCrDt() As Date
        Get
            Return _mdtIdCrDt
        End Get
        Set(ByVal Value As Date)
            _mdtIdCrDt = Value
        End Set
    End Property

    Public Property LastAccessed() As Date
        Get
            Return _mdtLastAccessed
        End Get
        Set(ByVal Value As Date)
            _mdtLastAccessed = Value
        End Set
    End Property

    Public Property LastModified() As Date
        Get
            Return _mdtLastModified
        End Get
        Set(ByVal Value As Date)
            _mdtLastModified = Value
        End Set
    End Property

    Public Property OrgNm() As String
        Get
            Return _msOrgNm
        End Get
        Set(ByVal Value As String)
            _msOrgNm = Value
        End Set
    End Property

    Public Property OrgShortNm() As String
        Get
            Return _msOrgShortNm
        End Get
        Set(ByVal Value As String)
            _msOrgShortNm = Value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return _msAddress
        End Get
        Set(ByVal Value As String)
            _msAddress = Value
        End Set
    End Property

    Public Property City() As String
        Get
            Return _msCity
        End Get
        Set(ByVal Value As String)
            _msCity = Value
        End Set
    End Property

    Public Property State() As String
        Get
            Return _msState
        End Get
        Set(ByVal Value As String)
            _msState = Value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return _msCntry
        End Get
        Set(ByVal Value As String)
            _msCntry = Value
        End Set
    End Property

    Public Property Zip() As String
        Get
            Return _msZip
        End Get
        Set(ByVal Value As String)
            _msZip = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _msEmail
        End Get
        Set(ByVal Value As String)
            _msEmail = Value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Return _msPhone
        End Get
        Set(ByVal Value As String)
            _msPhone = Value
        End Set
    End Property

    Public Property Fax() As String
        Get
            Return _msFax
        End Get
        Set(ByVal Value As String)
            _msFax = Value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return _msMobile
        End Get
        Set(ByVal Value As String)
            _msMobile = Value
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

    Public Property TimeZone() As String
        Get
            Return _msTimeZone
        End Get
        Set(ByVal Value As String)
            _msTimeZone = Value
        End Set
    End Property

    Public Property Picture() As String
        Get
            Return _msPicture
        End Get
        Set(ByVal Value As String)
            _msPicture = Value
        End Set
    End Property

    Public Property Logo() As String
        Get
            Return _msLogo
        End Get
        Set(ByVal Value As String)
            _msLogo = Value
        End Set
    End Property

    Public Property LoginNm() As String
        Get
            Return _msLoginNm
        End Get
        Set(ByVal Value As String)
            _msLoginNm = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the plain value. CreateOrganisation and UpdateOrganisation call Encrypt on it
    ''' themselves, so assigning an already encrypted value would store it encrypted twice.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _msPassword
        End Get
        Set(ByVal Value As String)
            _msPassword = Value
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

    Public Property PTI() As String
        Get
            Return _msPTI
        End Get
        Set(ByVal Value As String)
            _msPTI = Value
        End Set
    End Property

    Public Property IsAutoChallanRequired() As Short
        Get
            Return _miIsAutoChallanRequired
        End Get
        Set(ByVal Value As Short)
            _miIsAutoChallanRequired = Value
        End Set
    End Property

    Public Property ULBCode() As String
        Get
            Return _msULBCode
        End Get
        Set(ByVal Value As String)
            _msULBCode = Value
        End Set
    End Property

    Public Property AuthorityID() As String
        Get
            Return _msAuthorityID
        End Get
        Set(ByVal Value As String)
            _msAuthorityID = Value
        End Set
    End Property

    Public Property District() As Integer
        Get
            Return _miDistrict
        End Get
        Set(ByVal Value As Integer)
            _miDistrict = Value
        End Set
    End Property

    Public Property ULBCategory() As Integer
        Get
            Return _miULBCategory
        End Get
        Set(ByVal Value As Integer)
            _miULBCategory = Value
        End Set
    End Property

    Public Property Ograde() As String
        Get
            Return _msOgrade
        End Get
        Set(ByVal Value As String)
            _msOgrade = Value
        End Set
    End Property

    ''' <summary>
    ''' Written by both insert and update. Every SELECT here wraps it in IsNull(ParentId,0), so a
    ''' stored null reads back as 0.
    ''' </summary>
    Protected Property ParentId() As Integer
        Get
            Return _miParentId
        End Get
        Set(ByVal Value As Integer)
            _miParentId = Value
        End Set
    End Property

    Public Property AutoDCRCode() As String
        Get
            Return _msAutoDCRCode
        End Get
        Set(ByVal Value As String)
            _msAutoDCRCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Inserts a new row from the current property values. It reports failure only through VErr and
    ''' never throws to the caller.
    ''' </summary>
    Public Sub CreateOrganisation()
        Dim llErrNo As Long
        Dim lsSql As String
        Dim lbStartedTransaction As Boolean
        Dim lException As Exception
        Dim lsMsg As String

        ' Cleared first so that after the call VErr tells whether this call, not an earlier one,
        ' failed.
        VErr = Nothing
        Try

            ' The Boolean from BeginTransaction is passed unchanged to both CommitTransaction and
            ' RollBackTransaction, so they act on what this call's begin reported.
            lbStartedTransaction = BeginTransaction()

            ' Columns and values are matched by position: 36 of each, with ULBCategory before
            ' District in both lists. A new column must go in at the same position in both lists
            ' or values land in the wrong columns. Status, IsAutoChallanRequired, ULBCategory,
            ' District and ParentId go in unquoted, so Status 1 and District 12 appear as 1 and
            ' 12.
            lsSql = "INSERT INTO Organisation(OrgClsId,OrgSubClsId,OrgTypeId, OrgSubTypeId,IdCrDt,LastAccessed," & _
                                      " LastModified,OrgNm,OrgShortNm,Address, City,State,Cntry,Zip,Email,Phone,Fax,Mobile,TimeZone," & _
                                      " Description,Picture, Logo,LoginNm,Password,CreatedOn,ModifiedOn,Status,PTI,IsAutoChallanRequired,ULBCode,AuthorityID, ULBCategory, District, Ograde,ParentId,AutoDCRCode) " & _
                                      "VALUES (" & _
                                      CnstClsIDOrganisation & ", " & CnstSubClassIDOrganisation & ", " & CnstTypeIDOrganisation & "," & CnstSubTypeIDOrganisation & "," & _
                                      GetQuote(IdCrDt, False) & "," & GetQuote(LastAccessed, False) & ", " & _
                                      GetQuote(LastModified, False) & "," & GetQuote(OrgNm, False) & "," & GetQuote(OrgShortNm, False) & ", " & _
                                      GetQuote(Address, False) & " , " & GetQuote(City, False) & "," & GetQuote(State, False) & ",  " & GetQuote(Country, False) & " ," & GetQuote(Zip, False) & _
                                      ", " & GetQuote(Email, False) & ", " & GetQuote(Phone, False) & ", " & GetQuote(Fax, False) & "," & GetQuote(Mobile, False) & "," & _
                                      GetQuote(TimeZone, False) & "," & GetQuote(Description, False) & "," & GetQuote(Picture, False) & "," & GetQuote(Logo, False) & "," & GetQuote(LoginNm, False) & " , " & _
                                      GetQuote(Encrypt(Password), False) & ", " & GetQuote(CreatedOn, False) & " , " & GetQuote(ModifiedOn, False) & ", " & Status & ", " & GetQuote(PTI, False) & "," & IsAutoChallanRequired & "," & _
                                      GetQuote(ULBCode, False) & "," & GetQuote(AuthorityID, False) & "," & ULBCategory & "," & District & "," & GetQuote(Ograde, False) & "," & ParentId & "," & GetQuote(AutoDCRCode, False) & ")"

            AddData(lsSql, "Organisation", "DataSource")

            CommitTransaction(lbStartedTransaction)
        Catch lException
            ' Any exception is logged, rolled back and replaced by a VError carrying
            ' ERROR_UNKNOWN. The original message reaches only the log.
            ErrorLog(Today, "GIS", "VRecordGIS", "Create GIS", lException.Message)
            RollBackTransaction(lbStartedTransaction)

            VErr = New VError
            llErrNo = ERROR_UNKNOWN
            lsMsg = GetErrorMessage(llErrNo)
            VErr.SetErrorMsg(llErrNo, lsMsg)
        End Try
    End Sub


    ''' <summary>
    ''' Overwrites every listed column from the properties, so load the row with GetOrganisationByID
    ''' first or unset fields will overwrite the stored values. OrgClsId, OrgSubClsId, OrgTypeId,
    ''' OrgSubTypeId, IdCrDt, LastAccessed, Cntry and CreatedOn are not in the SET list, so changes
    ''' to those properties are not written here.
    ''' </summary>
    Public Sub UpdateOrganisation()
        Dim llErrNo As Long
        Dim lsSql As String
        Dim lbStartedTransaction As Boolean

        Dim lException As Exception
        Dim lsMsg As String
        VErr = Nothing
        Try

            lbStartedTransaction = BeginTransaction()
            ' The WHERE clause uses only OrgId. With OrgId still 0 the statement matches only a
            ' row whose OrgId is 0.
            lsSql = "UPDATE Organisation SET LastModified = " & GetQuote(LastModified, False) & ", OrgNm = " & GetQuote(OrgNm, False) & ", ParentId = " & ParentId & _
                    ", OrgShortNm = " & GetQuote(OrgShortNm, False) & ", Address = " & GetQuote(Address, False) & ", City = " & GetQuote(City, False) & ", State = " & _
                    GetQuote(State, False) & ", Zip = " & GetQuote(Zip, False) & ", Email = " & GetQuote(Email, False) & ", Phone = " & GetQuote(Phone, False) & ", Fax= " & _
                    GetQuote(Fax, False) & ", Mobile= " & GetQuote(Mobile, False) & ", TimeZone = " & GetQuote(TimeZone, False) & ", Description = " & GetQuote(Description, False) & _
                    ", Picture = " & GetQuote(Picture, False) & ", Logo = " & GetQuote(Logo, False) & " , LoginNm = " & GetQuote(LoginNm, False) & _
                    ", Password = " & GetQuote(Encrypt(Password), False) & ", ModifiedOn = " & GetQuote(ModifiedOn, False) & _
                    ",  Status = " & Status & ",  PTI = " & GetQuote(PTI, False) & _
                    ",  IsAutoChallanRequired = " & IsAutoChallanRequired & ",  ULBCode = " & GetQuote(ULBCode, False) & ",  AuthorityID = " & GetQuote(AuthorityID, False) & _
                    ",  ULBCategory = " & GetQuote(CStr(ULBCategory), False) & ",  Ograde = " & GetQuote(Ograde, False) & ",  District = " & GetQuote(CStr(District), False) & _
                    ", AutoDCRCode = " & GetQuote(AutoDCRCode, False) & "  WHERE(OrgId = " & OrgId & ")"

            UpdateData(lsSql, "DataSource")
            CommitTransaction(lbStartedTransaction)

        Catch lException
            ' Same handling as in CreateOrganisation: log, roll back, set VErr with ERROR_UNKNOWN,
            ' and do not throw.
            ErrorLog(Today, "GIS", "VRecordGIS", "Create GIS", lException.Message)
            RollBackTransaction(lbStartedTransaction)

            VErr = New VError
            llErrNo = ERROR_UNKNOWN
            lsMsg = GetErrorMessage(llErrNo)
            VErr.SetErrorMsg(llErrNo, lsMsg)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the row whose key equals OrgId, so the object must have been loaded or had OrgId
    ''' set. Errors are reported through VErr as in the other write methods.
    ''' </summary>
    Public Sub DeleterOrganisation()
        Dim llErrNo As Long
        Dim lsSql As String
        Dim lbStartedTransaction As Boolean


        Dim lException As Exception
        Dim lsMsg As String
        VErr = Nothing
        Try
            lbStartedTransaction = BeginTransaction()

            lsSql = "DELETE FROM Organisation WHERE OrgId= " & OrgId & " "

            DeleteData(lsSql, "DataSource")
            CommitTransaction(lbStartedTransaction)

        Catch lException
            ErrorLog(Today, "GIS", "VRecordGIS", "Create GIS", lException.Message)
            RollBackTransaction(lbStartedTransaction)

            VErr = New VError
            llErrNo = ERROR_UNKNOWN
            lsMsg = GetErrorMessage(llErrNo)
            VErr.SetErrorMsg(llErrNo, lsMsg)
        End Try
    End Sub
    ''' <summary>
    ''' Always filters on plOrgClsId. Each optional filter is added only when its text is non-empty.
    ''' psOrgId and psStatus are comma lists of integers, and psOrgNm is passed to GetQuoteForIn.
    ''' </summary>
    Public Function GetOrganisation(ByVal plOrgClsId As Long, _
                        Optional ByVal psOrgId As String = "", Optional ByVal psOrgNm As String = "", _
                         Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "OrgId", _
                          Optional ByVal pbSortOrder As Boolean = True) As DataTable

        Try
            Dim lsSql As String
            lsSql = "SELECT OrgClsId,OrgSubClsId,OrgTypeId, OrgSubTypeId,OrgId,IdCrDt,LastAccessed, " & _
                                     "LastModified,OrgNm,OrgShortNm,Address, City,State,Cntry,Zip,Email,Phone,Fax,Mobile,TimeZone," & _
                                     " Description,Picture, Logo,LoginNm,Password,CreatedOn,ModifiedOn,Status,PTI,IsAutoChallanRequired,ULBCode,AuthorityID,District, ULBCategory, Ograde,IsNull(ParentId,0) ParentId,AutoDCRCode " & _
                                     " FROM Organisation WHERE(OrgClsId = " & plOrgClsId & ")"

            ' Example: psOrgId " 3, 7" becomes " AND  OrgId IN (3,7)" after ToNumberList.
            If psOrgId <> "" Then
                lsSql &= " AND  OrgId IN (" & ToNumberList(psOrgId) & ")"
            End If
            If psOrgNm <> "" Then
                lsSql &= " AND  OrgNm IN (" & GetQuoteForIn(psOrgNm) & ")"
            End If

            If psStatus <> "" Then
                lsSql &= " AND  Status IN (" & ToNumberList(psStatus) & ")"
            End If
            ' ToSortColumns throws ArgumentException for anything other than comma-separated word
            ' names. The Catch below logs it and raises it again.
            lsSql &= " Order by " & ToSortColumns(psSortOn) & "  "
            ' The direction applies only to the last sort column. With psSortOn "OrgNm,OrgId" and
            ' pbSortOrder False, SQL sorts OrgNm ascending and only OrgId descending.
            lsSql &= IIf(pbSortOrder, "Asc", "DESC")

            ' Only the first result table is returned.
            Return GetData(lsSql, "", Nothing, "DataSource").Tables(0)
        Catch ex As Exception
            ErrorLog(Today, "CoServer", "Organisation.vb", "GetOrganisation", ex.Message)
            ' Err.Raise raises a new error built from the number, source and description of the
            ' caught exception, so the original exception type and stack trace do not reach the
            ' caller.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try

    End Function
    ''' <summary>
    ''' Substring search on OrgNm with no OrgClsId filter, unlike the other overload. An empty
    ''' psOrgNm gives LIKE '%%', which matches every row with a non-null name.
    ''' </summary>
    Public Function GetOrganisation(ByVal psOrgNm As String, Optional ByVal psStatus As String = "") As DataTable
        Try
            Dim lsSql As String
            lsSql = "SELECT OrgClsId, OrgSubClsId, OrgTypeId, OrgSubTypeId, OrgId, IdCrDt, LastAccessed, " & vbCrLf &
                    "       LastModified, OrgNm, OrgShortNm, Address, City, State, Cntry, Zip, Email, Phone, " & vbCrLf &
                    "       Fax, Mobile, TimeZone, Description, Picture, Logo, LoginNm, Password, CreatedOn, ModifiedOn, " & vbCrLf &
                    "       Status, PTI, IsAutoChallanRequired, ULBCode, AuthorityID, District, ULBCategory, Ograde,IsNull(ParentId,0) ParentId,AutoDCRCode " & vbCrLf &
                    "FROM Organisation " & vbCrLf &
                    "WHERE OrgNm LIKE '%" & getQuotedText(psOrgNm) & "%'"
            If psStatus <> "" Then
                lsSql &= " AND Status IN (" & ToNumberList(psStatus) & ")"
            End If
            ' Rows are ordered by where the text first appears in the name. Searching "ab" puts
            ' "abc" (position 1) before "cab" (position 2), and rows with equal positions have no
            ' further order.
            lsSql &= vbCrLf & "ORDER BY PATINDEX('%" & getQuotedText(psOrgNm) & "%', OrgNm)"
            ' The Finally block is empty, so errors here reach the caller directly and are not
            ' logged.
            Return GetData(lsSql, "", Nothing, "DataSource").Tables(0)
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Returns an Organisation, or Nothing when no row matches; a failing step is logged and raised
    ''' again. The return type is Object, so callers must cast.
    ''' </summary>
    Public Function GetOrganisationByID(ByVal plOrgId As Long)
        Dim lsSql As String
        Dim lodtTable As DataTable
        Try
            lsSql = "SELECT OrgClsId,OrgSubClsId,OrgTypeId, OrgSubTypeId,OrgId,IdCrDt,LastAccessed, " & _
                                     "LastModified,OrgNm,OrgShortNm,Address, City,State,Cntry,Zip,Email,Phone,Fax,Mobile,TimeZone," & _
                                     " Description,Picture, Logo,LoginNm,Password,CreatedOn,ModifiedOn,Status,PTI,IsAutoChallanRequired,ULBCode,AuthorityID, District, ULBCategory, Ograde,IsNull(ParentId,0) ParentId,AutoDCRCode" & _
                                     " FROM Organisation WHERE(OrgId = " & plOrgId & ")"
            ' The key is concatenated as a Long, so only a number can reach the WHERE clause.
            lodtTable = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            If lodtTable.Rows.Count <> 0 Then
                ' A fresh instance is filled and returned. The object this method is called on is
                ' not changed.
                Dim lyOrg As Organisation = New Organisation
                Initialise_Organisation(lyOrg, lodtTable)
                Return lyOrg
            End If

        Catch ex As Exception
            ' Unlike GetOrganisation, the log entry also includes the stack trace.
            ErrorLog(DateTime.Now, "CoServer", "Organisation.vb", "GetOrganisationByID", ex.Message & ex.StackTrace)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Splits on commas, trims each item, parses it as a Long with the invariant culture and writes
    ''' it back out. For example, " 3, 07 ,-2" becomes "3,7,-2". An empty item, as in "3,,4" or a
    ''' trailing comma, throws FormatException, and a value outside the Long range throws
    ''' OverflowException.
    ''' </summary>
    Private Shared Function ToNumberList(ByVal psList As String) As String
        Dim lsItems() As String = psList.Split(","c)
        For i As Integer = 0 To lsItems.Length - 1
            lsItems(i) = Long.Parse(lsItems(i).Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", lsItems)
    End Function

    Private Shared Function ToSortColumns(ByVal psSortOn As String) As String
        ' Accepts one or more word-character names separated by commas with optional spaces.
        ' "OrgNm, OrgId" passes, while "OrgNm DESC" and "OrgNm;" throw, as does Nothing. Names are
        ' not checked against the table, so an unknown column passes here and fails at the
        ' database.
        If psSortOn Is Nothing OrElse Not Regex.IsMatch(psSortOn, "^\s*\w+(\s*,\s*\w+)*\s*$") Then
            Throw New ArgumentException("Invalid sort column.", "psSortOn")
        End If
        ' Returned exactly as given, including any surrounding whitespace.
        Return psSortOn
    End Function

    ''' <summary>
    ''' Only the first row is read. Every column except ParentId is converted without a null check,
    ''' so a database null in any other column throws InvalidCastException. GetOrganisationByID then
    ''' logs it and raises it again. CByte throws OverflowException above 255.
    ''' </summary>
    Private Sub Initialise_Organisation(ByRef pyOrg As Organisation, ByVal pdtOrg As DataTable)
        ' Assigns private fields directly, which is allowed because pyOrg is the same class. This
        ' bypasses the protected setters.
        With pyOrg
            ' The column is looked up as "OrgID" while the query selects "OrgId". DataTable column
            ' lookup falls back to a case-insensitive match, so this resolves to the same column.
            ._miOrgId = CInt(pdtOrg.Rows(0).Item("OrgID"))
            ' Cannot be null here because every query in this class replaces a null ParentId with
            ' 0.
            ._miParentId = CInt(pdtOrg.Rows(0).Item("ParentId"))
            ._mbtOrgClsId = CByte(pdtOrg.Rows(0).Item("OrgClsId"))
            ._mbtOrgSubClsId = CByte(pdtOrg.Rows(0).Item("OrgSubClsId"))
            ._mbtOrgTypeId = CByte(pdtOrg.Rows(0).Item("OrgTypeId"))
            ._mbtOrgSubTypeId = CByte(pdtOrg.Rows(0).Item("OrgSubTypeId"))
            ._mdtIdCrDt = CDate(pdtOrg.Rows(0).Item("IdCrDt"))
            ._mdtLastAccessed = CDate(pdtOrg.Rows(0).Item("LastAccessed"))
            ._mdtLastModified = CDate(pdtOrg.Rows(0).Item("LastModified"))
            ._msOrgNm = CStr(pdtOrg.Rows(0).Item("OrgNm"))
            ._msOrgShortNm = CStr(pdtOrg.Rows(0).Item("OrgShortNm"))
            ._msAddress = CStr(pdtOrg.Rows(0).Item("Address"))
            ._msCity = CStr(pdtOrg.Rows(0).Item("City"))
            ._msState = CStr(pdtOrg.Rows(0).Item("State"))
            ._msCntry = CStr(pdtOrg.Rows(0).Item("Cntry"))
            ._msZip = CStr(pdtOrg.Rows(0).Item("Zip"))
            ._msEmail = CStr(pdtOrg.Rows(0).Item("Email"))
            ._msPhone = CStr(pdtOrg.Rows(0).Item("Phone"))
            ._msFax = CStr(pdtOrg.Rows(0).Item("Fax"))
            ._msMobile = CStr(pdtOrg.Rows(0).Item("Mobile"))
            ._msTimeZone = CStr(pdtOrg.Rows(0).Item("TimeZone"))
            ._msDescription = CStr(pdtOrg.Rows(0).Item("Description"))
            ._msPicture = CStr(pdtOrg.Rows(0).Item("Picture"))
            ._msLogo = CStr(pdtOrg.Rows(0).Item("Logo"))
            ._msLoginNm = CStr(pdtOrg.Rows(0).Item("LoginNm"))
            ' Decrypted so that the property holds the plain value, which Create and Update
            ' encrypt again when saving.
            ._msPassword = ModVariables.Decrypt(CStr(pdtOrg.Rows(0).Item("Password")))
            ._mdtCreatedOn = CDate(pdtOrg.Rows(0).Item("CreatedOn"))
            ._mdtModifiedOn = CDate(pdtOrg.Rows(0).Item("ModifiedOn"))
            ._mbtStatus = CByte(pdtOrg.Rows(0).Item("Status"))
            ._msPTI = CStr(pdtOrg.Rows(0).Item("PTI"))
            ' CShort throws OverflowException for a value outside the Short range.
            ._miIsAutoChallanRequired = CShort(pdtOrg.Rows(0).Item("IsAutoChallanRequired"))
            ._msULBCode = CStr(pdtOrg.Rows(0).Item("ULBCode"))
            ._msAuthorityID = CStr(pdtOrg.Rows(0).Item("AuthorityID"))
            ._miDistrict = CInt(pdtOrg.Rows(0).Item("District"))
            ._miULBCategory = CInt(pdtOrg.Rows(0).Item("ULBCategory"))
            ._msOgrade = CStr(pdtOrg.Rows(0).Item("Ograde"))
            ._msAutoDCRCode = CStr(pdtOrg.Rows(0).Item("AutoDCRCode"))
        End With
    End Sub

End Class
