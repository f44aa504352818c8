Imports CoServer

' A caller of CoServer: it creates an organisation with a login, logs in with it and with a wrong
' password, creates a budget record through its own subclass, and prints what came back.
Module Program
    Sub Main()
        Dim lOrg As New Organisation With {.OrgNm = "Example Municipality", .OrgShortNm = "EXM", .City = "Pune",
                                           .LoginNm = "example", .Password = "s3cret"}
        lOrg.CreateOrganisation()

        Dim lLogin As New CoLogin With {.LoginName = "example", .Password = "s3cret"}
        Dim lRow As DataRow = lLogin.Login().Rows(0)
        Console.WriteLine("Login answered: ClsId={0} Id={1} SubClsId={2} RoleID={3}", lRow("ClsId"), lRow("Id"), lRow("SubClsId"), lRow("RoleID"))

        Dim lWrong As New CoLogin With {.LoginName = "example", .Password = "guess"}
        lWrong.Login()
        Console.WriteLine("Wrong password: VErr {0} {1}", lWrong.VErr.Code, lWrong.VErr.Description)

        Dim lBudget As New ExampleBudget
        lBudget.Create()
        Console.WriteLine("Budget record created: BudgetID={0}", lBudget.LeafID)
    End Sub
End Module

' VRecordBudget is a base that the library leaves to its callers.
Class ExampleBudget
    Inherits VRecordBudget
    Sub Create()
        CreateBudget()
    End Sub
End Class
