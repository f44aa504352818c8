Imports System
Imports RALNETEC.DataAccess.clsFunctions
Imports System.Data
Imports RALNETEC.DataAccess.clsDataAccessFunctions


''' <summary>
''' Checks a login name and password. Callers set LoginName and Password, call Login, and read VErr
''' when it returns Nothing.
''' </summary>
Public Class CoLogin
    Implements IDisposable

    ''' <summary>
    ''' Class codes compared with ClsId, the first column of the OrgPerson__Info row, to choose the
    ''' table that holds the password.
    ''' </summary>
    Public Const ORGANISATION As Integer = 4
    Public Const PERSON As Integer = 5
    Private _msLoginName As String
    Private _msPassword As String
    ''' <summary>
    ''' Cleared at the start of each Login and set only when it fails.
    ''' </summary>
    Public VErr As VError

    Public Property LoginName()
        Get
            Return _msLoginName
        End Get
        Set(ByVal Value)
            _msLoginName = Value
        End Set
    End Property
    Public Property Password()
        Get
            Return _msPassword
        End Get
        Set(ByVal Value)
            _msPassword = Value
        End Set
    End Property
    Public Function Login() As DataTable
        Dim lErrNo As Long
        Dim sErrDesc As String
        VErr = Nothing
        Try
            Dim sql As String = "SELECT ClsId,Id,SubClsId,RoleID FROM OrgPerson__Info WHERE LoginNm = " & GetQuote(LoginName) & ""
            Dim dt As DataTable
            dt = GetData(sql, "", Nothing, "DataSource").Tables(0)
            If dt.Rows.Count <> 0 Then
                ' If several rows match the name, only the first is used.
                If dt.Rows(0).Item(0) = ORGANISATION Then
                    ' The password is encrypted before the comparison, so the stored column must
                    ' hold the same encrypted form.
                    sql = "SELECT OrgId FROM Organisation WHERE Password= " & GetQuote(ModVariables.Encrypt(Password), False) & " AND LoginNm = " & GetQuote(LoginName) & ""
                ElseIf dt.Rows(0).Item(0) = PERSON Then
                    sql = "SELECT PersonId FROM Person WHERE Password= " & GetQuote(ModVariables.Encrypt(Password), False) & " AND LoginNm = " & GetQuote(LoginName) & ""
                Else
                    ' An unrecognised ClsId is reported as a wrong password.
                    Throw (New Exception("ERROR_WRONG_PASSWORD"))
                End If
                ' Any returned value counts as a match. Nothing means no row has both this name
                ' and this encrypted password.
                Dim i As Object = GetValue(sql, "DataSource")
                If Not i Is Nothing Then
                    ' Returns the OrgPerson__Info row, not the OrgId or PersonId that was just
                    ' read.
                    Return dt
                Else
                    Throw (New Exception("ERROR_WRONG_PASSWORD"))
                End If
            Else
                Throw (New Exception("ERROR_WRONG_USERNAME"))
            End If
        Catch ex As Exception
            ' Every failure is caught here, including database errors, so Login never throws and
            ' returns Nothing instead.
            ErrorLog(Today, "Login", "CoLogin", "Login", ex.Message)
            VErr = New VError
            ' Errors are matched by message text, so these strings must match the thrown ones
            ' exactly.
            Select Case ex.Message
                Case "ERROR_WRONG_PASSWORD"
                    lErrNo = ERROR_WRONG_PASSWORD
                    sErrDesc = ModVariables.GetErrorMessage(lErrNo)
                Case "ERROR_WRONG_USERNAME"
                    lErrNo = ERROR_WRONG_USERNAME
                    sErrDesc = ModVariables.GetErrorMessage(lErrNo)
                Case Else
                    lErrNo = ERROR_UNKNOWN
                    sErrDesc = ModVariables.GetErrorMessage(lErrNo)
            End Select
            VErr.SetErrorMsg(lErrNo, sErrDesc)
        Finally
        End Try
    End Function

#Region " IDisposable Support "
    Overloads Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
