Imports RALNETEC.DataAccess
Imports RALNETEC.DataAccess.clsEnums
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions


Public Class Designation
    Inherits RALNETEC.DataAccess.clsHierarchy
    Implements IDisposable

#Region "Enumerations"
    ''' <summary>
    ''' Numeric codes for the post category; the PostCategory property holds a plain Byte, so a
    ''' value of this enum has to be converted to Byte before it is stored there.
    ''' </summary>
    Public Enum POSTCATEGORY_TYPE
        STATE_WIDE = 1
        NEWSTATE_WIDE = 2
    End Enum
    ''' <summary>
    ''' Authority codes saved in the AuthorityType column through their numeric value, so All is
    ''' written as -1 and ThirdParty as 3.
    ''' </summary>
    Public Enum enAuthorityType
        All = -1
        Applicant = 1
        Official = 2
        ThirdParty = 3
        Internal = 4
    End Enum
#End Region


#Region "Class Variables"

    Private _miCreatedOfficeId As Int32
    Private _msDesignationName As String
    Private _msDesignationShortName As String
    Private _mbtClsID As Int32
    Private _miCadreID As Int32
    Private _mbIsTechnical As Boolean
    Private _miRetirementAge As Int32
    Private _mbtPostCategory As Byte
    Private _miAuthorityType As enAuthorityType
    Private _miOrgID As Int32
    Private _mdtCreatedOn As DateTime
    Private _mdtModifiedOn As DateTime
#End Region


    ''' <summary>
    ''' Error holder for the write methods. CreateDesignation, UpdateDesignation and
    ''' DeleteDesignation reset it to Nothing on entry and fill it on failure instead of rethrowing,
    ''' so callers must test it after each call.
    ''' </summary>
    Public VErr As VError


#Region "Properties Procedures"
    ''' <summary>
    ''' Reads and writes the inherited ID, so DesignationID and ID are always the same value.
    ''' </summary>
    Public Property DesignationID() As Int32
        Get
            DesignationID = ID
        End Get
        Set(ByVal Value As Int32)
            ID = Value
        End Set
    End Property
    Public Property CreatedOfficeId() As Int32
        Get
            CreatedOfficeId = _miCreatedOfficeId
        End Get
        Set(ByVal Value As Int32)
            _miCreatedOfficeId = Value
        End Set
    End Property

    Public Property DesignationName() As String
        Get
            DesignationName = _msDesignationName
        End Get
        Set(ByVal Value As String)
            _msDesignationName = Value
        End Set
    End Property
    Public Property DesignationShortName() As String
        Get
            DesignationShortName = _msDesignationShortName
        End Get
        Set(ByVal Value As String)
            _msDesignationShortName = Value
        End Set
    End Property

    Public Property ClassID() As Int32
        Get
            ClassID = _mbtClsID
        End Get
        Set(ByVal Value As Int32)
            _mbtClsID = Value
        End Set
    End Property

    Public Property CadreID() As Int32
        Get
            CadreID = _miCadreID
        End Get
        Set(ByVal Value As Int32)
            _miCadreID = Value
        End Set
    End Property

    Public Property IsTechnical() As Boolean
        Get
            IsTechnical = _mbIsTechnical
        End Get
        Set(ByVal Value As Boolean)
            _mbIsTechnical = Value
        End Set
    End Property
    Public Property RetirementAge() As Int32
        Get
            RetirementAge = _miRetirementAge
        End Get
        Set(ByVal Value As Int32)
            _miRetirementAge = Value
        End Set
    End Property

    Public Property PostCategory() As Byte
        Get
            PostCategory = _mbtPostCategory
        End Get
        Set(ByVal Value As Byte)
            _mbtPostCategory = Value
        End Set
    End Property

    Public Property OrgID() As Int32
        Get
            OrgID = _miOrgID
        End Get
        Set(ByVal Value As Int32)
            _miOrgID = Value
        End Set
    End Property
    Public Property AuthorityType() As enAuthorityType
        Get
            AuthorityType = _miAuthorityType
        End Get
        Set(ByVal Value As enAuthorityType)
            _miAuthorityType = Value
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

#End Region


