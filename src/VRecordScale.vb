' Maps one pay-scale row of Record$Scale onto an object that extends VRecord: a start value, up to
' five increment and basic step pairs, an end value and audit columns. CreateScale, UpdateScale
' and DeleteScale each open one transaction that pairs an inherited record call with SQL on
' Record$Scale, and they report failure through VErr instead of throwing. The private SQL helpers
' raise any error again with Err.Raise, so the original message text reaches those methods' Select
' Case blocks, which map known foreign-key names to error codes. GetScaleByID returns a new
' instance filled from one row. GetScale builds a filtered, sorted table for one organisation,
' checking ID lists and sort columns with regular expressions before adding them to the SQL.
Imports System.Text.RegularExpressions
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Public Class VRecordScale
	Inherits VRecord
	Implements IDisposable

	''' <summary>
	''' Members start at 1, so a Status left at its Byte default of 0 matches none of them.
	''' </summary>
	Public Enum STATUS_TYPE
		CREATE = 1
		UPDATE = 2
		DELETE = 3
	End Enum
	''' <summary>
	''' The constructor copies these into the inherited ClassID, SubClassID and TypeID, which
	''' classify every instance the same way.
	''' </summary>
	Private Const CnstClsIdVidya As Integer = 6
	Private Const CnstSubClassIDRecord As Long = 9
	Private Const CnstTypeIDScale As Long = 19

	''' <summary>
	''' Holds the same key that InsertScale writes from LeafID, and that Initialise_Scale copies
	''' into both ScaleID and LeafID.
	''' </summary>
	Private _miScaleID As Integer
	Private _miPayCommissionID As Integer
	''' <summary>
	''' The pay-scale figures are kept as strings and pass through GetQuote whenever they go into
	''' SQL text.
	''' </summary>
	Private _msStartBasic As String
	Private _msIncrement1 As String
	Private _msBasic1 As String
	Private _msIncrement2 As String
	Private _msBasic2 As String
	Private _msIncrement3 As String
	Private _msBasic3 As String
	Private _msIncrement4 As String
	Private _msBasic4 As String
	Private _msIncrement5 As String
	Private _msEndBasic As String
	Private _miCreatedOfficeID As Integer
	Private _mbtCreatedByClsID As Byte
	Private _miCreatedByID As Integer
	Private _mbtModifiedByClsID As Byte
	Private _miModifiedByID As Integer
	''' <summary>
	''' The CreatedOn, CreatedByClsID and CreatedByID values are written only by InsertScale,
	''' because UpdateScale_Table leaves them out of its SET list.
	''' </summary>
	Private _mdtCreatedOn As Date
	Private _mdtModifiedOn As Date
	Private _mbtStatus As Byte
	Private _miOrgID As Integer
	''' <summary>
	''' Nothing after a successful CreateScale, UpdateScale or DeleteScale, and a new VError with a
	''' code and message after a failed one.
	''' </summary>
	Public VErr As VError

	Public Property ScaleID() As Integer
		Get
			ScaleID = _miScaleID
		End Get

		Set(ByVal Value As Integer)
			_miScaleID = Value

		End Set
	End Property

	Public Property CreatedOfficeID() As Integer
		Get
			CreatedOfficeID = _miCreatedOfficeID
		End Get

		Set(ByVal Value As Integer)
			_miCreatedOfficeID = Value
		End Set
	End Property

	Public Property PayCommissionID() As Integer
		Get
			PayCommissionID = _miPayCommissionID
		End Get

		Set(ByVal Value As Integer)
			_miPayCommissionID = Value
		End Set
	End Property


	Public Property StartBasic() As String
		Get
			StartBasic = _msStartBasic
		End Get
		Set(ByVal Value As String)
			_msStartBasic = Value
		End Set
	End Property

	Public Property Increment1() As String
		Get
			Increment1 = _msIncrement1
		End Get
		Set(ByVal Value As String)
			_msIncrement1 = Value
		End Set
	End Property

	Public Property Basic1() As String
		Get
			Basic1 = _msBasic1
		End Get
		Set(ByVal Value As String)
			_msBasic1 = Value
		End Set
	End Property

	Public Property Increment2() As String
		Get
			Increment2 = _msIncrement2
		End Get
		Set(ByVal Value As String)
			_msIncrement2 = Value
		End Set
	End Property

	Public Property Basic2() As String
		Get
			Basic2 = _msBasic2
		End Get
		Set(ByVal Value As String)
			_msBasic2 = Value
		End Set
	End Property

	Public Property Increment3() As String
		Get
			Increment3 = _msIncrement3
		End Get
		Set(ByVal Value As String)
			_msIncrement3 = Value
		End Set
	End Property

	Public Property Basic3() As String
		Get
			Basic3 = _msBasic3
		End Get
		Set(ByVal Value As String)
			_msBasic3 = Value
		End Set
	End Property

	Public Property Increment4() As String
		Get
			Increment4 = _msIncrement4
		End Get
		Set(ByVal Value As String)
			_msIncrement4 = Value
		End Set
	End Property

	Public Property Basic4() As String
		Get
			Basic4 = _msBasic4
		End Get
		Set(ByVal Value As String)
			_msBasic4 = Value
		End Set
	End Property

	Public Property Increment5() As String
		Get
			Increment5 = _msIncrement5
		End Get
		Set(ByVal Value As String)
			_msIncrement5 = Value
		End Set
	End Property

	Public Property EndBasic() As String
		Get
			EndBasic = _msEndBasic
		End Get
		Set(ByVal Value As String)
			_msEndBasic = Value
		End Set
	End Property

	Public Property OrgID As Integer
		Get
			OrgID = _miOrgID
		End Get

		Set(ByVal Value As Integer)
			_miOrgID = Value
		End Set
	End Property

	Public Property CreatedByClsID As Byte
		Get
			CreatedByClsID = _mbtCreatedByClsID
		End Get

		Set(ByVal Value As Byte)
			_mbtCreatedByClsID = Value
		End Set
	End Property

	Public Property CreatedByID As Integer
		Get
			CreatedByID = _miCreatedByID
		End Get

		Set(ByVal Value As Integer)
			_miCreatedByID = Value
		End Set
	End Property

	Public Property ModifiedByClsID As Byte
		Get
			ModifiedByClsID = _mbtModifiedByClsID
		End Get

		Set(ByVal Value As Byte)
			_mbtModifiedByClsID = Value
		End Set
	End Property

	Public Property ModifiedByID As Integer
		Get
			ModifiedByID = _miModifiedByID
		End Get

		Set(ByVal Value As Integer)
			_miModifiedByID = Value
		End Set
	End Property

	Public Property CreatedOn As Date
		Get
			CreatedOn = _mdtCreatedOn
		End Get

		Set(ByVal Value As Date)
			_mdtCreatedOn = Value
		End Set
	End Property

	Public Property ModifiedOn As Date
		Get
			ModifiedOn = _mdtModifiedOn
		End Get

		Set(ByVal Value As Date)
			_mdtModifiedOn = Value
		End Set
	End Property

	Public Property Status As Byte
		Get
			Status = _mbtStatus
		End Get

		Set(ByVal Value As Byte)
			_mbtStatus = Value
		End Set
	End Property

	Public Sub New()
		' The base constructor runs first, so the classification values below are the ones that
		' remain on the object.
		MyBase.New()
		'Defines The classification of the Record
		ClassID = CnstClsIdVidya
		SubClassID = CnstSubClassIDRecord
		TypeID = CnstTypeIDScale
		SubTypeID = 0
	End Sub
	''' <summary>
	''' Runs the base record insert and the scale insert in one transaction. Failures are not
	''' rethrown: callers must check VErr, which is cleared at the start of each call and only
	''' assigned when something fails.
	''' </summary>
	Public Sub CreateScale()
		' The same value returned by BeginTransaction goes to both CommitTransaction and
		' RollBackTransaction. If BeginTransaction throws, the flag is still False when rollback
		' runs.
		Dim lblnTransactionBegun As Boolean
		Dim llErrNumber As Long
		Dim lsMessage As String
		VErr = Nothing
		Try
			'Begin Transaction
			lblnTransactionBegun = BeginTransaction()
			' CreateRecord runs before InsertScale inside one transaction, so a failure in either
			' step rolls back both.
			CreateRecord()
			' InsertScale uses LeafID as the new ScaleID, so LeafID must already hold the intended
			' ID at this point.
			InsertScale()
			CommitTransaction(lblnTransactionBegun)
		Catch excep As Exception
			ErrorLog(Today, "Scale", "VRecordScale", "Create Scale", excep.Message)
			'Rollback Transaction if any error occurs
			RollBackTransaction(lblnTransactionBegun)

			'Error Section
			VErr = New VError()

			' The whole exception message is compared for exact equality with each constraint
			' name. Any longer or different text falls to Case Else and gives ERROR_UNKNOWN.
			Select Case excep.Message
				Case "FK_Record$Scale_Organisation"
					llErrNumber = ERROR_NO_SUCH_ORGANISATION
					lsMessage = GetErrorMessage(llErrNumber)
				Case "FK_Record$Scale_OrgPerson__Info_Created"
					llErrNumber = ERROR_NO_SUCH_USER
					lsMessage = GetErrorMessage(llErrNumber)
				Case "FK_Record$Scale_OrgPerson__Info_Modified"
					llErrNumber = ERROR_NO_SUCH_USER
					lsMessage = GetErrorMessage(llErrNumber)
				Case "FK_Record$Scale_Record$Location_Created"
					llErrNumber = ERROR_NO_SUCH_LOCATION_EXIST
					lsMessage = GetErrorMessage(llErrNumber)
				Case "FK_Record$Scale_Record$Location_Modified"
					llErrNumber = ERROR_NO_SUCH_LOCATION_EXIST
					lsMessage = GetErrorMessage(llErrNumber)
				Case "FK_Record$Scale_Record$PayCommission"
					llErrNumber = ERROR_NO_SUCH_PAYCOMMISSION
					lsMessage = GetErrorMessage(llErrNumber)
				Case Else
					llErrNumber = ERROR_UNKNOWN
					lsMessage = GetErrorMessage(llErrNumber)
			End Select
			VErr.SetErrorMsg(llErrNumber, lsMessage)
		Finally
		End Try
	End Sub
	''' <summary>
	''' Builds one INSERT that lists every column, taking the key from LeafID and not from the
	''' ScaleID property. Numeric fields are concatenated directly, while strings and dates go
	''' through GetQuote.
	''' </summary>
	Private Sub InsertScale()
		Dim lsSql As String
		Try
			lsSql = " INSERT INTO " & _
						"Record$Scale(ScaleID,CreatedOfficeID, PayCommissionID, " & _
						"StartBasic,Increment1, Basic1,Increment2,Basic2,Increment3,Basic3,Increment4,Basic4,Increment5,EndBasic, " & _
						"CreatedByClsID, CreatedByID, " & _
						"ModifiedByClsID,ModifiedByID, " & _
						" CreatedOn,ModifiedOn,Status,OrgId) " & _
						"VALUES ( " & LeafID & " , " & _
						CreatedOfficeID & ", " & _
						PayCommissionID & "," & _
						GetQuote(StartBasic, False) & " ," & _
						GetQuote(Increment1, False) & "," & _
						GetQuote(Basic1, False) & " ," & _
						GetQuote(Increment2, False) & "," & _
						GetQuote(Basic2, False) & " ," & _
						GetQuote(Increment3, False) & "," & _
						GetQuote(Basic3, False) & " ," & _
						GetQuote(Increment4, False) & "," & _
						GetQuote(Basic4, False) & " ," & _
						GetQuote(Increment5, False) & "," & _
						GetQuote(EndBasic, False) & " ," & _
						CreatedByClsID & " , " & _
						CreatedByID & " , " & _
						ModifiedByClsID & " , " & _
						ModifiedByID & " , " & _
						GetQuote(CreatedOn, False) & " , " & _
						GetQuote(ModifiedOn, False) & " , " & _
						Status & "," & _
						OrgID & " )"
			' The statement is sent through AddData with the table name and the "DataSource"
			' connection key.
			AddData(lsSql, "Record$Scale", "DataSource")

		Catch excep As Exception
			' Raises the caught error again with the same number, source and description, so the
			' calling method's Select Case sees the original message.
			Err.Raise(Err.Number, Err.Source, Err.Description)
		Finally
		End Try
	End Sub

	Public Sub UpdateScale()
		Dim lblnTransactionBegun As Boolean
		Dim llErrNumber As Long
		Dim lsMessage As String
		VErr = Nothing
		Try
			'Begin Transaction
			lblnTransactionBegun = BeginTransaction()

			'Update Data
			UpdateScale_Table()
			' Runs after the scale table update, which is the reverse of CreateScale's order. Both
			' calls share one transaction, so a failure in either undoes both.
			UpdaeRecord()
			CommitTransaction(lblnTransactionBegun)
		Catch excep As Exception
			ErrorLog(Today, "Scale", "VRecordScale", "Create Scale", excep.Message)
			'Rollback Transaction if any error occurs
			RollBackTransaction(lblnTransactionBegun)

			'Error Section
			VErr = New VError()

			' Uses the same constraint-to-code mapping as CreateScale, with an exact match on the
			' message text.
			Select Case excep.Message
				Case "FK_Record$Scale_Organisation"
					llErrNumber = ERROR_NO_SUCH_ORGANISATION
					lsMessage = GetErrorMessage(llErrNumber)
				Case "FK_Record$Scale_OrgPerson__Info_Created"
					llErrNumber = ERROR_NO_SUCH_USER
					lsMessage = GetErrorMessage(llErrNumber)
				Case "FK_Record$Scale_OrgPerson__Info_Modified"
					llErrNumber = ERROR_NO_SUCH_USER
					lsMessage = GetErrorMessage(llErrNumber)
				Case "FK_Record$Scale_Record$Location_Created"
					llErrNumber = ERROR_NO_SUCH_LOCATION_EXIST
					lsMessage = GetErrorMessage(llErrNumber)
				Case "FK_Record$Scale_Record$Location_Modified"
					llErrNumber = ERROR_NO_SUCH_LOCATION_EXIST
					lsMessage = GetErrorMessage(llErrNumber)
				Case "FK_Record$Scale_Record$PayCommission"
					llErrNumber = ERROR_NO_SUCH_PAYCOMMISSION
					lsMessage = GetErrorMessage(llErrNumber)
				Case Else
					llErrNumber = ERROR_UNKNOWN
					lsMessage = GetErrorMessage(llErrNumber)
			End Select
			VErr.SetErrorMsg(llErrNumber, lsMessage)
		Finally
		End Try
	End Sub

	''' <summary>
	''' Updates the row chosen by ScaleID. CreatedOfficeID and the three Created* columns keep the
	''' values they got at insert time.
	''' </summary>
	Private Sub UpdateScale_Table()
		Dim lsSql As String

		Try
			' OrgID, the modifier fields, ModifiedOn and Status are overwritten from the current
			' property values. They are not filled in here, so the caller must set them before
			' calling UpdateScale.
			lsSql = "UPDATE Record$Scale SET " & _
												"PayCommissionID = " & PayCommissionID & _
												",  StartBasic = " & GetQuote(StartBasic, False) & _
												",  Increment1= " & GetQuote(Increment1, False) & _
												",  Basic1 = " & GetQuote(Basic1, False) & _
												",  Increment2= " & GetQuote(Increment2, False) & _
												",  Basic2 = " & GetQuote(Basic2, False) & _
												",  Increment3= " & GetQuote(Increment3, False) & _
												",  Basic3 = " & GetQuote(Basic3, False) & _
												",  Increment4= " & GetQuote(Increment4, False) & _
												",  Basic4 = " & GetQuote(Basic4, False) & _
												",  Increment5= " & GetQuote(Increment5, False) & _
												",  EndBasic = " & GetQuote(EndBasic, False) & _
												",  OrgID = " & OrgID & _
												", ModifiedByClsID = " & ModifiedByClsID & _
												", ModifiedByID= " & ModifiedByID & _
												", ModifiedOn= " & GetQuote(ModifiedOn, False) & _
												", Status = " & Status & _
												" WHERE ScaleID= " & ScaleID & " "
			UpdateData(lsSql, "DataSource")
		Catch excep As Exception
			Err.Raise(Err.Number, Err.Source, Err.Description)
		Finally
		End Try
	End Sub

	''' <summary>
	''' Returns Nothing when no row has this ID. Any exception is raised again to the caller.
	''' </summary>
	Public Function GetScaleByID(ByVal piScaleID As Integer) As VRecordScale
		' The lookup fills a new object, so the instance this is called on is left unchanged.
		Dim ldtbScale As DataTable
		Dim lsSQL As String
		Dim lyScale As VRecordScale
		Try
			lsSQL = " SELECT ScaleID,CreatedOfficeID, PayCommissionID, " & _
			"StartBasic,Increment1, Basic1,Increment2,Basic2,Increment3,Basic3,Increment4,Basic4,Increment5,EndBasic, " & _
			"CreatedByClsID, CreatedByID, " & _
			"ModifiedByClsID,ModifiedByID, " & _
			" CreatedOn,ModifiedOn,Status,OrgId FROM Record$Scale WHERE(" & _
		   "ScaleID = " & piScaleID & ")"

			' GetData returns a DataSet, and only its first table is read.
			ldtbScale = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)

			With ldtbScale
				' With no matching row, lyScale is never assigned and the function returns
				' Nothing. When rows exist, only the first one is copied.
				If .Rows.Count <> 0 Then
					lyScale = New VRecordScale()
					Initialise_Scale(lyScale, ldtbScale)
				End If
				GetScaleByID = lyScale
			End With

		Catch excep As Exception
			Err.Raise(Err.Number, Err.Source, Err.Description)
		Finally
		End Try
	End Function

	''' <summary>
	''' Any failure, such as a database null that cannot convert to a String or Integer property,
	''' stops the copy at that field and is raised again to the caller.
	''' </summary>
	Private Sub Initialise_Scale(ByRef pyScale As VRecordScale, _
	  ByVal pdtScale As Object)

		Try

			' Each assignment converts the column value from Object to the property's type
			' (String, Integer, Byte or Date).
			With pyScale
				.CreatedOfficeID = pdtScale.Rows(0).Item("CreatedOfficeID")
				.StartBasic = pdtScale.Rows(0).Item("StartBasic")
				.Increment1 = pdtScale.Rows(0).Item("Increment1")
				.Basic1 = pdtScale.Rows(0).Item("Basic1")
				.Increment2 = pdtScale.Rows(0).Item("Increment2")
				.Basic2 = pdtScale.Rows(0).Item("Basic2")
				.Increment3 = pdtScale.Rows(0).Item("Increment3")
				.Basic3 = pdtScale.Rows(0).Item("Basic3")
				.Increment4 = pdtScale.Rows(0).Item("Increment4")
				.Basic4 = pdtScale.Rows(0).Item("Basic4")
				.Increment5 = pdtScale.Rows(0).Item("Increment5")
				.EndBasic = pdtScale.Rows(0).Item("EndBasic")
				.CreatedByClsID = pdtScale.Rows(0).Item("CreatedByClsID")
				.CreatedByID = pdtScale.Rows(0).Item("CreatedByID")
				.CreatedOn = pdtScale.Rows(0).Item("CreatedOn")
				.ModifiedOn = pdtScale.Rows(0).Item("ModifiedOn")
				.ModifiedByClsID = pdtScale.Rows(0).Item("ModifiedByClsID")
				.ModifiedByID = pdtScale.Rows(0).Item("ModifiedByID")
				.Status = pdtScale.Rows(0).Item("Status")
				.OrgID = pdtScale.Rows(0).Item("OrgId")
				.PayCommissionID = pdtScale.Rows(0).Item("PayCommissionID")
				.ScaleID = pdtScale.Rows(0).Item("ScaleID")
				' Setting LeafID from the same column keeps the inherited key equal to ScaleID,
				' which mirrors InsertScale writing LeafID as ScaleID.
				.LeafID = pdtScale.Rows(0).Item("ScaleID")
			End With

		Catch excep As Exception
			Err.Raise(Err.Number, Err.Source, Err.Description)

		Finally

		End Try
	End Sub

	''' <summary>
	''' Removes the scale row and then its record in one transaction, which is the reverse of
	''' CreateScale's order. Like the other write methods, it reports failure through VErr.
	''' </summary>
	Public Sub DeleteScale()
		Dim llErrNumber As Long
		Dim lsMessage As String
		Dim lblnTransactionBegun As Boolean
		VErr = Nothing
		Try
			lblnTransactionBegun = BeginTransaction()
			' Deletes by the ScaleID property, so ScaleID must be set first, for example through
			' GetScaleByID.
			DeleteScale_Table()
			DeleteRecord()
			CommitTransaction(lblnTransactionBegun)
		Catch excep As Exception
			RollBackTransaction(lblnTransactionBegun)
			VErr = New VError()
			' Only the exact message "FK_Exp_PayScaleDetails_Record$Scale" maps to
			' ERROR_REFERENCE_WITH_EXISTING_PERSON. Every other failure maps to ERROR_UNKNOWN.
			Select Case excep.Message
				Case "FK_Exp_PayScaleDetails_Record$Scale"
					llErrNumber = ERROR_REFERENCE_WITH_EXISTING_PERSON
					lsMessage = GetErrorMessage(llErrNumber)
				Case Else
					llErrNumber = ERROR_UNKNOWN
					lsMessage = GetErrorMessage(llErrNumber)
			End Select
			VErr.SetErrorMsg(llErrNumber, lsMessage)
		Finally
		End Try
	End Sub

	Private Sub DeleteScale_Table()
		Dim lsSql As String
		Try
			' Deletes every row that has this ScaleID. If no row matches, the statement itself
			' affects nothing.
			lsSql = "DELETE FROM Record$Scale WHERE ScaleID= " & ScaleID & " "
			DeleteData(lsSql, "DataSource")
		Catch excep As Exception
			Err.Raise(Err.Number, Err.Source, Err.Description)
		Finally
		End Try
	End Sub

	''' <summary>
	''' An empty string means "no filter" for every optional argument. The result is always limited
	''' to one organisation. Any failure, including a rejected ID list or sort column, is raised
	''' again to the caller.
	''' </summary>
	Public Function GetScale(ByVal piOrgID As Long, _
							Optional ByVal psScaleID As String = "", _
							Optional ByVal psPayCommissionID As String = "", _
							Optional ByVal psFromStartBasic As String = "", _
							Optional ByVal psToStartBasic As String = "", _
							Optional ByVal psFromEndBasic As String = "", _
							Optional ByVal psToEndBasic As String = "", _
							Optional ByVal psStatus As String = "", _
							Optional ByVal psSortOn As String = "ScaleID", _
							Optional ByVal pbSortOrder As Boolean = True) As DataTable

		' Replaced by the first table of the GetData result whenever the query runs.
		Dim ldtbScale As New DataTable
		Dim lsSql As String
		Try
			' The OrgID condition is always present, and each optional filter adds an AND clause
			' after it.
			lsSql = " SELECT ScaleID,CreatedOfficeID, PayCommissionID, " & _
						"StartBasic,Increment1, Basic1,Increment2,Basic2,Increment3,Basic3,Increment4,Basic4,Increment5,EndBasic, " & _
						"CreatedByClsID, CreatedByID, " & _
						"ModifiedByClsID,ModifiedByID, " & _
						" CreatedOn,ModifiedOn,Status,OrgId FROM Record$Scale WHERE(" & _
					   "OrgID = " & piOrgID & ")"
			' The ID list goes into an IN clause only after CheckIDList has accepted it. For
			' example, psScaleID "4, 7" adds " AND  ScaleID IN (4, 7)".
			If psScaleID <> "" Then
				lsSql = lsSql & " AND  ScaleID IN (" & CheckIDList(psScaleID) & ")"
			End If
			If psPayCommissionID <> "" Then
				lsSql = lsSql & " AND  PayCommissionID IN (" & CheckIDList(psPayCommissionID) & ")"
			End If
			' The range bounds are inclusive and each one is independent. Giving only
			' psFromStartBasic "1000" keeps rows with StartBasic >= the quoted value and sets no
			' upper limit.
			If psFromStartBasic <> "" Then
				lsSql = lsSql & " AND  StartBasic >= (" & GetQuote(psFromStartBasic, False) & ")"
			End If
			If psToStartBasic <> "" Then
				lsSql = lsSql & " AND  StartBasic <= (" & GetQuote(psToStartBasic, False) & ")"
			End If

			If psFromEndBasic <> "" Then
				lsSql = lsSql & " AND  EndBasic >= (" & GetQuote(psFromEndBasic, False) & ")"
			End If
			If psToEndBasic <> "" Then
				lsSql = lsSql & " AND  EndBasic <= (" & GetQuote(psToEndBasic, False) & ")"
			End If

			' Status uses the same ID-list check as the key filters, so "1,3" is accepted but
			' "1-3" throws.
			If psStatus <> "" Then
				lsSql = lsSql & " AND  Status IN (" & CheckIDList(psStatus) & ")"
			End If
			' The direction word is added once at the end. With psSortOn "OrgID, ScaleID" and
			' pbSortOrder False, only ScaleID is sorted DESC and OrgID keeps the default ascending
			' order.
			lsSql = lsSql & " Order by " & CheckSortColumns(psSortOn) & "  "
			' True, the default, gives ascending order. False gives descending.
			lsSql = lsSql & IIf(pbSortOrder, "Asc", "DESC")

			ldtbScale = GetData(lsSql, "", Nothing, "DataSource").Tables(0)
			GetScale = ldtbScale
		Catch excep As Exception
			Err.Raise(Err.Number, Err.Source, Err.Description)
		Finally
		End Try
	End Function

	''' <summary>
	''' Returns the list unchanged when it is valid and throws ArgumentException otherwise. A null
	''' or empty list is returned as it is without a check.
	''' </summary>
	Private Function CheckIDList(ByVal psList As String) As String
		If String.IsNullOrEmpty(psList) Then Return psList
		' Accepts one or more optionally negative integers separated by commas, with spaces
		' allowed around them. " 3, -4 ,12 " passes, while "3,,4", "3;4" and "3.5" throw.
		If Not Regex.IsMatch(psList, "^\s*-?\d+(\s*,\s*-?\d+)*\s*$") Then
			Throw New ArgumentException("Invalid ID list.")
		End If
		Return psList
	End Function

	''' <summary>
	''' Returns the text unchanged when every comma-separated part is a plain identifier and throws
	''' ArgumentException otherwise. A null or empty value is returned as it is.
	''' </summary>
	Private Function CheckSortColumns(ByVal psColumns As String) As String
		If String.IsNullOrEmpty(psColumns) Then Return psColumns
		' Each part must start with a letter or underscore and contain only letters, digits or
		' underscores. "ScaleID, Status" passes, while "ScaleID DESC" or "[ScaleID]" throws
		' because of the space or brackets.
		If Not Regex.IsMatch(psColumns, "^\s*[A-Za-z_][A-Za-z0-9_]*(\s*,\s*[A-Za-z_][A-Za-z0-9_]*)*\s*$") Then
			Throw New ArgumentException("Invalid sort column.")
		End If
		Return psColumns
	End Function

	''' <summary>
	''' Releases nothing. It only tells the garbage collector to skip finalization for this object.
	''' </summary>
	Public Sub Dispose() Implements System.IDisposable.Dispose
		System.GC.SuppressFinalize(Me)
	End Sub

End Class
