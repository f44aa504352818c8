' Maps one constituency member onto the Record$Constituency_Member table, layered over the
' inherited constituency record. New stamps the record's class and type identifiers, and the
' properties hold the row's columns, with the member id kept in the inherited LeafID. Create,
' update and delete each run in one transaction that covers both the member row and the inherited
' record. They report failures through VErr instead of throwing. The two readers build SELECT text
' by concatenation after checking id, type and sort inputs against patterns, and the by-id reader
' copies its row into a fresh instance through Initialise_ConstituencyMember.
Imports RALNETEC.DataAccess
Imports System.Text.RegularExpressions

Public Class VRConstituencyConstituencyMember
    Inherits VRecordConstituency
    Implements IDisposable

    ''' <summary>
    ''' Fixed identifiers that New copies into the inherited ClassID, SubClassID, TypeID and
    ''' SubTypeID, so every instance is tagged the same way before any base-class call is made.
    ''' </summary>
    Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDConstituency As Long = 11
    Private Const CnstSubTypeIDConstituencyMember As Long = 2

    Private _miConstituencyMemberID As Integer
    Private _miCreatedOfficeId As Integer
    Private _miConstituencyTypeID As Integer
    Private _msConstituencyMemberName As String
    Private _msConstituencyMemberCode As String
    Private _mdtAppointmentDate As Date
    Private _mdtEndDate As Date
    Private _miOrgID As Integer
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date

    Public Sub New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDConstituency
        SubTypeID = CnstSubTypeIDConstituencyMember
    End Sub

    ''' <summary>
    ''' The value lives in the inherited LeafID, so setting it changes the id used both by the
    ''' base-class record calls and by the MemberID in every SQL statement below.
    ''' </summary>
    Public Property ConstituencyMemberID() As Integer
        Get
            Return LeafID
        End Get
        Set(ByVal Value As Integer)
            LeafID = Value
        End Set
    End Property
    Public Property CreatedOfficeId As Integer
        Get
            Return _miCreatedOfficeId
        End Get
        Set(ByVal Value As Integer)
            _miCreatedOfficeId = Value
        End Set
    End Property

     Public Property ConstituencyTypeID() As Integer
        Get
            Return _miConstituencyTypeID
        End Get
        Set(ByVal Value As Integer)
            _miConstituencyTypeID = Value
        End Set
    End Property
    Public Property ConstituencyMemberName() As String
        Get
            Return _msConstituencyMemberName
        End Get
        Set(ByVal Value As String)
            _msConstituencyMemberName = Value
        End Set
    End Property
    Public Property ConstituencyMemberCode() As String
        Get
            Return _msConstituencyMemberCode
        End Get
        Set(ByVal Value As String)
            _msConstituencyMemberCode = Value
        End Set
    End Property
    Public Property AppointmentDate As Date
        Get
            Return _mdtAppointmentDate
        End Get
        Set(ByVal Value As Date)
            _mdtAppointmentDate = Value
        End Set
    End Property
    Public Property EndDate As Date
        Get
            Return _mdtEndDate
        End Get
        Set(ByVal Value As Date)
            _mdtEndDate = Value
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

    ''' <summary>
    ''' Only the INSERT writes this column; the UPDATE leaves the stored value as it was.
    ''' </summary>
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

    ''' <summary>
    ''' Inserts the base constituency record and then the member row in one transaction. A failure
    ''' is logged, rolled back and turned into a VError code instead of being thrown.
    ''' </summary>
    Public Sub CreateConstituencyMember()
        Dim lsSQl As String
        Dim lbMark As Boolean
        Dim llErrNo As Long
        Dim lsErrorDescription As String
        ' Cleared first so that VErr being Nothing after the call means success; callers must
        ' check it, because no exception leaves this method.
        VErr = Nothing
        Try
            lbMark = BeginTransaction()
            ' Runs before the INSERT and inside the same transaction. The INSERT takes MemberID
            ' from LeafID, so LeafID must hold the member's id by the time the SQL text is built.
            Call CreateConstituency()
            lsSQl = "INSERT INTO Record$Constituency_Member" & _
                    "(MemberID, CreatedOfficeId,ConstituencyTypeID,MemberName,MemberCode, " & _
                    "AppointmentDate,EndDate,OrgID,CreatedOn,ModifiedOn) " & _
                    "VALUES (" & LeafID & ", " & CreatedOfficeId & " , " & _
                    ConstituencyTypeID & ", " & GetQuote(ConstituencyMemberName) & _
                    ", " & GetQuote(ConstituencyMemberCode) & "," & GetQuote(AppointmentDate) & _
                    ", " & GetQuote(EndDate) & "," & OrgID & ", " & GetQuote(CreatedOn) & _
                    " , " & GetQuote(ModifiedOn) & " ) "
            Call AddData(lsSQl, "Record$Constituency_Member")
            CommitTransaction(lbMark)
        Catch ex As Exception
            Call ErrorLog(Today, "ConstituencyMember", "VRConstituencyConstituencyMember", "CreateConstituencyMember", ex.Message)
            ' The same flag returned by BeginTransaction is handed back here, just as
            ' CommitTransaction gets it on success.
            RollBackTransaction(lbMark)
            VErr = New VError
            ' The whole message is compared with each constraint name, so a message with any extra
            ' text, even one naming a listed constraint, falls through to ERROR_UNKNOWN.
            Select Case ex.Message
            Case "FK_Record$Constituency_Types_Organisation" 'The OrgID may be incorrect
                llErrNo = ERROR_NO_SUCH_ORGANISATION
                lsErrorDescription = GetErrorMessage(llErrNo)
            Case "FK_Record$Constituency_Member_Record$Constituency_Types"
                llErrNo = ERROR_NO_SUCH_CONSTITUENCYTYPE
                lsErrorDescription = GetErrorMessage(llErrNo)
            Case "FK_Record$Constituency_Member_Record$Location"
                llErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                lsErrorDescription = GetErrorMessage(llErrNo)
            Case Else
                llErrNo = ERROR_UNKNOWN
                lsErrorDescription = GetErrorMessage(llErrNo)
            End Select
            VErr.SetErrorMsg(llErrNo, lsErrorDescription)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Lists one organisation's members. The inner join leaves out members whose ConstituencyTypeID
    ''' has no type row. Each filter is a comma list, and an empty string means no filter. A
    ''' rejected filter ends in the Catch, so the caller gets Nothing instead of a table; any other
    ''' failure is raised.
    ''' </summary>
    Public Function GetConstituencyMember(ByVal plOrgID As Long, Optional ByVal psConstituencyMemberID As String = "", Optional ByVal psConstituencyTypeID As String = "", Optional ByVal psConstituencyMemberName As String = "", Optional ByVal psConstituencyMemberCode As String = "", Optional ByVal psConstituencyType As String = "", Optional ByVal psSortOn As String = "CM.MemberName", Optional ByVal pbSortOrder As Boolean = True) As DataTable
        Dim lsSQL As String
        Dim ldtConstituencyMemberList As DataTable

        Try
            lsSQL = "SELECT CM.MemberID,CM.ConstituencyTypeID,CM.MemberName,CM.MemberCode, " & _
                "CM.AppointmentDate,CM.EndDate,CM.OrgID,CT.ConstituencyNo,CT.ConstituencyName, " & _
                "CM.CreatedOn, CM.ModifiedOn,CM.CreatedOfficeID " & _
                "FROM Record$Constituency_Member CM INNER JOIN Record$Constituency_Types CT " & _
                "ON CT.ConstituencyTypeID = CM.ConstituencyTypeID " & _
                "WHERE(CM.OrgID = " & plOrgID & ")"
            ' The id pattern accepts signed integers separated by commas with optional spaces,
            ' e.g. "3, -7 ,12". A value such as "3;4" fails and ends the query in the Catch.
            If psConstituencyMemberID <> "" Then
                RequireMatch(psConstituencyMemberID, "^\s*-?\d+\s*(,\s*-?\d+\s*)*$")
                lsSQL &= " AND  CM.MemberID IN (" & psConstituencyMemberID & ")"
            End If
            If psConstituencyTypeID <> "" Then
                RequireMatch(psConstituencyTypeID, "^\s*-?\d+\s*(,\s*-?\d+\s*)*$")
                lsSQL &= " AND  CM.ConstituencyTypeID IN (" & psConstituencyTypeID & ")"
            End If
            If psConstituencyMemberName <> "" Then
                ' Name and code lists go through GetQuoteForIn and are not checked against a
                ' pattern.
                lsSQL &= " AND  CM.MemberName IN (" & GetQuoteForIn(psConstituencyMemberName) & ")"
            End If
            If psConstituencyMemberCode <> "" Then
                lsSQL &= " AND  CM.MemberCode IN (" & GetQuoteForIn(psConstituencyMemberCode) & ")"
            End If
            If psConstituencyType <> "" Then
                ' Each item must be a number, such as 2 or 1.5, or a quoted string with doubled
                ' inner quotes and an optional N prefix. For example, "N'Ward', 'O''Neil Zone'"
                ' passes.
                RequireMatch(psConstituencyType, "^\s*(-?\d+(\.\d+)?|N?'([^']|'')*')\s*(,\s*(-?\d+(\.\d+)?|N?'([^']|'')*')\s*)*$")
                lsSQL &= " AND  CT.ConstituencyType IN (" & psConstituencyType & ")"
            End If

            ' Each sort key must be letters, digits, underscores, dots, $ or brackets, optionally
            ' followed by ASC or DESC. "CM.MemberName + 1" fails at the + sign.
            RequireMatch(psSortOn, "^\s*[\w\.\$\[\]]+(\s+(ASC|DESC))?\s*(,\s*[\w\.\$\[\]]+(\s+(ASC|DESC))?\s*)*$")
            ' The direction is added after the whole list, so it applies to the last key only.
            ' "CM.MemberName, CM.MemberCode" with False sorts codes descending but names
            ' ascending. A last key that carries its own direction keeps it.
            lsSQL &= " Order by " & psSortOn & "  "
            ' The check ignores case and needs whitespace before the keyword, so "CM.MemberCode
            ' desc" gets nothing added, while "CM.MemberCode" with True gets "Asc".
            If Not Regex.IsMatch(psSortOn, "\s(ASC|DESC)\s*$", RegexOptions.IgnoreCase) Then lsSQL &= IIf(pbSortOrder = True, "Asc", "DESC")
            ldtConstituencyMemberList = GetData(lsSQL).Tables(0)
            Return ldtConstituencyMemberList
        Catch ex As Exception
            ' VB fills the Err object from ex inside the Catch, so the re-raise carries the same
            ' number, source and description.
            If Not TypeOf ex Is ArgumentException Then Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has this MemberID; a failed query or load is raised. Otherwise it
    ''' returns a new instance, and Me is left unchanged.
    ''' </summary>
    Public Function GetConstituencyMemberByID(ByVal plConstituencyMemberID As Long) As Object
        Dim lsSQL As String
        Dim ldtConstituencyMember As DataTable
        Dim lyConstituencyMember As VRConstituencyConstituencyMember
        Try
            lsSQL = "SELECT CM.MemberID,CM.ConstituencyTypeID,CM.MemberName,CM.MemberCode, " & _
            "CM.AppointmentDate,CM.EndDate,CM.OrgID,CM.CreatedOn,CM.ModifiedOn, " & _
            "CM.CreatedOfficeId " & _
            "FROM Record$Constituency_Member CM " & _
            "WHERE(CM.MemberID = " & plConstituencyMemberID & ")"
            ' Only the first table of the returned DataSet is read; an empty table leaves
            ' lyConstituencyMember at Nothing.
            ldtConstituencyMember = GetData(lsSQL).Tables(0)
            If ldtConstituencyMember.Rows.Count <> 0 Then
                lyConstituencyMember = New VRConstituencyConstituencyMember
                Initialise_ConstituencyMember(lyConstituencyMember, ldtConstituencyMember)
            End If
            Return lyConstituencyMember
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the member row and then the base constituency record in one transaction, with the
    ''' same VErr reporting as CreateConstituencyMember.
    ''' </summary>
    Public Sub UpdateConstituencyMember()
        Dim lsSQL As String
        Dim lbMark As Boolean
        Dim llErrNo As Long
        Dim lsErrorDescription As String
        VErr = Nothing
        Try

            lbMark = BeginTransaction()
            ' The row is found by ConstituencyMemberID, which is LeafID, so it must be set first.
            ' Every other listed column is overwritten from the properties.
            lsSQL = "UPDATE Record$Constituency_Member " & _
                    " SET ConstituencyTypeID = " & GetQuote(CStr(ConstituencyTypeID)) & _
                      ", CreatedOfficeId = " & CreatedOfficeId & _
                    ",  MemberName= " & GetQuote(ConstituencyMemberName) & _
                    ",  MemberCode = " & GetQuote(ConstituencyMemberCode) & _
                    ", AppointmentDate = " & GetQuote(AppointmentDate) & _
                    ", EndDate = " & GetQuote(EndDate) & _
                    ", OrgID = " & OrgID & _
                    ", ModifiedOn = " & GetQuote(ModifiedOn) & _
                    "  WHERE MemberID = " & ConstituencyMemberID & " "
            Call UpdateData(lsSQL)

            ' Runs after the member row is written, and shares the same transaction, so a failure
            ' here also undoes that update.
            Call UpdateConstituency()
            CommitTransaction(lbMark)
        Catch ex As Exception
            Call ErrorLog(Today, "ConstituencyMember", "VRConstituencyConstituencyMember", "CreateConstituencyMember", ex.Message)
            RollBackTransaction(lbMark)
            VErr = New VError
            Select Case ex.Message
            Case "FK_Record$Constituency_Types_Organisation" 'The OrgID may be incorrect
                llErrNo = ERROR_NO_SUCH_ORGANISATION
                lsErrorDescription = GetErrorMessage(llErrNo)
            Case "FK_Record$Constituency_Member_Record$Constituency_Types"
                llErrNo = ERROR_NO_SUCH_CONSTITUENCYTYPE
                lsErrorDescription = GetErrorMessage(llErrNo)
            Case "FK_Record$Constituency_Member_Record$Location"
                llErrNo = ERROR_NO_SUCH_LOCATION_EXIST
                lsErrorDescription = GetErrorMessage(llErrNo)
            Case Else
                llErrNo = ERROR_UNKNOWN
                lsErrorDescription = GetErrorMessage(llErrNo)
            End Select
            VErr.SetErrorMsg(llErrNo, lsErrorDescription)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Removes the member row and then the base record as one unit, reporting failure through VErr.
    ''' </summary>
    Public Sub DeleteConstituencyMember()
        Dim lsSQL As String
        Dim lbMark As Boolean
        Dim llErrNo As Long
        Dim lsErrorDescription As String
        VErr = Nothing
        Try
            lbMark = BeginTransaction()
            lsSQL = "DELETE FROM Record$Constituency_Member WHERE MemberID = " & ConstituencyMemberID & ""
            ' The member row is deleted before DeleteRecord runs, and the rollback in the Catch
            ' undoes both if either step fails.
            Call DeleteData(lsSQL)
            Call DeleteRecord()
            CommitTransaction(lbMark)
        Catch ex As Exception
            RollBackTransaction(lbMark)
            VErr = New VError
            ' Only two constraint names are mapped here; the location constraint matched by create
            ' and update gives ERROR_UNKNOWN in this method.
            Select Case ex.Message
            Case "FK_Record$Constituency_Types_Organisation" 'The OrgID may be incorrect
                llErrNo = ERROR_NO_SUCH_ORGANISATION
                lsErrorDescription = GetErrorMessage(llErrNo)
            Case "FK_Record$Constituency_Member_Record$Constituency_Types"
                llErrNo = ERROR_NO_SUCH_CONSTITUENCYTYPE
                lsErrorDescription = GetErrorMessage(llErrNo)
            Case Else
                llErrNo = ERROR_UNKNOWN
                lsErrorDescription = GetErrorMessage(llErrNo)
            End Select
            VErr.SetErrorMsg(llErrNo, lsErrorDescription)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Copies row 0 of the table into the given instance. A DBNull in any column cannot be
    ''' converted to the String, Date or Integer property, so it raises through the Catch.
    ''' </summary>
    Private Sub Initialise_ConstituencyMember(ByRef pyConstituencyMember As VRConstituencyConstituencyMember, ByVal pdtConstituencyMember As DataTable)
        Try
            With pyConstituencyMember
                .ConstituencyMemberName = pdtConstituencyMember.Rows(0)("MemberName")
                .ConstituencyTypeID = pdtConstituencyMember.Rows(0)("ConstituencyTypeID")
                .ConstituencyMemberCode = pdtConstituencyMember.Rows(0)("MemberCode")
                .AppointmentDate = pdtConstituencyMember.Rows(0)("AppointmentDate")
                .EndDate = pdtConstituencyMember.Rows(0)("EndDate")
                .CreatedOn = pdtConstituencyMember.Rows(0)("CreatedOn")
                .ModifiedOn = pdtConstituencyMember.Rows(0)("ModifiedOn")
                .CreatedOfficeId = pdtConstituencyMember.Rows(0)("CreatedOfficeId")
                .OrgID = pdtConstituencyMember.Rows(0)("OrgID")
                ' Set last, so it writes LeafID on the new instance only after every other column
                ' has loaded.
                .ConstituencyMemberID = pdtConstituencyMember.Rows(0)("MemberID")
            End With
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing value is rejected along with any mismatch. Every rejection throws the same
    ''' ArgumentException, which GetConstituencyMember's Catch absorbs.
    ''' </summary>
    Private Sub RequireMatch(ByVal psValue As String, ByVal psPattern As String)
        If psValue Is Nothing OrElse Not Regex.IsMatch(psValue, psPattern, RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid query value.")
        End If
    End Sub

    ''' <summary>
    ''' Only stops finalization of the instance; nothing else is released here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
End Class
