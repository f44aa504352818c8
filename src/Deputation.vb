''' <summary>
''' Maps one Deputation table row to an object and holds the insert, update, delete and query calls
''' for it. A caller fills the properties, then calls CreateDeputation, UpdateDeputation or
''' DeleteDeputation. Each of these builds a SQL string from the properties and runs it between
''' BeginTransaction and CommitTransaction. On an exception it rolls back and leaves an error in the
''' public VErr field instead of throwing. GetDeputation returns a filtered, sorted DataTable for
''' one organisation, and GetDeputationByID returns a new Deputation filled from one row by
''' Initialise_Deputation, while KeepSafeChars filters the id lists and sort text spliced into the
''' query.
''' </summary>
Public Class Deputation
    Implements IDisposable

    '*******************************
    'PRIVATE variable declarations
    '*******************************
    Private _miDeputationID As Integer
    ''' <summary>
    ''' CreatedOfficeId, OfficeName, DeptID and OrgID mirror the columns of the same names; the SQL
    ''' builders read them through the public properties, so whatever was last assigned is what gets
    ''' written.
    ''' </summary>
    Private _miCreatedOfficeId As Integer
    Private _msOfficeName As String
    Private _miDeptID As Integer
    Private _miOrgID As Integer
    ''' <summary>
    ''' CreatedOn is written only by CreateDeputation, while ModifiedOn is written by both insert
    ''' and update, so a caller that wants the change time recorded must set it before calling
    ''' UpdateDeputation.
    ''' </summary>
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date

    '*******************************
    'PUBLIC variable declarations
    '*******************************
    Public VErr As VError

#Region "Public Properties"
    '*******************************
    'USED BY: All Public Methods
    '*******************************
    Public Property DeputationID() As Integer
        Get
            Return _miDeputationID
        End Get
        Set(ByVal Value As Integer)
            _miDeputationID = Value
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


    Public Property OfficeName() As String
        Get
            Return _msOfficeName
        End Get
        Set(ByVal Value As String)
            _msOfficeName = Value
        End Set
    End Property

    Public Property DepartmentID() As Integer
        Get
            Return _miDeptID
        End Get
        Set(ByVal Value As Integer)
            _miDeptID = Value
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

