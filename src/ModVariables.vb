''' <summary>
''' Gives the program one shared table of numeric error codes and their user-facing messages, plus
''' thin wrappers for transaction control and string encryption. GetErrorMessage keeps no state and
''' turns a code into text: named constants cover 1 to 46, and bare literals cover parts of the
''' 6001–6151 range. The three transaction functions forward to the RALNETEC data-access layer under
''' one data source name. Callers keep the Boolean that BeginTransaction returns and hand it back to
''' CommitTransaction or RollBackTransaction. Encrypt and Decrypt both go through a single
''' CoUtility.Security object created once for the module.
''' </summary>
Module ModVariables
    'Errors
    Public Const ERROR_UNKNOWN = 1
    ''' <summary>
    ''' Named codes run consecutively from ERROR_UNKNOWN = 1, with no gaps. A new code needs a value
    ''' not used here or among the 6000-range literals in GetErrorMessage, because Select Case stops
    ''' at the first matching Case. With a duplicate value, the later message would never be
    ''' returned.
    ''' </summary>
    Public Const ERROR_NO_SUCH_LOCATION_EXIST = 2
    Public Const ERROR_NO_SUCH_ORGANISATION = 3
    Public Const ERROR_NO_SUCH_CONSTITUENCYTYPE = 4
    Public Const ERROR_DUPLICATE_NAME = 5
    Public Const ERROR_DUPLICATE_SHORTNAME = 6
    Public Const ERROR_NO_SUCH_BUDGET = 7
    Public Const ERROR_NO_SUCH_CATEGORY_EXIST = 8
    Public Const ERROR_NO_SUCH_DEPARTMENT_EXIST = 9
    Public Const ERROR_NO_SUCH_DESIGNATION_EXIST = 10
    Public Const ERROR_NO_SUCH_PERSON_EXIST = 11
    Public Const ERROR_NO_SUCH_USER = 12
    ''' <summary>
    ''' Codes 13 and 14 differ from the "no such" codes above them. They mean the record is still
    ''' referred to by a department or a person, so the text says "Reference with" rather than that
    ''' something is absent.
    ''' </summary>
    Public Const ERROR_REFERENCE_WITH_EXISTING_DEPARTMENT = 13
    Public Const ERROR_REFERENCE_WITH_EXISTING_PERSON = 14
    Public Const ERROR_NO_SUCH_PARENT_DEPARTMENT_EXIST = 15
    Public Const ERROR_WRONG_USERNAME = 16
    Public Const ERROR_WRONG_PASSWORD = 17
    Public Const ERROR_DUPLICATE_RELIGIONNAME = 18
    Public Const ERROR_NO_SUCH_ROLE = 19
    Public Const ERROR_NO_SUCH_OFFICE = 20
    Public Const ERROR_NO_SUCH_CLASS = 21
    Public Const ERROR_NO_SUCH_PAYCOMMISSION = 22
    ''' <summary>
    ''' From this code up to 40, every message starts with "Cannot delete". Each one reports that a
    ''' delete was refused because records of the named kind still point at the target.
    ''' </summary>
    Public Const ERROR_REFERENCE_WITH_DEPARTMENTEXAM = 23
    Public Const ERROR_REFERENCE_WITH_DESIGNATION = 24
    Public Const ERROR_REFERENCE_WITH_PARENTRECORD = 25
    Public Const ERROR_REFERENCE_WITH_DEPUTATION = 26
    Public Const ERROR_REFERENCE_WITH_PARENTCATEGORY = 27
    Public Const ERROR_REFERENCE_WITH_GIS = 28
    Public Const ERROR_REFERENCE_WITH_GPFSeries = 29
    Public Const ERROR_REFERENCE_WITH_HOLIDAY = 30
    Public Const ERROR_REFERENCE_WITH_PAYCOMMISSION = 31
    Public Const ERROR_REFERENCE_WITH_QUALIFICATION = 32
    Public Const ERROR_REFERENCE_WITH_RELIGION = 33
    Public Const ERROR_REFERENCE_WITH_SCALE = 34
    Public Const ERROR_REFERENCE_WITH_EXISTING_STREAM = 35
    Public Const ERROR_REFERENCE_WITH_CONSOLEGROUP = 36
    Public Const ERROR_REFERENCE_WITH_CONSTITUENCYMEMBER = 37
    Public Const ERROR_REFERENCE_WITH_EXISTING_LOCATION = 38
    Public Const ERROR_REFERENCE_WITH_EXAMDETAILS = 39
    Public Const ERROR_REFERENCE_WITH_BUDGETTYPE = 40

    'Cant Delete if any reference with resp records
    Public Const ERROR_REFERENCED_EITH_RELEGION_CASTE = 41
    ''' <summary>
    ''' This group, from 41 to 45, continues the same numbering. Its messages also refuse a delete
    ''' because of an existing reference, and 44 and 45 refer to a post.
    ''' </summary>
    Public Const ERROR_REFFERED_WITH_SCALE = 42
    Public Const ERROR_REFFERED_WITH_COURTENAME = 43
    Public Const ERROR_REFFERED_WITH_EMPLOYEE = 44
    ''' <summary>
    ''' ERROR_DUPLICATE_CODE, one line below, takes 46, which is the highest named code. A new named
    ''' constant would start at 47, which stays well below the 6001 range handled as literals.
    ''' </summary>
    Public Const ERROR_REFFERED_WITH_DEPARTMENTHEAD = 45
    'Duplicate Error for Department
    Public Const ERROR_DUPLICATE_CODE = 46


    ''' <summary>
    ''' The module creates one Security instance when it is first used and holds it for its
    ''' lifetime, so every Encrypt and Decrypt call shares this object instead of building a new
    ''' one.
    ''' </summary>
    Private ayCoUtility As New CoUtility.Security
    ''' <summary>
    ''' ErrNo is a Long, while the constants are plain integer literals, so each Case widens the
    ''' constant before comparing. For example, GetErrorMessage(7) matches ERROR_NO_SUCH_BUDGET and
    ''' returns "No such budget type present". GetErrorMessage(6015) matches no Case and returns
    ''' "UnKnown Error", the same text as code 1, so the text alone cannot tell an unmapped code
    ''' from ERROR_UNKNOWN.
    ''' </summary>
    Public Function GetErrorMessage(ByVal ErrNo As Long) As String

        Try
            ' Every branch returns at once, so no Case falls through into the next. Only the first
            ' Case whose value equals ErrNo is used.
            Select Case ErrNo
                Case ERROR_UNKNOWN
                    Return "UnKnown Error"
                Case ERROR_NO_SUCH_LOCATION_EXIST
                    Return "No Such Location exist"
                Case ERROR_NO_SUCH_ORGANISATION
                    Return "No Such Organisation Present"
                Case ERROR_NO_SUCH_CONSTITUENCYTYPE
                    Return "No such Constituency type present"
                Case ERROR_DUPLICATE_NAME
                    Return "Name already exist"
                Case ERROR_DUPLICATE_SHORTNAME
                    Return "Shortname already exist"
                Case ERROR_NO_SUCH_BUDGET
                    Return "No such budget type present"
                Case ERROR_NO_SUCH_CATEGORY_EXIST
                    Return "No such category exist"
                Case ERROR_NO_SUCH_DEPARTMENT_EXIST
                    Return "No such department exist"
                Case ERROR_NO_SUCH_DESIGNATION_EXIST
                    Return "No such designation exist"
                Case ERROR_NO_SUCH_PERSON_EXIST
                    Return "No such person exist"
                Case ERROR_NO_SUCH_USER
                    Return "No such user exist"
                Case ERROR_REFERENCE_WITH_EXISTING_DEPARTMENT
                    Return "Reference with department"
                Case ERROR_REFERENCE_WITH_EXISTING_PERSON
                    Return "Reference with Person"
                Case ERROR_NO_SUCH_PARENT_DEPARTMENT_EXIST
                    Return "No Such Parent Department"
                Case ERROR_WRONG_USERNAME
                    Return "Invalid user"
                Case ERROR_WRONG_PASSWORD
                    Return "Invalid Password"
                Case ERROR_DUPLICATE_RELIGIONNAME
                    Return "Duplicate Religion Name"
                Case ERROR_NO_SUCH_ROLE
                    Return "No such Role Present"
                Case ERROR_NO_SUCH_OFFICE
                    Return "No such Office Present"
                Case ERROR_NO_SUCH_CLASS
                    Return "No such Class Present"
                Case ERROR_NO_SUCH_PAYCOMMISSION
                    Return "No such Pay Commission Present"
                Case ERROR_REFERENCE_WITH_DEPARTMENTEXAM
                    Return "Cannot delete desiganation as there is a Reference with the DepartmentExam"
                Case ERROR_REFERENCE_WITH_DESIGNATION
                    Return "Cannot delete desiganation as there is aReference with the existing designation"
                Case ERROR_REFERENCE_WITH_PARENTRECORD
                    Return "Cannot delete department as there is a reference with parent department"
                Case ERROR_REFERENCE_WITH_DEPUTATION
                    Return "Cannot delete department as there is a reference with deputation"
                Case ERROR_REFERENCE_WITH_PARENTCATEGORY
                    Return "Cannot delete category as there is a reference with parent category"
                Case ERROR_REFERENCE_WITH_GIS
                    Return "Cannot delete record as there is a reference with GIS"
                Case ERROR_REFERENCE_WITH_GPFSeries
                    Return "Cannot delete record as there is a reference with GPFSeries"
                Case ERROR_REFERENCE_WITH_HOLIDAY
                    Return "Cannot delete record as there is a reference with Holiday"
                Case ERROR_REFERENCE_WITH_PAYCOMMISSION
                    Return "Cannot delete record as there is a reference with PayCommission"
                Case ERROR_REFERENCE_WITH_QUALIFICATION
                    Return "Cannot delete record as there is a reference with Qualification"
                Case ERROR_REFERENCE_WITH_RELIGION
                    Return "Cannot delete record as there is a reference with Religion"
                Case ERROR_REFERENCE_WITH_SCALE
                    Return "Cannot delete record as there is a reference with Scale"
                Case ERROR_REFERENCE_WITH_EXISTING_STREAM
                    Return "Cannot delete record as there is a reference with Stream"
                Case ERROR_REFERENCE_WITH_CONSOLEGROUP
                    Return "Cannot delete record as there is a reference with ConsoleGroup"
                Case ERROR_REFERENCE_WITH_CONSTITUENCYMEMBER
                    Return "Cannot delete record as there is a refernce with Constituency Member"
                Case ERROR_REFERENCE_WITH_EXISTING_LOCATION
                    Return "Cannot delete record as there is a refernce with Existing Location"
                Case ERROR_REFERENCE_WITH_EXAMDETAILS
                    Return "Cannot delete record as there is a reference with ExamDetails"
                Case ERROR_REFERENCE_WITH_BUDGETTYPE
                    Return "Cannot delete record as there is a reference with BudgetType"
                Case ERROR_REFERENCED_EITH_RELEGION_CASTE
                    Return "Cannot delete record as there is a reference with Employee."
                Case ERROR_REFFERED_WITH_SCALE
                    Return "Cannot delete record as there is a reference with Scale."
                Case ERROR_REFFERED_WITH_COURTENAME
                    Return "Cannot delete record as there is a reference with courtename."
                Case ERROR_REFFERED_WITH_EMPLOYEE
                    Return "Cannot delete this post. There is a reference with Employee."
                Case ERROR_REFFERED_WITH_DEPARTMENTHEAD
                    Return "Cannot delete this post. There is a reference with Department Head."
                Case ERROR_DUPLICATE_CODE
                    Return "Duplicate Department Code"
                ' From here on, the codes are bare numbers with no named constant. Their messages
                ' are only reachable by passing the number itself. The range has gaps: 6015–6028,
                ' 6035–6086 and 6089–6143 are not listed and fall to Case Else.
                Case 6001
                    Return "Cannot add Application. Invalid Applilcation Data."
                Case 6002
                    ' This message and several below it have vbTab appended, so the string
                    ' returned ends in a tab character. Any caller that compares the result with a
                    ' literal, or joins it into other text, receives that trailing tab.
                    Return "KeyWord cannot be left blank" & vbTab
                Case 6003
                    Return "KeyWord already exists"
                Case 6004
                    Return "Cannot remove KeyWord"
                Case 6005
                    Return "Cannot add Message Target. Invalid Data." & vbTab
                Case 6006
                    Return "Cannot add Product. Invalid Product Data."
                Case 6007
                    Return "Cannot add Service. Invalid Service Data."
                Case 6008
                    Return "Cannot Sort Messages. Invalid Data."
                Case 6009
                    Return "Cannot retrieve Target Agent Information" & vbTab
                Case 6010
                    Return "Cannot retrieve Message Information. ID is required." & vbTab
                Case 6011
                    Return "Cannot retrieve Related Objects Information." & vbTab
                Case 6012
                    Return "Cannot specify Message Owener. Invalid Agent Data" & vbTab
                Case 6013
                    Return "Cannot specify Message Thread Originator. Invalid Data."
                Case 6014
                    Return "Cannot set Inbox State."
                Case 6029
                    Return "Message Type is Required to Create a Message of Specific Type" & vbTab
                Case 6030
                    Return "Cannot Create Products Object. Invalid Data." & vbTab
                Case 6031
                    Return "Cannot Create Project. Project Name is required." & vbTab
                Case 6032
                    Return "Cannot Create Project." & vbTab
                Case 6033
                    Return "Cannot Create Services Object. Invalid Data." & vbTab
                Case 6034
                    Return "Task ID is required to search a task." & vbTab
                Case 6087
                    Return "Could not Delete Output Link." & vbTab
                Case 6088
                    Return "Could not Update Output Link." & vbTab
                Case 6144
                    Return "Please pass the Fact Data to add." & vbTab
                Case 6145
                    Return "Please note that this fact already exists." & vbTab
                Case 6146
                    Return "Please specify the Fact Data to remove." & vbTab
                Case 6147
                    Return "Could not add ObservedBy. Invalid Data." & vbTab
                Case 6148
                    Return "Could not remove ObservedBy. Invalid Data." & vbTab
                Case 6149
                    Return "Please pass the Symptom Data to add." & vbTab
                Case 6150
                    Return "Please note that this Symptom already exists." & vbTab
                Case 6151
                    Return "Please specify the symptom data to remove." & vbTab
                ' Case Else catches everything not listed, including 0, negative numbers, values
                ' above 6151 and the gaps in the 6000 range. All of them get the same generic text
                ' as code 1.
                Case Else
                    Return "UnKnown Error"
            End Select
        Catch e As Exception
        Finally

        End Try

    End Function


    '****** Function to begin the transaction manually
    Public Function BeginTransaction() As Boolean
        ' The Boolean from BeginTrans is passed straight back to the caller. The caller must keep
        ' it in a variable so it can be handed by reference to CommitTransaction or
        ' RollBackTransaction, which end the transaction this call starts.
        Return RALNETEC.DataAccess.clsDataAccessFunctions.BeginTrans("DataSource")
    End Function
    '****** Function to commit the transaction manually
    Public Function CommitTransaction(ByRef pbIsBegin As Boolean)
        ' pbIsBegin is ByRef here and is passed on to CommitTrans, so the data-access layer can
        ' change the caller's own variable. No return value is set, so callers should rely on that
        ' flag rather than on a result.
        RALNETEC.DataAccess.clsDataAccessFunctions.CommitTrans(pbIsBegin, "DataSource")
    End Function
    '****** Function to rollback the transaction manually
    Public Function RollBackTransaction(ByRef pbIsBegin As Boolean)
        ' All three wrappers use the literal "DataSource". If the name is changed in one of them
        ' and not the others, begin, commit and rollback would no longer name the same source.
        RALNETEC.DataAccess.clsDataAccessFunctions.RollBackTrans(pbIsBegin, "DataSource")
    End Function

    ''' <summary>
    ''' Encryption is forwarded to the shared Security instance, so the format of the output string
    ''' and any handling of an empty input are decided there.
    ''' </summary>
    Public Function Encrypt(ByVal psString As String) As String
        Return ayCoUtility.Encrypt(psString)
    End Function

    ''' <summary>
    ''' Decrypt goes through the same Security instance as Encrypt, so both directions use one
    ''' object for the whole run of the program.
    ''' </summary>
    Public Function Decrypt(ByVal psString As String) As String
        Return ayCoUtility.Decrypt(psString)
    End Function
End Module
