Imports RALNETEC.DataAccess
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Rows that the tests need and that no class of the library writes.</summary>
Module TestData
    Private miCounter As Integer

    ''' <summary>A name that no other test uses.</summary>
    Function Unique(ByVal psPrefix As String) As String
        miCounter += 1
        Return psPrefix & miCounter & "_" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Creates an organisation through the library and answers its OrgId.</summary>
    Function NewOrganisation(Optional ByVal psName As String = Nothing, Optional ByVal psLogin As String = Nothing, Optional ByVal psPassword As String = "secret") As Integer
        Dim lOrg As New CoServer.Organisation
        lOrg.OrgNm = If(psName, Unique("Org"))
        lOrg.OrgShortNm = lOrg.OrgNm
        lOrg.LoginNm = If(psLogin, Unique("login"))
        lOrg.Password = psPassword
        lOrg.CreateOrganisation()
        Assert.Null(lOrg.VErr)
        Return CInt(lOrg.GetOrganisation(CoServer.CoLogin.ORGANISATION, , lOrg.OrgNm).Rows(0)("OrgId"))
    End Function

    ''' <summary>Organisation 1, which the library's find-or-create lookups create under.</summary>
    Sub EnsureOrganisationOne()
        NewOrganisation()
        clsDataAccessFunctions.UpdateData("INSERT INTO Organisation (OrgId, OrgNm, OrgClsId) VALUES (1, 'First', 4) ON CONFLICT DO NOTHING")
    End Sub

    ''' <summary>A Record$Location row with a name, short name and office code of its own.</summary>
    Function NewOffice() As Integer
        Dim lsName As String = Unique("Office")
        Return clsDataAccessFunctions.AddData("INSERT INTO Record$Location (LocationName, LocationShortName, OfficeCode) VALUES ('" & lsName & "', 'S" & lsName & "', 'C" & lsName & "')")
    End Function

    ''' <summary>A department named Works, written straight to its table, for other rows to point at.</summary>
    Function NewDepartmentId(ByVal piOrgId As Integer) As Integer
        Return clsDataAccessFunctions.AddData("INSERT INTO Department (DeptName, DeptShortName, OrgID) VALUES ('Works', 'Works', " & piOrgId & ")")
    End Function

    ''' <summary>Writes a Person row; the password is stored encrypted, as the library keeps it.</summary>
    Function NewPerson(ByVal psLogin As String, ByVal psPassword As String, Optional ByVal psColumns As String = "", Optional ByVal psValues As String = "") As Integer
        Return clsDataAccessFunctions.AddData("INSERT INTO Person (Name, ShortName, LoginNm, Password" & psColumns & ") VALUES (" & _
            clsFunctions.GetQuote(psLogin) & "," & clsFunctions.GetQuote(psLogin) & "," & clsFunctions.GetQuote(psLogin) & "," & _
            clsFunctions.GetQuote(New CoUtility.Security().Encrypt(psPassword)) & psValues & ")")
    End Function
End Module
