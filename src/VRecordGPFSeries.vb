Imports RALNETEC.DataAccess
Imports RALNETEC.VeriComm.CoUtility.ModVariables
Imports RALNETEC.Verification.ServerConst

''' <summary>
''' Provident-fund series record, kept in Record$GPFSeries and tied to a base record through LeafID;
''' the create, update and delete methods report failures through VErr, not by throwing.
''' </summary>
Public Class VRecordGPFSeries
    Inherits VRecord
    Implements IDisposable

    ''' <summary>
    ''' These identify this record type through the ClassID, SubClassID and TypeID fields assigned
    ''' in the constructor; change them only together with the base record data.
    ''' </summary>
    Private Const CnstClsIdVidya As Integer = 6
    Private Const CnstSubClassIDRecord As Long = 9
    Private Const CnstTypeIDGPFSeries As Long = 21

    Dim _miGPFSeriesID As Integer
    Private _msGPFSeriesName As String
    Dim _miLocationID As Integer
    Private _msRemarks As String
    Dim _miCreatedOfficeID As Integer
    Private _mbtCreatedByClsID As Byte
    Dim _miCreatedByID As Integer
    Private _mbtModifiedByClsID As Byte
    Private _miModifiedByID As Integer
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date
    Dim _mbtStatus As Byte
    Private _miOrgID As Integer
    ''' <summary>
    ''' Cleared when a create, update or delete starts and assigned when it fails, so it is Nothing
    ''' after a success.
    ''' </summary>
    Public VErr As VError
    Sub New()
        ClassID = CnstClsIdVidya
        SubClassID = CnstSubClassIDRecord
        TypeID = CnstTypeIDGPFSeries
        SubTypeID = 0

    End Sub
    Public Property GPFSeriesID() As Integer
        Get
            Return _miGPFSeriesID
        End Get
        Set(ByVal Value As Integer)
            _miGPFSeriesID = Value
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

    Public Property GPFSeriesName() As String
        Get
            Return _msGPFSeriesName
        End Get
        Set(ByVal Value As String)
            _msGPFSeriesName = Value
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


    ' This method insert the basic data about record$GPFSeries in teh data table.
    ' As it involves database tranxactionns the code shoudl be between begin and commit transaction
    ''DateCreated=11/07/2010
    Public Sub CreateGPFSeries()
        Dim lbBeginTransaction As Boolean
        Dim llErrNo As Long
        Dim lsErrorMessage As String
        Dim Ex As Exception
        VErr = Nothing
        Try

            ' The same flag goes to both commit and rollback, so a call nested inside an outer
            ' transaction leaves the outer one to decide.
            lbBeginTransaction = BeginTransaction()

            ' Runs before the insert so both rows are written in one transaction; the insert takes
            ' its key from LeafID, not from GPFSeriesID.
            CreateRecord()

            InsertGPFSeries()

            CommitTransaction(lbBeginTransaction)
        Catch Ex
            ErrorLog(Today, "PayCommission", "VRecordPaycommission", "Create PayCommission", Ex.Message)

            '   Rolls back only when lbBeginTransaction says this call began the transaction;
            '   a call nested in an outer transaction leaves that to the outer caller.

            RollBackTransaction(lbBeginTransaction)
            VErr = New VError
            'This part is important and should be done inall the class modules that are likely to get called as nested
            'ALL THE BOLDFACED ITEMS SHOULD BE CHANGED ACCORDING TO THE METHOD AS WELL AS CONSTRAINTS DEFINED FOR EACH TABLE
            Select Case Ex.Message

                ' Ex.Message must equal the constraint name exactly; any other text, including a
                ' longer message that contains it, falls to code 1.
                Case "FK_Record$GPFSeries_Organisation"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_ORGANISATION)
                    llErrNo = ERROR_NO_SUCH_ORGANISATION

                Case "FK_Record$GPFSeries_OrgPerson__Info_Created"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_USER)
                    llErrNo = ERROR_NO_SUCH_USER

                Case "FK_Record$GPFSeries_OrgPerson__Info_Modified"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_USER)
                    llErrNo = ERROR_NO_SUCH_USER

                Case "FK_Record$GPFSeries_Record$Location_Created"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_LOCATION_EXIST)
                    llErrNo = ERROR_NO_SUCH_LOCATION_EXIST

                Case "FK_Record$GPFSeries_Record$Location_Modified"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_LOCATION_EXIST)
                    llErrNo = ERROR_NO_SUCH_LOCATION_EXIST

                Case "FK_Record$GPFSeries_Record$Location"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_LOCATION_EXIST)
                    llErrNo = ERROR_NO_SUCH_LOCATION_EXIST

                Case Else
                    llErrNo = ERROR_UNKNOWN
                    lsErrorMessage = GetErrorMessage(ERROR_UNKNOWN)
            End Select

            ' The exception is not rethrown, so callers must check VErr after calling this method.
            VErr.SetErrorMsg(llErrNo, lsErrorMessage)


        Finally
        End Try
    End Sub

    ''DateCreated=11/07/2010
    ' It will insert data into gpfseries table
    Private Sub InsertGPFSeries()
        Try
            Dim lsSql As String

            lsSql = " INSERT INTO Record$GPFSeries(GPFSeriesID,CreatedOfficeID, GPFSeriesName, "
            'JV Issue present
            If LocationID > 0 Then
                lsSql = lsSql & "LocationID,Remarks,"
            Else
                lsSql = lsSql & "Remarks,"
            End If


            lsSql = lsSql & " CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,OrgId) " & _
                   " VALUES ( " & LeafID & " , " & CreatedOfficeID & ", " & _
                   GetQuote(GPFSeriesName) & ","
            'JV Issue Present
            If LocationID > 0 Then
                lsSql = lsSql & LocationID & "," & GetQuote(Remarks) & ","
            Else
                lsSql = lsSql & GetQuote(Remarks) & ","
            End If


            ' Values must follow the column order above: creator, modifier, the two dates, Status,
            ' then OrgId.
            lsSql = lsSql & CreatedByClsID & " ," & CreatedByID & " , " & _
                             ModifiedByClsID & " , " & ModifiedByID & " , " & _
                            GetQuote(CreatedOn) & " , " & GetQuote(ModifiedOn) & " , " & _
                              Status & "," & OrgID & " )"

            clsDataAccessFunctions.UpdateData(lsSql)
        Catch ex As Exception
            ' Rethrows with the caught message so the caller's Select Case can still match the
            ' constraint name.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ' As it involves database tranxactionns the code shoudl be between begin and commit transaction
    ''DateCreated=11/07/2010

    Public Sub UpdateGPFSeries()
        Dim lbBeginTransaction As Boolean
        Dim lsErrorMessage As String
        Dim llErrNo As Long
        Dim Ex As Exception
        VErr = Nothing
        Try

            ' The series row is updated first, then the record table, both in one transaction.
            lbBeginTransaction = BeginTransaction()

            '1) update the data in the GPFSeries table

            UpdateGPFSeries_Table()

            '2) update the latest modified date in the record table
            UpdaeRecord()
            CommitTransaction(lbBeginTransaction)
        Catch Ex
            ErrorLog(Today, "PayCommission", "VRecordPaycommission", "Create PayCommission", Ex.Message)
            '   Rolls back only when lbBeginTransaction says this call began the transaction;
            '   a call nested in an outer transaction leaves that to the outer caller.

            RollBackTransaction(lbBeginTransaction)

            VErr = New VError

            'This part is important and should be done inall the class modules that are likely to get called as nested
            Select Case Ex.Message

                Case "FK_Record$GPFSeries_Organisation"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_ORGANISATION)
                    llErrNo = ERROR_NO_SUCH_ORGANISATION

                Case "FK_Record$GPFSeries_OrgPerson__Info_Created"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_USER)
                    llErrNo = ERROR_NO_SUCH_USER

                Case "FK_Record$GPFSeries_OrgPerson__Info_Modified"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_USER)
                    llErrNo = ERROR_NO_SUCH_USER

                Case "FK_Record$GPFSeries_Record$Location_Created"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_LOCATION_EXIST)
                    llErrNo = ERROR_NO_SUCH_LOCATION_EXIST

                Case "FK_Record$GPFSeries_Record$Location_Modified"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_LOCATION_EXIST)
                    llErrNo = ERROR_NO_SUCH_LOCATION_EXIST

                Case "FK_Record$GPFSeries_Record$Location"
                    lsErrorMessage = GetErrorMessage(ERROR_NO_SUCH_LOCATION_EXIST)
                    llErrNo = ERROR_NO_SUCH_LOCATION_EXIST

                Case Else
                    llErrNo = ERROR_UNKNOWN
                    lsErrorMessage = GetErrorMessage(ERROR_UNKNOWN)
            End Select

            VErr.SetErrorMsg(llErrNo, lsErrorMessage)


        Finally
        End Try
    End Sub

    ''DateCreated=11/07/2010
    'It will  update the basic data of GPFSeries into the record$GPFSeriesTable
    Private Sub UpdateGPFSeries_Table()


        Try

            Dim lsSQL As String = "UPDATE Record$GPFSeries SET GPFSeriesName = " & GetQuote(GPFSeriesName) & ", "
            'JV Issue Present
            If LocationID > 0 Then
                lsSQL = lsSQL & " LocationID= " & LocationID & ", "
            End If


            lsSQL = lsSQL & " Remarks = " & GetQuote(Remarks) & " , "
            If OrgID > 0 Then
                lsSQL = lsSQL & " OrgID = " & OrgID & ","
            End If
            ' The creator fields and CreatedOn are never changed by an update.
            lsSQL = lsSQL & " ModifiedByClsID = " & ModifiedByClsID & _
            ", ModifiedByID= " & ModifiedByID & _
            ", ModifiedOn= " & GetQuote(ModifiedOn) & _
            ", Status = " & Status & _
            " WHERE GPFSeriesID= " & GPFSeriesID & " "

            clsDataAccessFunctions.UpdateData(lsSQL)

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''DateCreated=11/07/2010
    'It will  retrieve the basic data of GPFSeries and update the GPFSeries object
    Public Function GetGPFSeriesByID(ByVal piGPFSeriesID As Integer) As VRecordGPFSeries


        Try
            Dim lsSql As String
            Dim ldtGPFSeries As DataTable
            Dim lyGPFSeries As VRecordGPFSeries

            lsSql = " SELECT GPFSeriesID,CreatedOfficeID, GPFSeriesName, LocationID,Remarks, CreatedByClsID, CreatedByID, ModifiedByClsID,ModifiedByID,  CreatedOn,ModifiedOn,Status,OrgId" & _
            " FROM Record$GPFSeries" & _
             " WHERE(GPFSeriesID= " & piGPFSeriesID & ")"

            ldtGPFSeries = clsDataAccessFunctions.GetData(lsSql).Tables(0)

            ' Returns Nothing when no row matches; any exception is raised to the caller.
            If ldtGPFSeries.Rows.Count <> 0 Then
                ' A new object is filled and returned; the current instance is left unchanged.
                lyGPFSeries = New VRecordGPFSeries
                Initialise_GPFSeries(lyGPFSeries, ldtGPFSeries)
            End If

            Return lyGPFSeries

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ' Init the record based on the values parsed
    ''DateCreated=11/07/2010
    Private Sub Initialise_GPFSeries(ByRef pyGPFSeries As VRecordGPFSeries, ByVal pdtGPFSeries As DataTable)
        Try
            With pyGPFSeries
                ' Only the first row is read. A DBNull in any column other than LocationID stops
                ' the copy at that point and the exception is raised to the caller.
                .CreatedOfficeID = pdtGPFSeries.Rows(0).Item("CreatedOfficeID")
                .GPFSeriesName = pdtGPFSeries.Rows(0).Item("GPFSeriesName")
                .LocationID = IIf(IsDBNull(pdtGPFSeries.Rows(0).Item("LocationID")), 0, pdtGPFSeries.Rows(0).Item("LocationID"))
                .Remarks = pdtGPFSeries.Rows(0).Item("Remarks")
                .CreatedByClsID = pdtGPFSeries.Rows(0).Item("CreatedByClsID")
                .CreatedByID = pdtGPFSeries.Rows(0).Item("CreatedByID")
                .CreatedOn = pdtGPFSeries.Rows(0).Item("CreatedOn")
                .ModifiedOn = pdtGPFSeries.Rows(0).Item("ModifiedOn")
                .ModifiedByClsID = pdtGPFSeries.Rows(0).Item("ModifiedByClsID")
                .ModifiedByID = pdtGPFSeries.Rows(0).Item("ModifiedByID")
                .Status = pdtGPFSeries.Rows(0).Item("Status")
                .OrgID = pdtGPFSeries.Rows(0).Item("OrgId")
                ' GPFSeriesID and LeafID are both taken from the same column, matching the insert,
                ' which writes LeafID as GPFSeriesID.
                .GPFSeriesID = pdtGPFSeries.Rows(0).Item("GPFSeriesID")
                .LeafID = pdtGPFSeries.Rows(0).Item("GPFSeriesID")


            End With
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    'This method deletes the recrord and all the related data from the delete tables.
    'Code between begin and commit transactions
    ''DateCreated=11/07/2010
    Public Sub DeleteGPFSeries()
        Dim lbBeginTransaction As Boolean
        Dim lsErrorMessage As String
        Dim llErrNo As Long
        Dim Ex As Exception
        VErr = Nothing
        Try

            lbBeginTransaction = BeginTransaction()
            ' The series row is deleted before its base record, inside one transaction.
            DeleteGPFSeries_Table()

            DeleteRecord()

            CommitTransaction(lbBeginTransaction)

        Catch Ex
            '   Rolls back only when lbBeginTransaction says this call began the transaction;
            '   a call nested in an outer transaction leaves that to the outer caller.

            RollBackTransaction(lbBeginTransaction)
            VErr = New VError


            'This part is important and should be done inall the class modules that are likely to get called as nested

            Select Case Ex.Message
                ' Raised when another row still refers to this series; it maps to message 14.
                Case "FK_Person$Expert_Record$GPFSeries"
                    lsErrorMessage = GetErrorMessage(ERROR_REFERENCE_WITH_EXISTING_PERSON)
                    llErrNo = ERROR_REFERENCE_WITH_EXISTING_PERSON

                Case Else
                    llErrNo = ERROR_UNKNOWN
                    lsErrorMessage = GetErrorMessage(ERROR_UNKNOWN)
            End Select

            VErr.SetErrorMsg(llErrNo, lsErrorMessage)

        Finally
        End Try
    End Sub

    'Deletes the GPFSeries row from the Record$GPFSeries table
    ''DateCreated=11/07/2010
    Private Sub DeleteGPFSeries_Table()
        Try
            Dim lsSql As String
            lsSql = "DELETE FROM Record$GPFSeries " & _
                    "WHERE GPFSeriesID = " & GPFSeriesID & " "

            clsDataAccessFunctions.DeleteData(lsSql)
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    'This is a central point from where all the GPFSeries and the related reference data are picked up
    ''DateCreated=10/07/2010
    Public Function GetGPFSeries(ByVal piOrgID As Long, Optional ByVal psGPFSeriesID As String = "", _
                                Optional ByVal psGPFSeriesName As String = "", Optional ByVal psLocationID As String = "", _
                               Optional ByVal psStatus As String = "", Optional ByVal psSortOn As String = "GS.GPFSeriesName", _
                               Optional ByVal pbSortOrder As Boolean = True) As DataTable
        ' When the query fails the error is raised to the caller.
        Dim ldtblGPFSeries As New DataTable


        Try
            Dim lsSql As String
            lsSql = " SELECT GS.GPFSeriesID,GS.CreatedOfficeID, GS.GPFSeriesName, GS.LocationID,GS.Remarks, " & _
                    "GS.CreatedByClsID, GS.CreatedByID, GS.ModifiedByClsID,GS.ModifiedByID,  GS.CreatedOn,GS.ModifiedOn," & _
                    "GS.Status,GS.OrgId,RL.LocationName " & _
                    "FROM Record$GPFSeries GS" & _
                    " Left Outer JOIN Record$Location RL ON RL.LocationId = GS.LocationId" & _
                    " WHERE(GS.OrgId = " & piOrgID & ")"
            ' Each filter is added only when its argument is non-empty; the OrgId filter always
            ' applies.
            If psGPFSeriesID <> "" Then
                lsSql = lsSql & " AND  GPFSeriesID IN (" & CleanIDList(psGPFSeriesID) & ")"
            End If
            If psGPFSeriesName <> "" Then
                lsSql = lsSql & " AND  GPFSeriesName IN (" & clsFunctions.GetQuoteForIn(psGPFSeriesName) & ")"
            End If

            If psLocationID <> "" Then
                lsSql = lsSql & " AND  GS.LocationID IN (" & CleanIDList(psLocationID) & ")"
            End If
            If psStatus <> "" Then
                lsSql = lsSql & " AND  GS.Status IN (" & CleanIDList(psStatus) & ")"
            End If
            ' The sort text is filtered first, then the direction is appended: True gives Asc and
            ' False gives DESC.
            lsSql = lsSql & " Order by " & CleanSortOn(psSortOn) & "  "
            lsSql = lsSql & IIf(pbSortOrder, "Asc", "DESC")

            ldtblGPFSeries = clsDataAccessFunctions.GetData(lsSql).Tables(0)

            Return ldtblGPFSeries

        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ' Keeps only digits, commas, spaces and minus signs of a list of ids
    Private Function CleanIDList(ByVal psList As String) As String
        ' For example, "1, 2;3x" becomes "1, 23"; Nothing becomes an empty string.
        If psList Is Nothing Then Return ""
        Dim lsbResult As New System.Text.StringBuilder
        For Each lcChar As Char In psList
            If Char.IsDigit(lcChar) OrElse ", -".IndexOf(lcChar) >= 0 Then
                lsbResult.Append(lcChar)
            End If
        Next
        Return lsbResult.ToString()
    End Function

    ' Keeps only the characters of column names and sort directions
    Private Function CleanSortOn(ByVal psSortOn As String) As String
        ' Spaces are kept, so "GS.CreatedOn DESC" passes through unchanged and is then followed by
        ' the appended direction; "GS.[GPFSeriesName]!" becomes "GS.[GPFSeriesName]".
        If psSortOn Is Nothing Then Return ""
        Dim lsbResult As New System.Text.StringBuilder
        For Each lcChar As Char In psSortOn
            If Char.IsLetterOrDigit(lcChar) OrElse "_.$, []".IndexOf(lcChar) >= 0 Then
                lsbResult.Append(lcChar)
            End If
        Next
        Return lsbResult.ToString()
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Only suppresses finalization; no resources are released here.
        GC.SuppressFinalize(Me)
    End Sub
    Public Enum STATUS_TYPE
        CREATE = 1
        UPDATE = 2
        DELETE = 3
    End Enum
End Class
