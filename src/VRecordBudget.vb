''' <summary>
''' Adds budget-specific storage on top of the generic record base. CreateBudget writes the base
''' record first and then a Record$Budget row whose BudgetID is LeafID; DeleteBudget removes that
''' row before the generic record. UpdateBudget and DeleteBudget run inside
''' BeginTransaction/CommitTransaction and roll back on any exception. They report failure through
''' VErr rather than throwing, and clear VErr first, so callers should check it after each call.
''' CreateBudget opens no transaction and re-raises its errors.
''' </summary>
Public MustInherit Class VRecordBudget
  Inherits VRecord
  Private _miBudgetID As Integer
  ''' <summary>
  ''' Nothing after a successful update or delete; otherwise a VError holding the ERROR_UNKNOWN
  ''' message.
  ''' </summary>
  Public VErr As VError
  Public Sub New()

  End Sub
#Region " CRM Specific Properties - BudgetID"
  ''' <summary>
  ''' Private and not used by the SQL below, which keys on LeafID instead.
  ''' </summary>
  Private Property BudgetID() As Integer
    Get
      Return _miBudgetID
    End Get
    Set(ByVal vNewValue As Integer)
      _miBudgetID = vNewValue
    End Set
  End Property
#End Region


  ''************************************************************************************************
  ''
  ''Procedure:   CreateBudget
  ''Description: Create New Budget Record
  ''Arguments:   None
  ''Returns:     Nothing
  ''************************************************************************************************
  Protected Sub CreateBudget()

    Dim ls As String
    Try

      ' The base record is written before the budget row, so an exception here means no
      ' Record$Budget insert is attempted.
      Me.CreateRecord()
      '' Insert Type Specific Info
      ls = "INSERT INTO Record$Budget (BudgetID) " & "VALUES (" & Me.LeafID & " )"
      RALNETEC.DataAccess.clsDataAccessFunctions.AddData(ls, "Record$Budget", "DataSource")

    Catch ex As Exception
      Err.Raise(Err.Number, Err.Source, Err.Description)
    Finally

    End Try


  End Sub

  ''************************************************************************************************
  ''
  ''Procedure:   UpdateBudget
  ''Description: Update Budget Information
  ''Arguments:   None
  ''Returns:     Nothing
  ''************************************************************************************************
  Public Sub UpdateBudget()

    Dim lbBeginTransaction As Boolean
    Dim llErrNum As Long
    Dim lsErrDesc As String
    Me.VErr = Nothing
    Try
      ' The returned flag is handed to both CommitTransaction and RollBackTransaction.
      lbBeginTransaction = BeginTransaction()
      Call Me.UpdaeRecord()
      CommitTransaction(lbBeginTransaction)

    Catch ex As Exception
      RollBackTransaction(lbBeginTransaction)
      Me.VErr = New VError
      ' Every exception maps to this one code, so the exception's own details are not kept in
      ' VErr.
      llErrNum = ERROR_UNKNOWN    '--Un-trapped error encountered in update budget
      lsErrDesc = GetErrorMessage(llErrNum)
      Me.VErr.SetErrorMsg(llErrNum, lsErrDesc)
    Finally

    End Try


  End Sub

  ''************************************************************************************************
  ''
  ''Procedure:   DeleteBudget
  ''Description: Delete budget record
  ''Arguments:   None
  ''Returns:     Nothing
  ''************************************************************************************************
  Public Sub DeleteBudget()

    Dim llErrNum As Long
    Dim lsErrDesc As String
    Dim lbBeginTransaction As Boolean
    Dim ls As String
    Me.VErr = Nothing
    Try
      lbBeginTransaction = BeginTransaction()
      '' Delete Budget Data
      ls = "DELETE FROM Record$Budget " & _
          "WHERE BudgetID = " & Me.LeafID & ""
      ' Deleted in the same transaction as DeleteRecord, so a failure there rolls back this delete
      ' as well.
      RALNETEC.DataAccess.clsDataAccessFunctions.DeleteData(ls, "DataSource")

      '' Delete generic Record Data
      Call Me.DeleteRecord()
      CommitTransaction(lbBeginTransaction)

    Catch ex As Exception
      RollBackTransaction(lbBeginTransaction)
      Me.VErr = New VError
      llErrNum = ERROR_UNKNOWN    ''Un-trapped error In Delete Budget
      lsErrDesc = GetErrorMessage(llErrNum)
      Me.VErr.SetErrorMsg(llErrNum, lsErrDesc)
    Finally

    End Try


  End Sub

End Class