#End Region

    Public Sub CreateDeputation()
        ' **********************************************************************
        '   Purpose :   insert new location in the Deputation table

        '   Inputs  :

        '	Outputs :

        '	Returns :

        '	Date    : 03 Nov 2006

        '	Modification History :
        ' -<Date> <Modified by> <Brief of Modification

        '	Templates Added :
        '                   Scripts
        '           	    XSLTs
        '           	    Forms
        '           		Class Files
        ' **********************************************************************************

        Dim lError As String
        Dim lErrNum As Long
        Dim lsSql As String
        Dim lTrans As Boolean

        VErr = Nothing
        Try

            ' The value returned here is passed unchanged to CommitTransaction on success or to
            ' RollBackTransaction in the Catch, so both act on what this call began.
            lTrans = BeginTransaction

            ' DeputationID is not in the column list, so the insert ignores that property and this
            ' call does not set it afterwards; the string and date values go through GetQuote
            ' while the integers are appended with CStr.
            lsSql = "INSERT INTO Deputation(OfficeName,CreatedOfficeId, DeptID,OrgID,CreatedOn,ModifiedOn)" & " VALUES (" & RALNETEC.DataAccess.clsFunctions.GetQuote(OfficeName) & "," & CStr(CreatedOfficeId) & ", " & CStr(DepartmentID) & ", " & CStr(OrgID) & ", " & RALNETEC.DataAccess.clsFunctions.GetQuote(CreatedOn) & " , " & RALNETEC.DataAccess.clsFunctions.GetQuote(ModifiedOn) & " ) "

            RALNETEC.DataAccess.clsDataAccessFunctions.AddData(lsSql, "Deputation", "DataSource")

            CommitTransaction(lTrans)

        Catch ex As Exception

            ' Only the create path writes to the error log before rolling back; update and delete
            ' go straight to rollback.
            RALNETEC.DataAccess.clsFunctions.ErrorLog(Today, "Deputation", "Deputation", "Create Deputation", ex.Message)

            RollBackTransaction(lTrans)

            ' VErr is cleared at the start of each call and assigned here only on failure.
            VErr = New VError

            ' The whole exception message is compared with the constraint name, so only a message
            ' equal to FK_Deputation_Organisation maps to ERROR_NO_SUCH_ORGANISATION and any other
            ' message becomes ERROR_UNKNOWN.
            Select Case ex.Message
                Case "FK_Deputation_Organisation"
                    'Foreign Key violation
                    lErrNum = ERROR_NO_SUCH_ORGANISATION
                    lError = GetErrorMessage(lErrNum)
                Case Else
                    lErrNum = ERROR_UNKNOWN
                    lError = GetErrorMessage(lErrNum)
            End Select
            'SetErrorMsg method of vError Class
            VErr.SetErrorMsg(lErrNum, lError)

        Finally
        End Try
    End Sub

    Public Function GetDeputation(ByVal plOrgID As Long, Optional ByVal psDeputationID As String = "", Optional ByVal psOfficeName As String = "", Optional ByVal psDeptID As String = "", Optional ByVal psSortOn As String = "Dep.OfficeName", Optional ByVal pbSortOrder As Boolean = True) As DataTable
        ' **********************************************************************
        '   Purpose :   Gets the Deputation  list from Deputation  table

        '   Inputs  :   ByVal plOrgID As Long

        '	Outputs :

        '	Returns :   Datatable

        '	Date    : 03 Feb 2007

        '	Modification History :
        ' -<Date> <Modified by> <Brief of Modification>

        '	Templates Added :
        '           	    XSLTs
        '           	    Forms
        '           		Class Files
        ' **********************************************************************************

        Dim lsSql As String
        Dim lrsDeputation As DataTable
        Try

            lrsDeputation = New DataTable

            ' The LEFT OUTER JOIN keeps deputations whose DeptID has no matching Record$Location
            ' row, in which case LocationName is null; the organisation filter is always applied
            ' and each optional filter below adds to it with AND.
            lsSql = "SELECT Dep.DeputationID, Dep.OfficeName,Dep.DeptID,Dep.OrgID, D.LocationName,Dep.CreatedOn, Dep.ModifiedOn, Dep.CreatedOfficeId" _
                & " FROM Deputation Dep LEFT OUTER JOIN Record$Location D ON D.LocationId = Dep.DeptId" _
                & " WHERE(Dep.OrgID = " & plOrgID & ")"

            ' An empty string skips a filter, while a non-empty one is used as a comma-separated
            ' IN list, so "3,5" keeps rows with DeputationID 3 or 5.
            If psDeputationID <> "" Then
                lsSql = lsSql & " AND  Dep.DeputationID IN (" & KeepSafeChars(psDeputationID, False) & ")"
            End If

            If psOfficeName <> "" Then
                ' Office names go through GetQuoteForIn, not KeepSafeChars, since with
                ' pbAllowNames False that filter would strip every letter.
                lsSql = lsSql & " AND  Dep.OfficeName IN (" & RALNETEC.DataAccess.clsFunctions.GetQuoteForIn(psOfficeName) & ")"
            End If

            If psDeptID <> "" Then
                lsSql = lsSql & " AND  Dep.DeptID IN (" & KeepSafeChars(psDeptID, False) & ")"
            End If

            ' The sort text keeps letters, dots, underscores and $, so a column such as
            ' Dep.OfficeName survives; with the default column and pbSortOrder False the tail
            ' reads " Order by Dep.OfficeName  DESC".
            lsSql = lsSql & " Order by " & KeepSafeChars(psSortOn, True) & "  "

            lsSql = lsSql & IIf(pbSortOrder = True, "Asc", "DESC")

            ' Only the first table of the returned set is used.
            lrsDeputation = RALNETEC.DataAccess.clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)

            Return lrsDeputation
        Catch ex As Exception
            ' Errors here are re-raised with the current Err values, so unlike the write methods
            ' this one throws to the caller and leaves VErr untouched.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Function

    Public Function GetDeputationByID(ByVal plDeputationID As Long)
        ' **********************************************************************
        '   Purpose :   Gets the Deputation information from Deputation table with given DeputationID
        '   Inputs  :   ByVal ID As Long
        '	Outputs :
        '	Returns :   object

        '	Modification History :
        ' -<Date> <Modified by> <Brief of Modification

        '	Templates Added :
        '           	    XSLTs
        '           	    Forms
        '           		Class Files
        ' **********************************************************************************

        Dim lsSql As String
        Dim lDeputation As Deputation
        Dim lrsDeputation As DataTable

        Try


            lsSql = "SELECT DeputationID,OfficeName, " _
                    & "DeptID,OrgID,CreatedOn, ModifiedOn,  " _
                    & "CreatedOfficeId" _
                    & " FROM Deputation " _
                    & "WHERE DeputationID = " & plDeputationID & ""
            lrsDeputation = RALNETEC.DataAccess.clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)

            ' When no row matches, lDeputation is never assigned and the function returns Nothing,
            ' so callers must check for Nothing before reading properties.
            If lrsDeputation.Rows.Count <> 0 Then
                lDeputation = New Deputation
                ' Fills the fresh instance, not Me, so the object this was called on keeps its own
                ' values.
                Initialise_Deputation(lDeputation, lrsDeputation)
            End If

            Return lDeputation

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Function


    Public Sub UpdateDeputation()
        ' **********************************************************************
        '   Purpose :   Updates the  Deputation in the Deputation with the given details
        '   Inputs  :
        '	Outputs :

        '	Returns :

        '	Modification History :
        ' -<Date> <Modified by> <Brief of Modification

        '	Templates Added :
        '                   Scripts
        '           	    XSLTs
        '           	    Forms
        '           		Class Files
        ' **********************************************************************************

        Dim lsSql As String
        Dim lTrans As String
        Dim lError As String
        Dim lErrNum As Long

        VErr = Nothing
        Try

            lTrans = BeginTransaction

            ' CreatedOn is not in the SET list, so the stored creation date is kept; the row is
            ' chosen solely by the DeputationID property, which must be set before this call.
            lsSql = "UPDATE Deputation" _
                & " SET OfficeName = " & RALNETEC.DataAccess.clsFunctions.GetQuote(OfficeName) & _
                    ", CreatedOfficeId = " & CreatedOfficeId & _
                    ",  DeptID = " & CStr(DepartmentID) & _
                    ", OrgID = " & CStr(OrgID) & _
                    ", ModifiedOn = " & RALNETEC.DataAccess.clsFunctions.GetQuote(ModifiedOn) _
                & " WHERE DeputationID = " & CStr(DeputationID) & " "

            RALNETEC.DataAccess.clsDataAccessFunctions.UpdateData(lsSql, "DataSource")

            CommitTransaction(lTrans)

        Catch ex As Exception
            ' Unlike CreateDeputation, nothing is written to the error log here; the same
            ' message-to-error mapping follows.
            RollBackTransaction(lTrans)
            VErr = New VError

            Select Case ex.Message
                Case "FK_Deputation_Organisation"
                    lErrNum = ERROR_NO_SUCH_ORGANISATION
                    lError = GetErrorMessage(lErrNum)
                Case Else
                    lErrNum = ERROR_UNKNOWN
                    lError = GetErrorMessage(lErrNum)
            End Select
            VErr.SetErrorMsg(lErrNum, lError)
        End Try

    End Sub
    Public Sub DeleteDeputation()
        ' **********************************************************************
        '   Purpose :   Deletes the Deputation
        '   Inputs  :
        '	Outputs :

        '	Returns :

        '	Modification History :
        ' -<Date> <Modified by> <Brief of Modification

        '	Templates Added :
        '           	    XSLTs
        '           	    Forms
        '           		Class Files
        ' **********************************************************************************

        Dim lsSql As String
        Dim lTrans As Boolean
        Dim lError As String
        Dim lErrNum As Long

        VErr = Nothing
        Try

            lTrans = BeginTransaction

            ' Only DeputationID is read, so the other properties need not be filled before
            ' deleting.
            lsSql = "DELETE FROM Deputation" _
            & " WHERE DeputationID = " & CStr(DeputationID) & ""

            RALNETEC.DataAccess.clsDataAccessFunctions.DeleteData(lsSql, "DataSource")
            CommitTransaction(lTrans)

        Catch ex As Exception
            RollBackTransaction(lTrans)

            VErr = New VError

            ' Deletion adds a case for a message equal to FK_Person_Deputation, mapped to
            ' ERROR_REFERENCE_WITH_EXISTING_PERSON; the other two cases match the create and
            ' update paths.
            Select Case ex.Message
                Case "FK_Deputation_Organisation"
                    lErrNum = ERROR_NO_SUCH_ORGANISATION
                    lError = GetErrorMessage(lErrNum)
                Case "FK_Person_Deputation"
                    lErrNum = ERROR_REFERENCE_WITH_EXISTING_PERSON
                    lError = GetErrorMessage(lErrNum)
                Case Else
                    lErrNum = ERROR_UNKNOWN
                    lError = GetErrorMessage(lErrNum)
            End Select
            'SetErrorMsg method of vError Class
            VErr.SetErrorMsg(lErrNum, lError)
        End Try
    End Sub


    Private Sub Initialise_Deputation(ByRef pyDeputation As Deputation, ByVal pdtDeputation As DataTable)
        ' **********************************************************************
        '   Purpose :   Initialise the Deputation Object with the given data

        '   Inputs  :   ByRef pyDeputation As Deputation, ByVal pdtDeputation As DataTable

        '	Outputs :

        '	Returns :

        '	Modification History :
        ' -<Date> <Modified by> <Brief of Modification

        '	Templates Added :
        '           	    XSLTs
        '           	    Forms
        '           		Class Files
        ' **********************************************************************************
        Try
            ' Only the first row is read and any extra rows are ignored, so the caller must pass a
            ' table with at least one row, as GetDeputationByID does after its row count check.
            With pyDeputation
                .OfficeName = CStr(pdtDeputation.Rows(0).Item("OfficeName"))
                ' A DBNull in any of these columns makes CInt or CDate throw, which the Catch
                ' re-raises, so GetDeputationByID then throws as well.
                .DepartmentID = CInt(pdtDeputation.Rows(0).Item("DeptID"))
                .CreatedOn = CDate(pdtDeputation.Rows(0).Item("CreatedOn"))
                .ModifiedOn = CDate(pdtDeputation.Rows(0).Item("ModifiedOn"))
                .OrgID = CInt(pdtDeputation.Rows(0).Item("OrgID"))
                .CreatedOfficeId = CInt(pdtDeputation.Rows(0).Item("CreatedOfficeId"))
                .DeputationID = CInt(pdtDeputation.Rows(0).Item("DeputationID"))
            End With

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    Private Shared Function KeepSafeChars(ByVal psValue As String, ByVal pbAllowNames As Boolean) As String
        'Keeps only the characters of an id list or of a sort column list
        Dim lsResult As New System.Text.StringBuilder

        ' Nothing yields an empty string rather than failing in the loop below.
        If psValue Is Nothing Then Return ""

        ' Characters are copied one at a time and anything outside the allowed sets is dropped,
        ' not rejected, so "3,5;" becomes "3,5" either way, and with pbAllowNames False
        ' "Dep.OfficeName" becomes empty.
        For Each lcChar As Char In psValue
            If Char.IsDigit(lcChar) OrElse lcChar = ","c OrElse lcChar = " "c OrElse lcChar = "-"c Then
                lsResult.Append(lcChar)
            ElseIf pbAllowNames AndAlso (Char.IsLetter(lcChar) OrElse lcChar = "."c OrElse lcChar = "_"c OrElse lcChar = "$"c) Then
                lsResult.Append(lcChar)
            End If
        Next

        Return lsResult.ToString
    End Function


    ''' <summary>
    ''' Disposal only calls GC.SuppressFinalize; the fields are plain values and strings with no
    ''' handles for it to release.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
