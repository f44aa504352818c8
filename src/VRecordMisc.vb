' Maps rows of the Record$Misc table to an object whose properties hold the columns. Its methods
' build SQL text from those properties to insert, update, delete and read rows. CreateMisc,
' UpdateMisc and DeleteMisc each call BeginTransaction, run a duplicate-name or child check, issue
' the statement, call CreateRecord, UpdaeRecord or DeleteRecord, and then commit. On any exception
' they roll back and store an error code in VErr instead of throwing. GetMisc returns a filtered,
' sorted table, while GetMiscByID fills a fresh instance through Initialise_Misc. The duplicate
' check reads the current Flag and MiscID, so both must be set before a create or update.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports RALNETEC.DataAccess.ClsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions
#End Region
Public Class VRecordMisc
    Inherits VRecord
    Implements IDisposable
#Region "Constants"
    ''' <summary>
    ''' These values are read only by the constructor, which copies them into the classification
    ''' properties.
    ''' </summary>
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDMisc As Long = 13

#End Region
    ''' <summary>
    ''' Used as the key in the WHERE clause of update and delete. When above zero, it is also
    ''' excluded from the duplicate checks so that a row is not matched against itself.
    ''' </summary>
    Private _miMiscID As Integer
    'Primary Identifier for Misc
    Private _msMiscCode As String
    Private _miCreatedOfficeId As Integer

    Private _msMiscName As String
    Private _msRemarks As String
    ''' <summary>
    ''' Flag is part of both duplicate checks, so the same name may exist under different Flag
    ''' values without counting as a clash.
    ''' </summary>
    Private _mbtFlag As Byte
    ''' <summary>
    ''' GetMisc treats rows whose OrgID is null as shared and returns them for any organisation,
    ''' alongside the requested organisation's own rows.
    ''' </summary>
    Private _miOrgID As Integer

    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
#Region "Enumeration"
    Public Enum MISC_TYPE
        SCHEME = 1
        RECRUITMENT_MEDIUM = 2
        TRAINING_INSTITUTE = 3
        TRAINING_SUBJECT = 4
        EXAMINATION_SUBJECT = 5
        INCREMENT = 6
        PENTION_TYPE = 7
        PAY_FIXATION = 8
        CLASS_TYPE = 9
        Chambers_Utilities = 10
        Pillar_Boxes = 11
        TITLE = 12
    End Enum

#End Region
    ''' <summary>
    ''' CreateMisc, UpdateMisc and DeleteMisc all overwrite this field, so read it immediately after
    ''' the call whose outcome is wanted.
    ''' </summary>
    Public VErr As VError
#Region "Properties"
    ''' <summary>
    ''' Every instance gets ClassID 6, SubClassID 9, TypeID 13 and SubTypeID 0, including the
    ''' instances created inside GetMiscByID.
    ''' </summary>
    Public Sub New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDMisc
        SubTypeID = 0
    End Sub
    Public Property MiscID() As Integer
        Get
            Return _miMiscID
        End Get
        Set(ByVal Value As Integer)
            _miMiscID = Value
        End Set
    End Property

    Public Property CreatedOfficeId() As Integer
        Get
            Return _miCreatedOfficeId
        End Get
        Set(ByVal value As Integer)
            _miCreatedOfficeId = value
        End Set
    End Property

    Public Property MiscCode() As String
        Get
            Return _msMiscCode
        End Get
        Set(ByVal Value As String)
            _msMiscCode = Value
        End Set
    End Property


    Public Property MiscName() As String
        Get
            Return _msMiscName
        End Get
        Set(ByVal Value As String)
            _msMiscName = Value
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
    Public Property Flag() As Byte
        Get
            Return _mbtFlag
        End Get
        Set(ByVal Value As Byte)
            _mbtFlag = Value
        End Set
    End Property

    Public Property OrgID() As Integer
        Get
            Return _miOrgID
        End Get
        Set(ByVal value As Integer)
            _miOrgID = value
        End Set
    End Property

    Public Property CreatedOn() As Date
        Get
            Return _mdtCreatedOn
        End Get
        Set(ByVal value As Date)
            _mdtCreatedOn = value
        End Set
    End Property
    Public Property ModifiedOn() As Date
        Get
            Return _mdtModifiedOn
        End Get
        Set(ByVal value As Date)
            _mdtModifiedOn = value
        End Set
    End Property


