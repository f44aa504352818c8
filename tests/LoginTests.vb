Imports CoServer
Imports RALNETEC.DataAccess
Imports Xunit

''' <summary>
''' Each test creates the organisation, role or person it logs in with, so no test relies on rows
''' left behind by another.
''' </summary>
Public Class LoginTests
    <Fact>
    Sub OrganisationLogsInWithItsClassAndId()
        Dim lsLogin As String = Unique("orglogin")
        Dim liOrgId As Integer = NewOrganisation(psLogin:=lsLogin, psPassword:="pw1")
        Dim lLogin As New CoLogin With {.LoginName = lsLogin, .Password = "pw1"}
        ' Login answers a table whose first row carries the account's class in ClsId and its key
        ' in Id, which for an organisation is the OrgId that NewOrganisation returned.
        Dim ldt As DataTable = lLogin.Login()
        Assert.Equal(CoLogin.ORGANISATION, CInt(ldt.Rows(0)("ClsId")))
        Assert.Equal(liOrgId, CInt(ldt.Rows(0)("Id")))
        ' A successful login leaves VErr as Nothing, so a caller can tell success from failure by
        ' VErr alone.
        Assert.Null(lLogin.VErr)
    End Sub

    <Fact>
    Sub PersonLogsInWithItsRole()
        Dim lsLogin As String = Unique("person")
        Dim lRole As New Role With {.RoleName = Unique("Clerk"), .OrgID = NewOrganisation()}
        lRole.CreateRole()
        ' The last two arguments are a column list and a value list, each written with a leading
        ' comma, which attach the new role's RoleID to the person.
        Dim liPersonId As Integer = NewPerson(lsLogin, "pw2", ", RoleID", ", " & lRole.RoleID)
        Dim ldt As DataTable = New CoLogin With {.LoginName = lsLogin, .Password = "pw2"}.Login()
        Assert.Equal(CoLogin.PERSON, CInt(ldt.Rows(0)("ClsId")))
        Assert.Equal(liPersonId, CInt(ldt.Rows(0)("Id")))
        ' A person's row also carries RoleID, and it must match the role created above.
        Assert.Equal(lRole.RoleID, CInt(ldt.Rows(0)("RoleID")))
    End Sub

    <Fact>
    Sub WrongUserNameAndWrongPasswordGiveTheirCodes()
        Dim lsLogin As String = Unique("orglogin")
        NewOrganisation(psLogin:=lsLogin, psPassword:="right")
        Dim lWrongUser As New CoLogin With {.LoginName = Unique("nobody"), .Password = "right"}
        ' A failed login answers Nothing rather than an empty table, and the reason is read from
        ' VErr.
        Assert.Null(lWrongUser.Login())
        ' An unknown login name gives 16 even though the password matches another account, so the
        ' two failures are told apart by their codes.
        Assert.Equal(16, lWrongUser.VErr.Code)
        Dim lWrongPassword As New CoLogin With {.LoginName = lsLogin, .Password = "wrong"}
        Assert.Null(lWrongPassword.Login())
        Assert.Equal(17, lWrongPassword.VErr.Code)
        Assert.Equal("Invalid Password", lWrongPassword.VErr.Description)
    End Sub

    <Fact>
    Sub AccountOfAnotherClassNeedsItsPasswordAndARightLoginClearsTheError()
        Dim lsLogin As String = Unique("orglogin")
        Dim liOrgId As Integer = NewOrganisation(psLogin:=lsLogin, psPassword:="pw")
        Dim lLogin As New CoLogin With {.LoginName = lsLogin, .Password = "wrong"}
        Assert.Null(lLogin.Login())
        ' The same object is reused, so this second call must clear the VErr left by the failed
        ' call before it.
        lLogin.Password = "pw"
        Assert.NotNull(lLogin.Login())
        Assert.Null(lLogin.VErr)
        ' OrgClsId is changed directly in the table to give the account another class, and a wrong
        ' password must still be refused with 17.
        clsDataAccessFunctions.UpdateData("UPDATE Organisation SET OrgClsId = 6 WHERE OrgId = " & liOrgId)
        lLogin.Password = "wrong"
        Assert.Null(lLogin.Login())
        Assert.Equal(17, lLogin.VErr.Code)
    End Sub

    <Fact>
    Sub SessionIsSavedAtLoginClosedAtLogoutAndReadBack()
        ' The thread culture is kept so that the Finally block can restore it, because a changed
        ' culture would otherwise carry over to later tests on the same thread.
        Dim lCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' en-GB reads dates day first, and the login falls on the 13th, so a day and month swapped
        ' on the way in or out would give month 13 and could not pass.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            ' The apostrophe in the id checks that a quote survives both the save and the lookup
            ' by session id.
            Dim lsSession As String = Unique("sess'ion")
            Dim lSession As New UserSessionInfo With {.SessionId = lsSession, .UserId = 3, .UserClassId = 5, .OrgId = 2, .PostId = 9, .OrgShortName = "ORG",
                                                      .LoginTime = New Date(2026, 12, 13, 9, 30, 0)}
            ' A LOGIN save must leave the session with a positive ID.
            lSession.SaveData(UserSessionInfo.MODE.LOGIN)
            Assert.True(lSession.ID > 0)
            Dim lRead As New UserSessionInfo
            lRead.GetMyDetails(lsSession)
            Assert.Equal(9, lRead.PostId)
            ' This object holds only SessionId and LogoutTime. The read back below shows that a
            ' LOGOUT save finds the row by session id, adds the logout time and keeps the post,
            ' organisation short name and login time stored at login.
            Dim lLogout As New UserSessionInfo With {.SessionId = lsSession, .LogoutTime = New Date(2026, 12, 13, 17, 45, 0)}
            lLogout.SaveData(UserSessionInfo.MODE.LOGOUT)
            lRead.GetMyDetails(lsSession)
            Assert.Equal(lsSession, lRead.SessionId)
            Assert.Equal(9, lRead.PostId)
            Assert.Equal("ORG", lRead.OrgShortName)
            Assert.Equal(New Date(2026, 12, 13, 9, 30, 0), lRead.LoginTime)
            Assert.Equal(New Date(2026, 12, 13, 17, 45, 0), lRead.LogoutTime)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lCulture
        End Try
    End Sub

    <Fact>
    Sub SessionSaveAndReadFailuresReachTheCaller()
        ' Port=1 is appended to DataSource so that connecting fails inside the Try block, and the
        ' Finally block puts the value back for the other tests.
        Dim lsSource As String = Environment.GetEnvironmentVariable("DataSource")
        Environment.SetEnvironmentVariable("DataSource", lsSource & ";Port=1")
        Try
            ' Both the save and the read are expected to let the connection failure reach the
            ' caller as an exception.
            Assert.ThrowsAny(Of Exception)(Function() New UserSessionInfo With {.SessionId = "s"}.SaveData(UserSessionInfo.MODE.LOGIN))
            Assert.ThrowsAny(Of Exception)(Function() New UserSessionInfo().GetMyDetails("s"))
        Finally
            Environment.SetEnvironmentVariable("DataSource", lsSource)
        End Try
    End Sub
End Class