#Region "Functions"
    ''' <summary>
    ''' Tells whether another row already uses this designation name. For an existing record
    ''' (DesignationID above zero) its own row is excluded, so an update that keeps the current name
    ''' is not flagged. A new record with ID 0 is compared against every row.
    ''' </summary>
    Private Function DuplicateName(ByVal psDesigName As String) As Boolean
        Try
            Dim lsSql As String

            lsSql = "SELECT DesignationID FROM designation WHERE " & _
                                                 " DesignationName = " & GetQuote(psDesigName, False) & "" & IIf(DesignationID > 0 _
                         , "AND DesignationID <> " & Me.DesignationID & " ", "")
            ' GetValue gives Nothing when no row matched, which means the name is free.
            If GetValue(lsSql, "DataSource") Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' Rethrows through the Err object, so the caller sees the same number, source and
            ' description as the original failure.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try

    End Function

    ''' <summary>
    ''' Works the same way as DuplicateName, but compares the short name instead of the full name.
    ''' </summary>
    Private Function DuplicateShortName(ByVal psDesigShortName As String) As Boolean
        Try
            Dim lsSql As String

            lsSql = "SELECT DesignationID FROM designation WHERE " & _
                                                 " DesignationShortName = " & GetQuote(psDesigShortName, False) & "" & IIf(DesignationID > 0 _
                         , "AND DesignationID <> " & Me.DesignationID & " ", "")
            If GetValue(lsSql, "DataSource") Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try

    End Function

    ''' <summary>
    ''' Inserts the current property values as a new designation inside a transaction. Failures do
    ''' not propagate: they are logged, rolled back and turned into an error code in VErr.
    ''' </summary>
    Public Sub CreateDesignation()
        Dim lsSql As String
        Dim lblnNewTransaction As Boolean
        VErr = Nothing
        Try
            ' The flag returned here is passed to both CommitTransaction and RollBackTransaction.
            ' It has to be captured before any check that can throw.
            lblnNewTransaction = BeginTransaction()
            ' The duplicate checks throw with the same text as the unique-key names. The Catch
            ' block below then maps them exactly as it maps database key errors.
            If DuplicateName(DesignationName) = True Then _
                Throw New Exception("UK_DesignationName")
            If DuplicateShortName(DesignationShortName) = True Then _
                Throw New Exception("UK_DesignationShortName")

            ' Boolean.GetHashCode yields 1 for True and 0 for False, so IsTechnical is written as
            ' a number. The enum's hash is its underlying Int32 value, so AuthorityType.Official
            ' is written as 2.
            lsSql = "INSERT INTO Designation(DesignationName,CreatedOfficeId, DesignationShortName, ClsID," & _
            "CadreID,IsTechnical,RetirementAge,PostCategory, OrgID,ParentID, CreatedOn," & _
            "ModifiedOn,AuthorityType) " & _
                            " VALUES (" & _
                                GetQuote(DesignationName, False) & "," & CreatedOfficeId & " , " & _
                                GetQuote(DesignationShortName, False) & ", " & _
                                ClassID & "," & CadreID & "," & IsTechnical.GetHashCode() & ", " & _
                                RetirementAge & ", " & _
                                PostCategory & ", " & _
                                OrgID & ", " & _
                                ParentID & ", " & _
                                GetQuote(CreatedOn, False) & " , " & GetQuote(ModifiedOn, False) & "," & AuthorityType.GetHashCode() & " )"

            ' The value returned by AddData becomes this object's ID, so the instance can be used
            ' as the saved record afterwards.
            ID = AddData(lsSql, "Designation", "DataSource")
            ' Runs the statement that SaveData builds for the Designation table, inside the same
            ' transaction as the insert. A failure here also rolls back the insert.
            UpdateData(SaveData("Designation", "DataSource"), "DataSource")
            CommitTransaction(lblnNewTransaction)

        Catch ex As Exception
            ErrorLog(Today, "Designation", "Designation", "Create Designation", ex.Message)
            RollBackTransaction(lblnNewTransaction)
            VErr = New VError
            Dim llErrCode As Long
            Dim sErrMsg As String
            ' The exception message is matched exactly against constraint names. Any other text
            ' maps to ERROR_UNKNOWN, and the message shown is always the one looked up by
            ' GetErrorMessage.
            Select Case ex.Message
                Case "FK_Designation_Designation"
                    llErrCode = ERROR_NO_SUCH_DESIGNATION_EXIST
                    sErrMsg = GetErrorMessage(llErrCode)
                Case "FK_Designation_Organisation"
                    llErrCode = ERROR_NO_SUCH_ORGANISATION
                    sErrMsg = GetErrorMessage(llErrCode)
                Case "UK_DesignationName"
                    llErrCode = ERROR_DUPLICATE_NAME
                    sErrMsg = GetErrorMessage(llErrCode)
                Case "UK_DesignationShortName"
                    llErrCode = ERROR_DUPLICATE_SHORTNAME
                    sErrMsg = GetErrorMessage(llErrCode)
                Case Else
                    llErrCode = ERROR_UNKNOWN
                    sErrMsg = GetErrorMessage(llErrCode)
            End Select
            VErr.SetErrorMsg(llErrCode, sErrMsg)
        Finally
        End Try
    End Sub
    ' Returns the parent hierarchy of a designation as a comma-separated string
    Public Function GetParentDesgIDs(ByVal plDesignationID As Long) As String
        ' Walks up the ParentID chain one query at a time and returns the ancestors from nearest
        ' to farthest. Example: if 9 has parent 5, 5 has parent 2 and 2 has parent 0, then
        ' GetParentDesgIDs(9) returns "5,2". A designation with no parent gives "".
        Dim lsSql As String
        Dim liId As Integer
        Dim lsParentIDs As String = ""
        Try
            lsSql = " SELECT ParentID FROM Designation " & _
                    " WHERE DesignationID = " & plDesignationID & " "
            ' When no row is found, GetValue returns Nothing and CInt turns it into 0. A missing
            ' or unknown ID therefore ends the walk just like a zero parent does.
            liId = CInt(GetValue(lsSql, "DataSource"))
            If liId > 0 Then
                lsParentIDs = liId
            End If
            ' Each pass fetches the parent of the previous ancestor. The loop stops at the first
            ' ID that is zero or negative.
            While liId > 0
                lsSql = " SELECT ParentID FROM Designation " & _
                        " WHERE DesignationID = " & liId & " "
                liId = CInt(GetValue(lsSql, "DataSource"))
                If liId > 0 Then
                    lsParentIDs = lsParentIDs + "," & liId & ""
                End If

            End While
            Return lsParentIDs


        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Builds a filtered list of designations for an organisation, including the rows whose OrgID
    ''' is null. Each optional argument adds an AND clause only when it is non-empty. The ID-style
    ''' arguments accept comma-separated lists, and the name arguments are passed through
    ''' GetQuoteForIn.
    ''' </summary>
    Public Function GetDesignations(ByVal plOrgID As Long, _
                                    Optional ByVal psDesignationID As String = "", _
                                    Optional ByVal psDesignationName As String = "", _
                                    Optional ByVal psDesignationShortName As String = "", _
                                    Optional ByVal psClsID As String = "", _
                                    Optional ByVal psCadreID As String = "", _
                                    Optional ByVal psRetirementAgeBetWeen As String = "", _
                                    Optional ByVal psPostCategory As String = "", _
                                    Optional ByVal psParentID As String = "", _
                                    Optional ByVal psDesignationLevel As String = "", _
                                    Optional ByVal psSortOn As String = "DesOPT.OptLevel", _
                                    Optional ByVal pbSortOrder As Boolean = True, _
                                    Optional ByVal piIsTechnical As Int16 = 0) As DataTable
        Dim lsSql As String
        Dim llDesignations As New DataTable

        Try
            ' The left join to the parent row supplies pDesgName and pDesgShName, which become ''
            ' for top-level designations. The inner join keeps only the DesignationOPT row whose
            ' ID and ParentID both equal the designation, and that row's OptLevel is returned as
            ' DesignationLevel.
            lsSql = "SELECT Des.DesignationID,Des.DesignationName,Des.DesignationShortName," & _
                    " Des.ClsID,Des.CadreID,Des.IsTechnical,Des.RetirementAge,Des.PostCategory," & _
                    " Des.OrgID,Des.AuthorityType,Des.ParentID,DesOPT.OptLevel DesignationLevel, Des.CreatedOn," & _
                    " Des.ModifiedOn, Des.CreatedOfficeId," & _
                     " isnull(pDes.DesignationName,'') as pDesgName, " & _
                     " isnull(pDes.DesignationShortName, '') as pDesgShName  " & _
                    " FROM Designation Des  Left outer join Designation  pDes on Des.ParentID = pDes.DesignationID " & _
                                            " Inner Join " & _
                                            "DesignationOPT DesOPT on DesOPT.ID = Des.DesignationID and DesOPT.ID = DesOPT.PArentID " & _
                    " WHERE(Des.OrgID IS NULL OR Des.OrgID = " & plOrgID & ")"

            ' CheckIdList throws ArgumentException for anything other than whole numbers separated
            ' by commas. That exception reaches the Catch block and is rethrown.
            If psDesignationID <> "" Then lsSql = lsSql & " AND  Des.DesignationID IN (" & CheckIdList(psDesignationID) & ")"
            If psDesignationName <> "" Then lsSql = lsSql & " AND  Des.DesignationName IN (" & GetQuoteForIn(psDesignationName) & ")"
            If psDesignationShortName <> "" Then lsSql = lsSql & " AND  Des.DesignationShortName IN (" & GetQuoteForIn(psDesignationShortName) & ")"
            If psClsID <> "" Then lsSql = lsSql & " AND  Des.ClsID IN (" & CheckIdList(psClsID) & ")"
            If psCadreID <> "" Then lsSql = lsSql & " AND  Des.CadreID IN (" & CheckIdList(psCadreID) & ")"
            ' The same comma-separated pair is split twice with GetSplit, once with "L" and once
            ' with "R". The two parts become strict lower and upper bounds, so ages equal to
            ' either bound are excluded.
            If psRetirementAgeBetWeen <> "" Then lsSql = lsSql & " AND  Des.RetirementAge > (" & CheckIdList(GetSplit(psRetirementAgeBetWeen, "L", ",")) & ")"
            If psRetirementAgeBetWeen <> "" Then lsSql = lsSql & " AND  Des.RetirementAge < (" & CheckIdList(GetSplit(psRetirementAgeBetWeen, "R", ",")) & ")"
            If psParentID <> "" Then lsSql = lsSql & " AND  Des.ParentID IN (" & CheckIdList(psParentID) & ")"
            If psPostCategory <> "" Then lsSql = lsSql & " AND  Des.PostCategory IN (" & CheckIdList(psPostCategory) & ")"
            If psDesignationLevel <> "" Then lsSql = lsSql & " AND  DesOPT.OptLevel IN (" & CheckIdList(psDesignationLevel) & ")  "

            ' This filter is applied on every call. With the default of 0, only rows whose
            ' IsTechnical is 0 are returned unless the caller passes another value.
            lsSql = lsSql & " AND Des.IsTechnical = " & piIsTechnical

            ' Accepts only identifiers, optionally dotted and separated by commas, such as
            ' "Des.DesignationName, DesOPT.OptLevel". Anything else stops the call before the
            ' ORDER BY is built.
            If Not System.Text.RegularExpressions.Regex.IsMatch(psSortOn, "^\s*[A-Za-z_][A-Za-z0-9_.]*(\s*,\s*[A-Za-z_][A-Za-z0-9_.]*)*\s*$") Then Throw New ArgumentException("Invalid sort column.")
            lsSql = lsSql & " Order by " & psSortOn & "  "

            ' Asc or DESC is appended once after the whole list, so it applies only to the last
            ' sort column. Any earlier columns use SQL's default ascending order.
            lsSql = lsSql & IIf(pbSortOrder = True, "Asc", "DESC")

            llDesignations = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            Return llDesignations

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Loads one designation, with its level from DesignationOPT, into a new Designation object. It
    ''' has no declared return type, so the result is an Object, and it is Nothing when no row
    ''' matches.
    ''' </summary>
    Public Function GetDesignationByID(ByVal plDesignationID As Long)
        Dim lsSql As String
        Dim llDes As Designation
        Dim ldtDesignation As DataTable
        Try

            lsSql = "SELECT DesignationID,DesignationName,DesignationShortName, " & _
            " ClsID,CadreID,IsTechnical,RetirementAge,PostCategory, OrgID,AuthorityType,Designation.ParentID,DesOpt.optlevel DesignationLevel,CreatedOn, " & _
            " ModifiedOn,CreatedOfficeId " & _
            " FROM Designation " & _
                                    " Inner Join " & _
                                    "DesignationOPT DesOpt on DesOpt.ID = Designation.DesignationID and DesOpt.ID = DesOpt.ParentID " & _
            " WHERE DesignationID = " & plDesignationID & ""

            ldtDesignation = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            If ldtDesignation.Rows.Count <> 0 Then
                llDes = New Designation
                ' Only the first row of the table is copied into the new object.
                Initialise_Designation(llDes, ldtDesignation)
            End If
            GetDesignationByID = llDes
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Looks up a designation ID by exact trimmed name, with single quotes doubled. The short name
    ''' is added as a second condition only when it is not blank.
    ''' </summary>
    Public Function GetDesignationByName(ByVal psDesignationName As String, Optional ByVal psDesignationShortName As String = "", Optional ByVal piOrgID As Int32 = 1) As String
        Dim lsSql As String
        Dim ldt As DataTable
        Try

            lsSql = "SELECT DesignationID FROM Designation WHERE DesignationName = '"
            lsSql += psDesignationName.Trim().Replace("'", "''")
            lsSql += "'"
            If psDesignationShortName.Trim() <> "" Then
                lsSql += "AND DesignationShortName = '"
                lsSql += psDesignationShortName.Trim().Replace("'", "''")
                lsSql += "'"
            End If
            ' An OrgID of 0 or less drops the organisation filter. The default of 1 limits matches
            ' to organisation 1 plus the rows with a null OrgID.
            If piOrgID > 0 Then lsSql = lsSql & " AND (OrgID IS NULL OR OrgID = " & piOrgID & ")"
            ldt = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            ' When several rows match, the first one returned wins. No match gives "".
            If ldt.Rows.Count <> 0 Then
                GetDesignationByName = Convert.ToString(ldt.Rows(0)(0))
            Else
                GetDesignationByName = ""
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Writes the current properties over the row with this DesignationID. CreatedOn and
    ''' CreatedOfficeId are not in the SET list, so they keep their stored values. Errors are
    ''' reported through VErr, as in CreateDesignation.
    ''' </summary>
    Public Sub UpdateDesignation()
        Dim lsSql As String
        Dim lblnNewTransaction As Boolean
        VErr = Nothing
        Try
            lblnNewTransaction = BeginTransaction()
            ' Because DesignationID is above zero here, the duplicate checks skip this row and
            ' only flag a clash with another designation.
            If DuplicateName(DesignationName) = True Then _
                Throw New Exception("UK_DesignationName")
            If DuplicateShortName(DesignationShortName) = True Then _
                Throw New Exception("UK_DesignationShortName")

            lsSql = "UPDATE Designation" & _
                        " SET DesignationName = " & GetQuote(DesignationName, False) & _
                             ", DesignationShortName = " & GetQuote(DesignationShortName, False) & _
                             ", ClsID = " & ClassID & _
                             ",   CadreID = " & CadreID & _
                             ", IsTechnical = " & IsTechnical.GetHashCode() & _
                             ",RetirementAge= " & RetirementAge & _
                             ", PostCategory = " & PostCategory & _
                          ",  OrgID = " & OrgID & _
                             ", ParentID = " & ParentID & _
                             ",AuthorityType=" & AuthorityType.GetHashCode() & _
                              ", ModifiedOn = " & GetQuote(ModifiedOn, False) & _
                          "  WHERE DesignationID = " & DesignationID & " "
            UpdateData(lsSql, "DataSource")
            ' Runs the SaveData statement in the same transaction as the update, mirroring the
            ' create path.
            UpdateData(SaveData("Designation", "DataSource"), "DataSource")
            CommitTransaction(lblnNewTransaction)

        Catch ex As Exception
            RollBackTransaction(lblnNewTransaction)
            VErr = New VError
            Dim llErrCode As Long
            Dim sErrMsg As String
            Select Case ex.Message
                Case "FK_Designation_Designation"
                    llErrCode = ERROR_NO_SUCH_DESIGNATION_EXIST
                    sErrMsg = GetErrorMessage(llErrCode)
                Case "FK_Designation_Organisation"
                    llErrCode = ERROR_NO_SUCH_ORGANISATION
                    sErrMsg = GetErrorMessage(llErrCode)
                Case "UK_DesignationName"
                    llErrCode = ERROR_DUPLICATE_NAME
                    sErrMsg = GetErrorMessage(llErrCode)
                Case "UK_DesignationShortName"
                    llErrCode = ERROR_DUPLICATE_SHORTNAME
                    sErrMsg = GetErrorMessage(llErrCode)
                Case Else
                    llErrCode = ERROR_UNKNOWN
                    sErrMsg = GetErrorMessage(llErrCode)
            End Select
            VErr.SetErrorMsg(llErrCode, sErrMsg)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Deletes this designation only when no other designation names it as ParentID. Errors are
    ''' reported through VErr rather than thrown.
    ''' </summary>
    Public Sub DeleteDesignation()
        Dim lsSql As String
        Dim lblnNewTransaction As Boolean
        Dim llDesg As Object
        VErr = Nothing
        Try
            lblnNewTransaction = BeginTransaction()
            lsSql = "SELECT DesignationID FROM Designation WHERE ParentID = " & DesignationID & " "
            ' A non-Nothing value means at least one child exists, so the delete is refused.
            llDesg = GetValue(lsSql, "DataSource")
            If IsNothing(llDesg) = True Then
                lsSql = "DELETE FROM Designation WHERE DesignationID = " & DesignationID & ""
                DeleteData(lsSql, "DataSource")
            Else
                ' Err.Raise throws an exception whose message is the given description. The Catch
                ' block below then maps it to ERROR_REFERENCE_WITH_DESIGNATION.
                Err.Raise(24, , "FK_Designation_Designation")
            End If
            CommitTransaction(lblnNewTransaction)
        Catch ex As Exception
            RollBackTransaction(lblnNewTransaction)
            VErr = New VError
            Dim llErrCode As Long
            Dim sErrMsg As String
            Dim lsMessage As String = ex.Message
            Select Case lsMessage
                Case "FK_Designation_Designation"
                    llErrCode = ERROR_REFERENCE_WITH_DESIGNATION
                    sErrMsg = GetErrorMessage(llErrCode)
                Case "FK_Person_Designation"
                    llErrCode = ERROR_REFERENCE_WITH_EXISTING_PERSON
                    sErrMsg = GetErrorMessage(llErrCode)
                Case "FK_Record$DepartmentExam_Designation"
                    llErrCode = ERROR_REFERENCE_WITH_DEPARTMENTEXAM
                    sErrMsg = GetErrorMessage(llErrCode)
                Case "FK_Designation_Record$Location"
                    llErrCode = ERROR_REFERENCE_WITH_EXISTING_LOCATION
                    sErrMsg = GetErrorMessage(llErrCode)
                Case "FK_Exp_ExamDetails_Record$Location"
                    llErrCode = ERROR_REFERENCE_WITH_EXAMDETAILS
                    sErrMsg = GetErrorMessage(llErrCode)
                Case Else
                    ' The literal is 34 characters long. Any message starting with it is passed to
                    ' the caller verbatim instead of being replaced by the generic text.
                    If Left(lsMessage, 34) = "This Designation Id is referred in" Then
                        llErrCode = ERROR_UNKNOWN
                        sErrMsg = lsMessage
                    Else
                        llErrCode = ERROR_UNKNOWN
                        sErrMsg = GetErrorMessage(llErrCode)
                    End If
            End Select
            VErr.SetErrorMsg(llErrCode, sErrMsg)

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Copies the first row of the table into the given object. Because of On Error Resume Next, a
    ''' column that is missing or cannot be converted (for example a null) is skipped and leaves
    ''' that property unchanged, and the remaining columns are still copied.
    ''' </summary>
    Private Sub Initialise_Designation(ByRef pyDesignation As Designation, ByVal pdtDesignation As DataTable)
        On Error Resume Next
        With pyDesignation
            .DesignationName = pdtDesignation.Rows(0)("DesignationName")
            .DesignationShortName = pdtDesignation.Rows(0)("DesignationShortName")
            .ClassID = pdtDesignation.Rows(0)("ClsID")
            .CadreID = pdtDesignation.Rows(0)("CadreID")
            .IsTechnical = pdtDesignation.Rows(0)("IsTechnical")
            .RetirementAge = pdtDesignation.Rows(0)("RetirementAge")
            .PostCategory = pdtDesignation.Rows(0)("PostCategory")
            .CreatedOn = pdtDesignation.Rows(0)("CreatedOn")
            .ModifiedOn = pdtDesignation.Rows(0)("ModifiedOn")
            .CreatedOfficeId = pdtDesignation.Rows(0)("CreatedOfficeId")
            .OrgID = pdtDesignation.Rows(0)("OrgID")
            .ParentID = pdtDesignation.Rows(0)("ParentID")
            ' DesignationID writes through to the inherited ID, so it is set on the target object
            ' just like the other fields.
            .DesignationID = pdtDesignation.Rows(0)("DesignationID")
            .AuthorityType = pdtDesignation.Rows(0)("AuthorityType")
        End With
    End Sub

    ''' <summary>
    ''' Returns full Designation rows for the IDs that clsFunctions.GetRelative produces for this
    ''' table, the given starting IDs, the hierarchy direction and the level. IncludeMe is passed
    ''' straight through.
    ''' </summary>
    Public Function GetRelative(ByVal psId As String, _
                             ByVal penType As clsEnums.TypeofHierarchy, _
                             ByVal Level As Integer, _
                             Optional ByVal IncludeMe As Boolean = True) As DataTable
        Try


            ' The ID list goes straight into an IN clause, so it must be a comma-separated list of
            ' numbers for the query to run.
            Dim lsSql As String = "select * from Designation where DesignationID in (" & clsFunctions.GetRelative("Designation", psId, penType, Level, IncludeMe) & ")"
            Dim ldtChildReln As DataTable
            ' Any exception in this block is discarded, and the function then returns Nothing
            ' instead of a table.
            ldtChildReln = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            GetRelative = ldtChildReln

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Performs no cleanup beyond suppressing finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Hands the cycle check for the Designation table to the base class, using this record's ID
    ''' and the proposed new parent.
    ''' </summary>
    Public Function ChkCyclicRef(ByVal piID As Int32, ByVal piNewParentId As Int32) As Boolean
        Try

            Return MyBase.ChkCyclicRef("Designation", piID, piNewParentId)

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function
    ''' <summary>
    ''' Returns the designation of each listed person by joining Person.DesignID to Designation. The
    ''' '$' characters in the stored name are replaced with spaces to form PersonName. The ID list
    ''' must pass CheckIdList.
    ''' </summary>
    Public Function GetDesignationByPersonId(ByVal psPersonId As String) As DataSet
        Try
            Dim lsql As String = "Select DesignationID, DesignationName, DesignationShortName, Replace(P.Name,'$',' ') as PersonName, PersonId,D.OrgID,D.AuthorityType From Designation D Inner Join Person P On D.DesignationID=P.DesignID Where P.PersonId IN (" & CheckIdList(psPersonId) & ")"

            Dim ds As DataSet
            ds = clsDataAccessFunctions.GetData(lsql, "", Nothing, "DataSource")
            Return ds
        Catch ex As Exception
            ' Logs the failure before rethrowing, so the error is recorded even if the caller
            ' handles it.
            ErrorLog(Today, "RALNETEC.CoServer", "Designation", "GetDesignationByPersonId", ex.Message)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Same lookup pattern as GetDesignationByName, but it matches the trimmed SysCode. An OrgID of
    ''' 0 or less drops the organisation filter, and no match gives "".
    ''' </summary>
    Public Function GetDesignationBySysCode(ByVal psSysCode As String, Optional ByVal piOrgID As Int32 = 1) As String
        Dim lsSql As String
        Dim ldt As DataTable
        Try

            lsSql = "SELECT DesignationID FROM Designation WHERE SysCode = '"
            lsSql += psSysCode.Trim().Replace("'", "''")
            lsSql += "'"
            If piOrgID > 0 Then lsSql = lsSql & " AND (OrgID IS NULL OR OrgID = " & piOrgID & ")"
            ldt = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
            If ldt.Rows.Count <> 0 Then
                GetDesignationBySysCode = Convert.ToString(ldt.Rows(0)(0))
            Else
                GetDesignationBySysCode = ""
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function
    Private Shared Function CheckIdList(ByVal psList As String) As String
        ' Only whole numbers separated by commas, e.g. "3, 7,-1"; anything else throws.
        If Not System.Text.RegularExpressions.Regex.IsMatch(psList, "^\s*-?[0-9]+(\s*,\s*-?[0-9]+)*\s*$") Then
            Throw New ArgumentException("Invalid id list.")
        End If
        ' The list is returned unchanged, including any spaces, once it has passed the pattern
        ' check.
        Return psList
    End Function
#End Region

End Class