#End Region

#Region "Methods for Adding, Updating, Deleting Records"

    ''' <summary>
    ''' The new row's MiscID is taken from LeafID as it stands after CreateRecord. The duplicate
    ''' check runs after CreateRecord, so a clash is raised inside the open transaction and the
    ''' handler's rollback follows it.
    ''' </summary>
    Public Sub CreateMisc()
        Dim lbTransStarted As Boolean
        VErr = Nothing
        Try

            lbTransStarted = BeginTransaction()
            CreateRecord()

            ' Passing -1 leaves out the OrgID clause, so a name clashes with a row of the same
            ' Flag in any organisation. A new object with MiscID 0 excludes no row.
            If DuplicateName(MiscName, -1) = True Then

                Throw New Exception("ERROR_DUPLICATE_MISCNAME")

            End If

            Dim lsSql As String

            ' Numbers are spliced in directly, and strings and dates go through GetQuote.
            ' CreatedOn and ModifiedOn come straight from the properties, so a Date that was never
            ' set is written as DateTime.MinValue.
            lsSql = "INSERT INTO Record$Misc(MiscID,CreatedOfficeId,MiscCode, MiscName,Remarks,ParentID,Flag,OrgID,CreatedOn,ModifiedOn) " & _
                    " VALUES (" & LeafID & ", " & _
                    CreatedOfficeId & " , " & _
                            GetQuote(MiscCode, False) & ", " & _
                            GetQuote(MiscName, False) & ", " & _
                            GetQuote(Remarks, False) & "," & ParentID & "," & _
                            Flag & "," & OrgID & ", " & _
                            GetQuote(CreatedOn, False) & ", " & _
                            GetQuote(ModifiedOn, False) & ")"

            ' The commit is reached only when AddData returns without an exception; otherwise
            ' control goes to the handler.
            AddData(lsSql, "Record$Misc", "DataSource")
            CommitTransaction(lbTransStarted)

        Catch ex As Exception
            ErrorLog(Today, "Misc", "VRecordMisc", "CreateMisc", ex.Message)
            RollBackTransaction(lbTransStarted)
            Dim lErr As Long
            Dim lsErr As String
            VErr = New VError()
            ' Errors are matched on the exact message text; anything unmatched becomes code 1. The
            ' exception is not rethrown, so callers must read VErr, which is cleared when the call
            ' starts and assigned on failure.
            Select Case ex.Message
                Case "FK_Record$Misc_Organisation"
                    lErr = ERROR_NO_SUCH_ORGANISATION
                    lsErr = GetErrorMessage(lErr)


                Case "FK_Record$Misc_Record$Location"
                    lErr = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErr = GetErrorMessage(lErr)

                Case "ERROR_DUPLICATE_MISCNAME"
                    lErr = ERROR_DUPLICATE_NAME
                    lsErr = GetErrorMessage(lErr)

                Case "ERROR_DUPLICATE_MISCSHORTNAME"
                    lErr = ERROR_DUPLICATE_SHORTNAME
                    lsErr = GetErrorMessage(lErr)
                Case Else
                    lErr = ERROR_UNKNOWN
                    lsErr = GetErrorMessage(lErr)
            End Select
            VErr.SetErrorMsg(lErr, lsErr)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Each filter is a comma-separated list that becomes an IN clause joined with AND, and an
    ''' empty string leaves that column unfiltered. For example, psMiscID "3, 7" passes
    ''' IsNumericList and adds MC.MiscID IN (3, 7). The self join supplies the parent's code and
    ''' name, which are null for a row with no matching parent.
    ''' </summary>
    Public Function GetMisc(ByVal plOrgID As Long, Optional ByVal psMiscID As String = "",
                             Optional ByVal psMiscCode As String = "", Optional ByVal psMiscName As String = "",
                              Optional ByVal psParentID As String = "",
                            Optional ByVal psFlag As String = "",
                            Optional ByVal psSortOn As String = "MC.MiscName",
                            Optional ByVal pbSortOrder As Boolean = True) As DataTable
        ' Any exception, including the ArgumentExceptions below, is raised to the caller.
        Try
            Dim lsSql As String


            lsSql = "SELECT MC.MiscID,MC.MiscCode,MC.MiscName,MC.Remarks, " & _
                   "MC.ParentID,MC.Flag,MC.OrgID,MP.MiscCode AS ParentMiscCode, " & _
                   "MP.MiscName AS ParentMiscName, " & _
                   "MC.CreatedOn,MC.ModifiedOn, MC.CreatedOfficeId FROM Record$Misc MC " & _
                   "LEFT OUTER JOIN Record$Misc MP on MP.MiscID = MC.ParentID " & _
                   "WHERE(MC.OrgID IS NULL OR MC.OrgID = " & plOrgID & ")"

            If psMiscID <> "" Then
                If Not IsNumericList(psMiscID) Then
                    Throw New ArgumentException("Invalid MiscID list")
                End If
                lsSql &= " AND  MC.MiscID IN (" & psMiscID & ")"
            End If


            If psMiscCode <> "" Then
                ' Code and name lists go through GetQuoteForIn instead of the numeric check used
                ' for ID and Flag lists.
                lsSql &= " AND  MC.MiscCode IN (" & GetQuoteForIn(psMiscCode) & ")"
            End If


            If psMiscName <> "" Then
                lsSql &= " AND  MC.MiscName IN (" & GetQuoteForIn(psMiscName) & ")"
            End If


            If psParentID <> "" Then
                If Not IsNumericList(psParentID) Then
                    Throw New ArgumentException("Invalid ParentID list")
                End If
                lsSql &= " AND  MC.ParentID  IN (" & psParentID & ")"
            End If


            If psFlag <> "" Then
                If Not IsNumericList(psFlag) Then
                    Throw New ArgumentException("Invalid Flag list")
                End If
                lsSql &= " AND  MC.Flag IN (" & psFlag & ")"
            End If

            ' The sort text may hold only letters, digits, underscore, dot, comma, whitespace,
            ' brackets and dollar, so "MC.Flag, MC.MiscName" passes. The direction word is
            ' appended after the whole text, so in SQL it applies only to the last column listed.
            If Not IsSafeSortExpression(psSortOn) Then
                Throw New ArgumentException("Invalid sort expression")
            End If
            lsSql &= " Order by " & psSortOn & "  "
            lsSql &= IIf(pbSortOrder, "Asc", "DESC")
            ' Only the first table of the returned DataSet is passed back.
            GetMisc = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Each comma-separated piece, once trimmed, must parse as a Long. "1,,2" and a trailing comma
    ''' both fail because an empty piece does not parse. A leading sign such as "-5" is accepted.
    ''' </summary>
    Private Function IsNumericList(ByVal psList As String) As Boolean
        For Each lsItem As String In psList.Split(","c)
            Dim llValue As Long
            If Not Long.TryParse(lsItem.Trim(), llValue) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function IsSafeSortExpression(ByVal psSortOn As String) As Boolean
        ' Nothing is refused here, before the pattern runs, because Regex.IsMatch throws on a null
        ' input.
        If psSortOn Is Nothing Then
            Return False
        End If
        Return Regex.IsMatch(psSortOn, "^[A-Za-z0-9_.,\s\[\]\$]*$")
    End Function

    ''' <summary>
    ''' checks Duplicate Name
    ''' </summary>
    ''' <param name="psMisName">string</param>
    ''' <param name="piOrgID">integer </param>
    ''' <returns>boolean</returns>
    Private Function DuplicateName(ByVal psMisName As String, Optional ByVal piOrgID As Integer = -1) As Boolean
        Try
            Dim lsSql As String
            Dim liMiscID As Object
            ' The match requires the exact name together with the object's current Flag. When
            ' MiscID is above zero that row is excluded, so for an object with MiscID 12 and Flag
            ' 3, only other rows with the same name and Flag 3 count.
            lsSql = "SELECT MiscID FROM Record$Misc " & _
                    "WHERE  MiscName = " & GetQuote(psMisName, False) & " AND  " & _
                    "Flag = " & Flag & "" & IIf(MiscID > 0, "AND MiscID <> " & MiscID & " ", "")
            ' Both callers in this class pass -1, so this organisation clause is not added for
            ' them.
            If piOrgID > 0 Then
                lsSql &= " AND (OrgID IS NULL OR OrgID = " & piOrgID & ")"
            End If

            liMiscID = GetValue(lsSql, "DataSource")
            ' Any returned MiscID counts as a duplicate. A failed lookup is raised.
            If Not liMiscID Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        End Try
    End Function
    ''' <summary>
    ''' checks Duplicate Code
    ''' </summary>
    ''' <param name="psMiscCode">string</param>
    ''' <param name="piOrgID">integer</param>
    ''' <returns>boolean</returns>
    Private Function DuplicateCode(ByVal psMiscCode As String, Optional ByVal piOrgID As Integer = -1) As Boolean
        Try
            Dim lsSql As String
            Dim liMiscID As Object
            ' Mirrors DuplicateName, but matches on MiscCode instead of MiscName under the same
            ' Flag and MiscID conditions.
            lsSql = "SELECT MiscID FROM Record$Misc " & _
                    "WHERE  MiscCode = " & GetQuote(psMiscCode, False) & " AND  " & _
                    "Flag = " & Flag & "" & IIf(MiscID > 0, "AND MiscID <> " & MiscID & " ", "")
            If piOrgID > 0 Then
                lsSql &= " AND (OrgID IS NULL OR OrgID = " & piOrgID & ")"
            End If

            liMiscID = GetValue(lsSql, "DataSource")
            If Not liMiscID Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        End Try
    End Function

    ''' <summary>
    ''' Returns a new VRecordMisc rather than filling the current one. The result is typed Object,
    ''' so callers cast it before use.
    ''' </summary>
    Public Function GetMiscByID(ByVal plMiscID As Long) As Object
        Try
            Dim lsSql As String
            lsSql = "SELECT MC.MiscID,MC.MiscCode,MC.MiscName,MC.Remarks, " & _
                     "MC.ParentID,MC.Flag,MC.OrgID,MP.MiscCode AS ParentMiscCode, " & _
                     "MP.MiscName AS ParentMiscName,MC.CreatedOn, " & _
                     "MC.ModifiedOn, MC.CreatedOfficeId " & _
                     "FROM Record$Misc MC " & _
                     "LEFT OUTER JOIN Record$Misc MP on MP.MiscID = MC.ParentID " & _
                     "WHERE(MC.MiscID = " & plMiscID & ")"

            Dim ldtMisc As DataTable
            ldtMisc = GetData(lsSql, "", Nothing, "DataSource").Tables(0)

            ' No matching row returns Nothing, so callers must test the result before using it;
            ' an error is raised to the caller.
            If ldtMisc.Rows.Count <> 0 Then
                Dim lMisc As New VRecordMisc
                Initialise_Misc(lMisc, ldtMisc)
                Return lMisc
            End If

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)

        Finally

        End Try
    End Function
    ''' <summary>
    ''' Unlike CreateMisc, the duplicate check runs before any other work, and failures are not
    ''' written to ErrorLog. The row's own MiscID is excluded from the check, so saving an unchanged
    ''' name passes. CreatedOn and CreatedOfficeId are not in the SET list and keep their stored
    ''' values.
    ''' </summary>
    Public Sub UpdateMisc()
        Dim lbTransReqd As Boolean
        VErr = Nothing
        Try
            lbTransReqd = BeginTransaction()
            If DuplicateName(MiscName, -1) = True Then Throw New Exception("ERROR_DUPLICATE_MISCNAME")
            Dim lsSql As String
            lsSql = "UPDATE Record$Misc " & _
                    " SET MiscCode = " & GetQuote(MiscCode, False) & ", " & _
                    "MiscName= " & GetQuote(MiscName, False) & ", " & _
                    " Remarks = " & GetQuote(Remarks, False) & ", " & _
                    "ParentID = " & ParentID & ", " & _
                    "Flag = " & GetQuote(CStr(Flag), False) & ", " & _
                    "OrgID = " & OrgID & ", " & _
                    "ModifiedOn = " & GetQuote(ModifiedOn, False) & " " & _
                    " WHERE MiscID = " & MiscID & " "
            UpdateData(lsSql, "DataSource")
            ' UpdaeRecord runs after the row update and before the commit, inside the same
            ' transaction.
            UpdaeRecord()

            CommitTransaction(lbTransReqd)
        Catch ex As Exception
            RollBackTransaction(lbTransReqd)
            Dim lErr As Long
            Dim lsErr As String
            VErr = New VError()
            Select Case ex.Message
                Case "FK_Record$Misc_Organisation"
                    lErr = ERROR_NO_SUCH_ORGANISATION
                    lsErr = GetErrorMessage(lErr)


                Case "FK_Record$Misc_Record$Location"
                    lErr = ERROR_NO_SUCH_LOCATION_EXIST
                    lsErr = GetErrorMessage(lErr)

                Case "ERROR_DUPLICATE_MISCNAME"
                    lErr = ERROR_DUPLICATE_NAME
                    lsErr = GetErrorMessage(lErr)

                Case "ERROR_DUPLICATE_MISCSHORTNAME"
                    lErr = ERROR_DUPLICATE_SHORTNAME
                    lsErr = GetErrorMessage(lErr)
                Case Else
                    lErr = ERROR_UNKNOWN
                    lsErr = GetErrorMessage(lErr)
            End Select
            VErr.SetErrorMsg(lErr, lsErr)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' The child check comes first, then the row is deleted and DeleteRecord is called. Constraint
    ''' names from other tables, such as the GIS or exam detail references, map to specific codes
    ''' only when the exception text equals the name exactly.
    ''' </summary>
    Public Sub DeleteMisc()
        Dim lbTransStarted As Boolean
        VErr = Nothing
        Try
            lbTransStarted = BeginTransaction()

            '   First ensure that the Misc entry is not parent to another

            Dim lsSql As String

            ' GetValue yields one child's MiscID. Any value above zero is raised with the
            ' self-reference constraint's text, so the handler maps it to
            ' ERROR_REFERENCE_WITH_PARENTRECORD just as it would a database constraint failure.
            lsSql = "SELECT MiscID FROM Record$Misc WHERE ParentID = " & MiscID & ""
            Dim liMiscId As Object
            liMiscId = GetValue(lsSql, "DataSource")
            If liMiscId > 0 Then
                Err.Raise(25, , "FK_Record$Misc_Record$Misc")

            End If
            lsSql = "DELETE FROM Record$Misc WHERE MiscID = " & MiscID & ""
            DeleteData(lsSql, "DataSource")
            DeleteRecord()

            CommitTransaction(lbTransStarted)

        Catch ex As Exception

            RollBackTransaction(lbTransStarted)

            Dim lErr As Long
            Dim lsErr As String

            VErr = New VError

            Select Case ex.Message
                Case "FK_Record$Misc_Record$Misc"
                    lErr = ERROR_REFERENCE_WITH_PARENTRECORD
                    lsErr = GetErrorMessage(lErr)
                Case "FK_Record$GIS_Record$Misc"
                    lErr = ERROR_REFERENCE_WITH_GIS
                    lsErr = GetErrorMessage(lErr)
                Case "FK_Exp_ExamDetails_Record$Misc_ExamSubject"
                    lErr = ERROR_REFERENCE_WITH_EXAMDETAILS
                    lsErr = GetErrorMessage(lErr)
                Case "FK_Exp_ExamDetails_Record$Misc_Institute"
                    lErr = ERROR_REFERENCE_WITH_EXAMDETAILS
                    lsErr = GetErrorMessage(lErr)
                Case Else
                    lErr = ERROR_UNKNOWN
                    lsErr = GetErrorMessage(lErr)
            End Select

            VErr.SetErrorMsg(lErr, lsErr)

        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Copies only the first row onto the given instance, converting each column on assignment. A
    ''' DBNull in a column assigned to a String property, such as Remarks, fails that conversion,
    ''' and the error is raised to the caller of GetMiscByID. MiscID is also copied into LeafID,
    ''' which CreateMisc uses as the key.
    ''' </summary>
    Private Sub Initialise_Misc(ByRef pyMisc As VRecordMisc, ByVal pdtMisc As DataTable)
        Try
            With pyMisc
                .MiscCode = pdtMisc.Rows(0)("MiscCode")
                .MiscName = pdtMisc.Rows(0)("MiscName")
                .Remarks = pdtMisc.Rows(0)("Remarks")
                .ParentID = pdtMisc.Rows(0)("ParentID")
                .Flag = pdtMisc.Rows(0)("Flag")
                .CreatedOn = pdtMisc.Rows(0)("CreatedOn")
                .ModifiedOn = pdtMisc.Rows(0)("ModifiedOn")
                .CreatedOfficeId = pdtMisc.Rows(0)("CreatedOfficeId")
                .OrgID = pdtMisc.Rows(0)("OrgID")
                .MiscID = pdtMisc.Rows(0)("MiscID")
                .LeafID = pdtMisc.Rows(0)("MiscID")
            End With
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Only suppresses finalization; no resources are released in this method.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
End Class
