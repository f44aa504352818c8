' Reads and writes one category of an organisation's category tree, stored as an ObjectCategory
' row plus a CategoryMapping row that share the same CategoryID. Callers fill the public
' properties and then call CreateObjectCategory, UpdateObjectCategory or DeleteObjectCategory.
' Each of these clears VErr, opens a transaction, runs duplicate or reference checks and issues
' SQL built from the properties; on any exception it rolls back and maps the exception message to
' an error number in VErr. GetObjectCategory returns a filtered, sorted DataTable of joined rows,
' and GetObjectCategoryByID builds a new populated instance through Initialise_ObjectCategory.
' Update and delete act on the row whose id is in CategoryID, so that property must be set first,
' for example by loading through GetObjectCategoryByID.
Option Strict Off
Option Explicit On
Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions
Imports CoUtility.CommonUtility
Imports CoUtility.Constants
Imports CoUtility.Enumerations
Imports CoServer.ModVariables

''' <summary>
''' One category in an organisation's tree, with its single CategoryMapping row. Create, update and
''' delete each run in one transaction. Their failures are not thrown to the caller; they are
''' reported through VErr.
''' </summary>
Public Class ObjectCategory
    Implements System.IDisposable

    ''' <summary>
    ''' Backing fields for the ObjectCategory row; CategoryID is also the key used for the
    ''' CategoryMapping row on insert, update and delete.
    ''' </summary>
    Private _miCategoryID As Integer
    Private _miCreatedOfficeId As Integer
    Private _msCategoryName As String
    Private _msCategoryShortName As String
    Private _msDescription As String
    Private _miParentID As Integer
    Private _miCategoryLevel As Integer
    Private _msOfficeCategoryHierarchy As String
    Private _miOrgID As Integer

    ''' <summary>
    ''' Backing fields for the CategoryMapping row; a DepartmentID of 0 is written to the database
    ''' as NULL, and a NULL DeptId is read back as 0.
    ''' </summary>
    Private _mbtClassID As Byte
    Private _mbtSubClassID As Byte
    Private _mbtTypeID As Byte
    Private _mbtSubTypeID As Byte
    Private _miObjectID As Integer
    Private _miDeptID As Integer
    Private _mbtSeverity As Byte
    Private _mbtNature As Byte
    Private _miFormId As Integer

    ''' <summary>
    ''' Written only as given: create sends both dates, update sends only ModifiedOn, so CreatedOn
    ''' never changes after insert.
    ''' </summary>
    Private _mdtCreatedOn As Date
    Private _mdtModifiedOn As Date

    ''' <summary>
    ''' Cleared at the start of create, update and delete and assigned only in their failure paths,
    ''' so it is Nothing after a call that succeeds.
    ''' </summary>
    Public VErr As VError

    Public Property CategoryID() As Integer
        Get
            CategoryID = _miCategoryID
        End Get
        Set(ByVal Value As Integer)
            _miCategoryID = Value
        End Set
    End Property

    Public Property CreatedOfficeId() As Integer
        Get
            CreatedOfficeId = _miCreatedOfficeId
        End Get
        Set(ByVal Value As Integer)
            _miCreatedOfficeId = Value
        End Set
    End Property

    Public Property CategoryName() As String
        Get
            CategoryName = _msCategoryName
        End Get
        Set(ByVal Value As String)
            _msCategoryName = Value
        End Set
    End Property

    Public Property CategoryShortName() As String
        Get
            CategoryShortName = _msCategoryShortName
        End Get
        Set(ByVal Value As String)
            _msCategoryShortName = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = _msDescription
        End Get
        Set(ByVal Value As String)
            _msDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Protected and filled only when a row is loaded; neither create nor update writes this
    ''' column.
    ''' </summary>
    Protected Property OfficeCategoryHierarchy() As String
        Get
            OfficeCategoryHierarchy = _msOfficeCategoryHierarchy
        End Get
        Set(ByVal value As String)
            _msOfficeCategoryHierarchy = value
        End Set
    End Property

    Public Property ParentID() As Integer
        Get
            ParentID = _miParentID
        End Get
        Set(ByVal Value As Integer)
            _miParentID = Value
        End Set
    End Property

    Public Property OrgID() As Integer
        Get
            OrgID = _miOrgID
        End Get
        Set(ByVal Value As Integer)
            _miOrgID = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only to callers; the level is computed by the database from ParentID on create and
    ''' update, and the field is set only by Initialise_ObjectCategory when a row is loaded.
    ''' </summary>
    Public ReadOnly Property CategoryLevel() As Integer
        Get
            CategoryLevel = _miCategoryLevel
        End Get
    End Property

    Public Property ClassID() As Byte
        Get
            ClassID = _mbtClassID
        End Get
        Set(ByVal Value As Byte)
            _mbtClassID = Value
        End Set
    End Property
    Public Property SubClassID() As Byte
        Get
            SubClassID = _mbtSubClassID
        End Get
        Set(ByVal Value As Byte)
            _mbtSubClassID = Value
        End Set
    End Property
    Public Property TypeID() As Byte
        Get
            TypeID = _mbtTypeID
        End Get
        Set(ByVal Value As Byte)
            _mbtTypeID = Value
        End Set
    End Property
    Public Property SubTypeID() As Byte
        Get
            SubTypeID = _mbtSubTypeID
        End Get
        Set(ByVal Value As Byte)
            _mbtSubTypeID = Value
        End Set
    End Property
    Public Property ObjectID() As Integer
        Get
            ObjectID = _miObjectID
        End Get
        Set(ByVal Value As Integer)
            _miObjectID = Value
        End Set
    End Property
    Public Property DepartmentID() As Integer
        Get
            DepartmentID = _miDeptID
        End Get
        Set(ByVal Value As Integer)
            _miDeptID = Value
        End Set
    End Property
    Public Property Severity() As Byte
        Get
            Severity = _mbtSeverity
        End Get
        Set(ByVal Value As Byte)
            _mbtSeverity = Value
        End Set
    End Property
    Public Property Nature() As Byte
        Get
            Nature = _mbtNature
        End Get
        Set(ByVal Value As Byte)
            _mbtNature = Value
        End Set
    End Property
    Public Property FormID() As Integer
        Get
            FormID = _miFormId
        End Get
        Set(ByVal Value As Integer)
            _miFormId = Value
        End Set
    End Property


    Public Property CreatedOn() As Date
        Get
            CreatedOn = _mdtCreatedOn
        End Get
        Set(ByVal Value As Date)
            _mdtCreatedOn = Value
        End Set
    End Property

    Public Property ModifiedOn() As Date
        Get
            ModifiedOn = _mdtModifiedOn
        End Get
        Set(ByVal Value As Date)
            _mdtModifiedOn = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when any other category already has this name. When CategoryID is above 0 that
    ''' row is left out of the search, so an update does not collide with itself. A positive piOrgID
    ''' narrows the search to that org plus rows with a NULL org; create and update pass no org, so
    ''' their check spans every org.
    ''' </summary>
    Private Function DuplicateName(ByVal psCateGoryName As String, Optional ByVal piOrgID As Integer = -1) As Boolean
        'purpose : to check whether the name already exists in the combination 
        'of orgid and categoryString
        Dim lvalue As Object
        Dim lstr As String
        Try
            ' The IIf adds the self-exclusion only for a saved category, e.g. CategoryID 12
            ' appends "AND CategoryID <> 12"; a new object with id 0 searches every row.
            lstr = "SELECT CategoryID FROM objectcategory WHERE  CategoryName = " & GetQuote(psCateGoryName) & "" & IIf(CategoryID > 0, "AND CategoryID <> " & CategoryID & " ", "")
            If piOrgID > 0 Then
                lstr = lstr & " AND (OrgID IS NULL OR OrgID = " & piOrgID & ")"
            End If
            ' Any returned CategoryID means a clash; a Nothing result is read as no matching row.
            lvalue = GetValue(lstr, "DataSource")
            If Not lvalue Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Re-raises with the Err values the Catch filled in, so the caller's handler sees the
            ' original number and description.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Same check as DuplicateName, applied to CategoryShortName, with the same self-exclusion and
    ''' optional org narrowing.
    ''' </summary>
    Private Function DuplicateShortName(ByVal psCategoryShortName As String, Optional ByVal piOrgID As Integer = -1) As Boolean
        'purpose : to check whether the short name already exists in the combination 
        'of orgid and categoryString
        Dim lvalue As Object
        Dim lstr As String
        Try
            lstr = "SELECT CategoryID FROM objectcategory WHERE  CategoryShortname = " & GetQuote(psCategoryShortName) & "" & IIf(CategoryID > 0, "AND CategoryID <> " & CategoryID & " ", "")
            If piOrgID > 0 Then
                lstr = lstr & " AND (OrgID IS NULL OR OrgID = " & piOrgID & ")"
            End If
            lvalue = GetValue(lstr, "DataSource")
            If Not lvalue Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the category and its mapping row inside one transaction. Failures never reach the
    ''' caller as exceptions; they end in VErr, and the caller must test VErr for Nothing to know
    ''' the insert succeeded.
    ''' </summary>
    Public Sub CreateObjectCategory()
        Dim lbStartTrans As Boolean

        ' Constraint names compared with the exception message in the Catch; the two UK names are
        ' also the messages thrown by the duplicate checks below.
        Const CATEGORY_PARENT_ID_FK As String = "FK_ObjectCategory_ObjectCategory"
        Const CATEGORY_ORGID_FK As String = "FK_ObjectCategory_Organisation"
        Const CATEGORY_SHORTNAME_UK As String = "UK_ObjectCategoryShortName"
        Const CATEGORY_NAME_UK As String = "UK_ObjectCategoryName"
        Const CATEGORY_LOCATIONID_FK As String = "FK_ObjectCategory_Record$Location"
        Const CATEGORYMAP_DEPTID_FK As String = "FK_CategoryMapping_Department"

        Dim llErrNum As Long
        Dim lsCreateStr As String
        Dim lsSelstr As String
        Dim lsErrMsg As String
        Dim ldtData As DataSet
        Dim liTGTLevel As Integer
        VErr = Nothing
        Try
            lbStartTrans = BeginTransaction()
            ' The duplicate checks run inside the transaction, so a clash throws straight into the
            ' Catch and rolls back before any insert.
            If DuplicateName(CategoryName) Then
                Throw New Exception("UK_ObjectCategoryName")
            End If
            If DuplicateShortName(CategoryShortName) Then
                Throw New Exception("UK_ObjectCategoryShortName")
            End If
            ' DB2 computes the level with a separate query and inserts it as a literal; every
            ' other source embeds the GetCategoryLevel call, prefixed with DBUser, inside the
            ' INSERT itself.
            Select Case UCase(GetDataSourceType)
                Case "DB2"
                    ' SYSIBM.SYSDUMMY1 is DB2's one-row table, used so the scalar function can be
                    ' selected on its own.
                    lsSelstr = "SELECT GetCategoryLevel(" & ParentID & ") as CategoryLevel FROM SYSIBM.SYSDUMMY1"
                    ldtData = GetData(lsSelstr)
                    ' With no row returned, the new category is saved at level 0.
                    If ldtData.Tables(0).Rows.Count > 0 Then
                        liTGTLevel = ldtData.Tables(0).Rows(0).Item("CategoryLevel")
                    Else
                        liTGTLevel = 0
                    End If
                    lsCreateStr = "INSERT INTO ObjectCategory( CreatedOfficeId, CategoryName,CategoryShortName,Description,  ParentID,OrgID,CreatedOn,ModifiedOn,CategoryLevel) VALUES (" & _
                                GetQuote(CreatedOfficeId) & "," & _
                                GetQuote(CategoryName) & "," & _
                                GetQuote(CategoryShortName) & ", " & _
                                GetQuote(Description) & ", " & _
                                ParentID & "," & _
                                OrgID & "," & _
                                GetQuote(CreatedOn) & ", " & _
                                GetQuote(ModifiedOn) & ", " & liTGTLevel & ")"

                ' For example, with ParentID 5 and a DBUser prefix "dbo.", the last value becomes
                ' dbo.GetCategoryLevel(5).
                Case Else
                    lsCreateStr = "INSERT INTO ObjectCategory( CreatedOfficeId, CategoryName,CategoryShortName,Description,  ParentID,OrgID,CreatedOn,ModifiedOn,CategoryLevel) VALUES (" & _
                                GetQuote(CreatedOfficeId) & "," & _
                                GetQuote(CategoryName) & "," & _
                                GetQuote(CategoryShortName) & ", " & _
                                GetQuote(Description) & ", " & _
                                ParentID & "," & _
                                OrgID & "," & _
                                GetQuote(CreatedOn) & ", " & _
                                GetQuote(ModifiedOn) & ", " & DBUser & "GetCategoryLevel(" & ParentID & "))"
            End Select


            ' AddData's result becomes the new CategoryID, and it must be stored before
            ' InsertCategoryMapping, which writes Me.CategoryID into the mapping row.
            CategoryID = AddData(lsCreateStr, "ObjectCategory")
            InsertCategoryMapping()

            ' Reached only when both inserts succeed; the same flag from BeginTransaction is
            ' passed back here and to the rollback.
            CommitTransaction(lbStartTrans)
            Exit Sub
        Catch lException As Exception
            ErrorLog(System.DateTime.Today, "Object Category", "ObjectCategory", "CreateObjectCategory", lException.Message)
            ' Undoes the category insert as well when the mapping insert fails, so no category is
            ' left without its mapping row.
            RollBackTransaction(lbStartTrans)

            VErr = New VError
            ' Matching is exact on the whole message, so a message that only contains a constraint
            ' name among other text falls to the general error.
            Select Case lException.Message
                Case CATEGORY_PARENT_ID_FK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORY_PARENT_ID_FK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case CATEGORY_ORGID_FK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORY_ORGID_FK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case CATEGORY_SHORTNAME_UK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORY_SHORTNAME_UK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case CATEGORY_NAME_UK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORY_NAME_UK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case CATEGORYMAP_DEPTID_FK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORYMAP_DEPTID_FK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case CATEGORY_LOCATIONID_FK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORY_LOCATIONID_FK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case Else
                    'Default
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.eSysGeneralerror
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
            End Select

            VErr.SetErrorMsg(llErrNum, lsErrMsg)
            Exit Sub
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Writes the mapping row for the current CategoryID; it is called only from
    ''' CreateObjectCategory, inside that method's transaction, and it re-raises so that method's
    ''' Catch does the rollback and the VErr mapping.
    ''' </summary>
    Private Sub InsertCategoryMapping()
        Try
            Dim lsCreateStr As String
            ' ClsId, TypeId, SubTypeId and ObjectId go in as bare numbers, SubClsId through
            ' GetQuote, and a DepartmentID of 0 becomes the SQL word NULL.
            lsCreateStr = "INSERT INTO CategoryMapping(ClsId, SubClsId,TypeId,SubTypeId,ObjectId,CategoryId,  DeptId,Severity,Nature,FormId) VALUES (" & _
                            Me.ClassID & "  , " & _
                            GetQuote(Me.SubClassID) & ", " & _
                            Me.TypeID & ", " & _
                            Me.SubTypeID & "," & _
                            Me.ObjectID & ", " & _
                            Me.CategoryID & "," & _
                            IIf(Me.DepartmentID = 0, "NULL", Me.DepartmentID) & ","
            ' Severity, Nature and FormId are passed through GetQuote before the statement is
            ' closed.
            lsCreateStr = lsCreateStr & GetQuote(Me.Severity) & ", " & GetQuote(Me.Nature) & ", " & GetQuote(Me.FormID) & ")"

            AddData(lsCreateStr, "CategoryMapping")
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns the joined category and mapping rows visible to an org: rows with a NULL org are
    ''' always included. A zero class or type argument, or an empty string argument, adds no filter.
    ''' The string arguments take comma-separated lists used with IN. Example: plOrgID 5, pbtClsId 2
    ''' and psParentID "3,4" give WHERE(ObjCat.OrgID IS NULL OR ObjCat.OrgID = 5) AND CatMap.ClsId =
    ''' (2) AND ObjCat.ParentID IN (3,4) Order by ObjCat.CategoryName Asc.
    ''' </summary>
    Public Function GetObjectCategory(ByVal plOrgID As Long, Optional ByVal psCategoryID As String = "",
                                Optional ByVal psCategoryName As String = "",
                                Optional ByVal psCategoryShortName As String = "",
                                Optional ByVal psParentID As String = "",
                                Optional ByVal psSortOn As String = "ObjCat.CategoryName",
                                Optional ByVal pbSortOrder As Boolean = True,
                                Optional ByVal pbtClsId As Byte = 0,
                                Optional ByVal pbtSubClsId As Byte = 0,
                                Optional ByVal pbtTypeId As Byte = 0,
                                Optional ByVal pbtSubTypeId As Byte = 0,
                                Optional ByVal psObjectIds As String = "",
                                Optional ByVal psCategoryLevel As String = "") _
                                As DataTable
        Dim lstr As String
        Try
            ' The INNER JOIN drops categories that have no mapping row, and the LEFT JOIN to the
            ' parent gives a NULL ParentCategoryName for a top-level category.
            lstr = "SELECT ObjCat.CategoryID,ObjCat.CategoryName, ObjCat.CategoryShortName, " & _
                                "ObjCat.Description,ObjCat.ParentID,ObjCat.OrgID, " & _
                                "CatMap.ClsId,CatMap.SubClsId,CatMap.TypeId,CatMap.SubTypeId, " & _
                                "CatMap.ObjectId,CatMap.DeptId,CatMap.Severity,CatMap.Nature, " & _
                                "CatMap.FormId,PobjCat.CategoryName as ParentCategoryName,  " & _
                                "ObjCat.CreatedOn, ObjCat.ModifiedOn, ObjCat.CreatedOfficeId,ObjCat.CategoryLevel, ObjCat.OfficeCategoryHierarchy " & _
                                "FROM ObjectCategory ObjCat INNER JOIN CategoryMapping CatMap ON CatMap.CategoryId = ObjCat.CategoryID " & _
                                "LEFT OUTER JOIN ObjectCategory PObjCat ON PObjCat.CategoryID = ObjCat.ParentID " & _
                                "WHERE(ObjCat.OrgID IS NULL OR ObjCat.OrgID = " & plOrgID & ")"
            ' The byte filters use 0 to mean "any", so class, subclass, type or subtype 0 itself
            ' cannot be selected.
            If pbtClsId <> 0 Then
                lstr = lstr & " AND  CatMap.ClsId =  (" & pbtClsId & ")"
            End If
            If pbtSubClsId <> 0 Then
                lstr = lstr & " AND  CatMap.SubClsId =  (" & pbtSubClsId & ")"
            End If
            If pbtTypeId <> 0 Then
                lstr = lstr & " AND  CatMap.TypeId =  (" & pbtTypeId & ")"
            End If
            If pbtSubTypeId <> 0 Then
                lstr = lstr & " AND  CatMap.SubTypeId =  (" & pbtSubTypeId & ")"
            End If
            ' Numeric lists pass through SafeIdList, which throws on anything other than digits,
            ' commas, spaces and minus signs; the Catch below re-raises that error to the caller.
            If psCategoryID <> "" Then
                lstr = lstr & " AND  ObjCat.CategoryID IN (" & SafeIdList(psCategoryID) & ")"
            End If
            ' Name lists go through GetQuoteForIn rather than SafeIdList, because they are text
            ' values.
            If psCategoryName <> "" Then
                lstr = lstr & " AND  ObjCat.CategoryName IN (" & GetQuoteForIn(psCategoryName) & ")"
            End If
            If psCategoryShortName <> "" Then
                lstr = lstr & " AND  ObjCat.CategoryShortName IN (" & GetQuoteForIn(psCategoryShortName) & ")"
            End If
            If psParentID <> "" Then
                lstr = lstr & " AND  ObjCat.ParentID IN (" & SafeIdList(psParentID) & ")"
            End If
            If psObjectIds <> "" Then
                lstr = lstr & " AND  CatMap.ObjectId IN (" & SafeIdList(psObjectIds) & ") "
            End If
            If psCategoryLevel <> "" Then
                lstr = lstr & " AND  ObjCat.CategoryLevel IN (" & SafeIdList(psCategoryLevel) & ") "
            End If
            ' The sort text is checked by SafeSortExpression and inserted as given, so it must
            ' name columns by their aliases, such as ObjCat.CategoryName.
            lstr = lstr & " Order by " & SafeSortExpression(psSortOn) & "  "
            ' pbSortOrder True sorts ascending and False descending; the direction applies to the
            ' last sort column only.
            lstr = lstr & IIf(pbSortOrder = True, "Asc", "DESC")
            ' Returns the first table of the result, which has no rows when nothing matches.
            Return GetData(lstr).Tables(0)
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Guards list text that is placed directly inside IN (...): "1, 2,-3" passes unchanged, while
    ''' "1;2" or "1) OR (1" throws ArgumentException. A Nothing list is tested as empty and returned
    ''' as Nothing.
    ''' </summary>
    Private Function SafeIdList(ByVal psList As String) As String
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(psList, ""), "^[0-9,\s\-]*$") Then
            Throw New ArgumentException("Invalid id list.")
        End If
        Return psList
    End Function

    ''' <summary>
    ''' Lets through only letters, digits, underscore, dot, comma and whitespace, so
    ''' "ObjCat.CategoryName, ObjCat.CategoryID" passes, while quotes, parentheses or semicolons
    ''' throw ArgumentException.
    ''' </summary>
    Private Function SafeSortExpression(ByVal psSortOn As String) As String
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(psSortOn, ""), "^[A-Za-z0-9_.,\s]*$") Then
            Throw New ArgumentException("Invalid sort expression.")
        End If
        Return psSortOn
    End Function

    ''' <summary>
    ''' Has no declared return type, so under Option Strict Off it returns Object: a new
    ''' ObjectCategory filled from the row, or Nothing when no row joins. The current instance is
    ''' left unchanged.
    ''' </summary>
    Public Function GetObjectCategoryByID(ByVal plCategoryID As Long)
        Dim lstr As String
        Dim ldt As DataTable
        Dim lobjobjectCategory As ObjectCategory
        Try
            lstr = "SELECT ObjCat.CategoryID,ObjCat.CategoryName,ObjCat.CategoryShortName, ObjCat.Description,ObjCat.ParentID,ObjCat.OrgID," & _
                    "CatMap.ClsId,CatMap.SubClsId,CatMap.TypeId,CatMap.SubTypeId, CatMap.ObjectId,CatMap.DeptId,CatMap.Severity,CatMap.Nature,CatMap.FormId, " & _
                    "ObjCat.CreatedOn, ObjCat.ModifiedOn,ObjCat.CreatedOfficeId,ObjCat.CategoryLevel, ObjCat.OfficeCategoryHierarchy " & _
                    "FROM ObjectCategory ObjCat INNER JOIN CategoryMapping CatMap ON CatMap.CategoryId = ObjCat.CategoryID " & _
                    "WHERE(ObjCat.CategoryID = " & plCategoryID & ")"
            ' Because of the INNER JOIN, a category id that exists without a mapping row also
            ' returns Nothing.
            ldt = GetData(lstr).Tables(0)
            If ldt.Rows.Count <> 0 Then
                lobjobjectCategory = New ObjectCategory
                Initialise_ObjectCategory(lobjobjectCategory, ldt)
            End If
            ' lobjobjectCategory stays Nothing when the table is empty.
            Return lobjobjectCategory
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Rewrites both rows for the current CategoryID in one transaction, with the same error
    ''' mapping into VErr as create. CreatedOn and CreatedOfficeId are not touched, and zero rows
    ''' are changed if CategoryID matches nothing.
    ''' </summary>
    Public Sub UpdateObjectCategory()
        Dim lbStartTrans As Boolean

        Const CATEGORY_PARENT_ID_FK As String = "FK_ObjectCategory_ObjectCategory"
        Const CATEGORY_ORGID_FK As String = "FK_ObjectCategory_Organisation"
        Const CATEGORY_SHORTNAME_UK As String = "UK_ObjectCategoryShortName"
        Const CATEGORY_NAME_UK As String = "UK_ObjectCategoryName"
        Const CATEGORY_LOCATIONID_FK As String = "FK_ObjectCategory_Record$Location"
        Const CATEGORYMAP_DEPTID_FK As String = "FK_CategoryMapping_Department"
        Dim llErrNum As Long
        Dim lsUpdatestr As String
        Dim lsErrMsg As String
        Dim liTGTLevel As Integer
        VErr = Nothing
        Try
            lbStartTrans = BeginTransaction()
            ' Since CategoryID is set here, the duplicate checks skip this category's own row, so
            ' saving an unchanged name does not report a clash.
            If DuplicateName(CategoryName) Then
                Throw New Exception("UK_ObjectCategoryName")
            End If
            If DuplicateShortName(CategoryShortName) Then
                Throw New Exception("UK_ObjectCategoryShortName")
            End If
            ' Oracle selects the level from its one-row table dual and writes it as a literal;
            ' every other source, DB2 included here, embeds the DBUser-prefixed function call in
            ' the UPDATE.
            Select Case UCase(GetDataSourceType)
                Case "ORACLE"
                    ' The level is recomputed from the possibly changed ParentID, so moving a
                    ' category under a new parent updates its level.
                    liTGTLevel = GetValue("select GetCategoryLevel(" & ParentID & ") from dual")
                    lsUpdatestr = "UPDATE ObjectCategory SET CategoryName = " & GetQuote(CategoryName) & _
                                    " , CategoryShortName = " & GetQuote(CategoryShortName) & _
                                    " , Description= " & GetQuote(Description) & _
                                    ", ParentID =  " & ParentID & " ,OrgID= " & OrgID & ",  ModifiedOn = " & GetQuote(ModifiedOn) & _
                                    ", CategoryLevel =" & liTGTLevel & " WHERE CategoryID = " & CategoryID & " "
                Case Else
                    lsUpdatestr = "UPDATE ObjectCategory SET CategoryName = " & GetQuote(CategoryName) & _
                                    " , CategoryShortName = " & GetQuote(CategoryShortName) & _
                                    " , Description= " & GetQuote(Description) & _
                                    ", ParentID =  " & ParentID & " ,OrgID= " & OrgID & ",  ModifiedOn = " & GetQuote(ModifiedOn) & _
                                    ", CategoryLevel =" & DBUser & "GetCategoryLevel(" & ParentID & ")  WHERE CategoryID = " & CategoryID & " "
            End Select
            ' The category row is updated before the mapping row; a failure in either rolls back
            ' both.
            UpdateData(lsUpdatestr)
            ' Every mapping column is overwritten, and a DepartmentID of 0 writes DeptId as NULL,
            ' the same rule as on insert.
            lsUpdatestr = "UPDATE CategoryMapping SET  ClsId = " & Me.ClassID & ", SubClsId = " & Me.SubClassID & _
                            " , TypeId = " & Me.TypeID & ",  SubTypeId = " & Me.SubTypeID & " , ObjectId = " & Me.ObjectID & " , DeptId = " & IIf(Me.DepartmentID = 0, "NULL", Me.DepartmentID) & " , Severity = " & Me.Severity & ", Nature = " & GetQuote(Me.Nature) & " , FormID = " & Me.FormID _
                            & " WHERE CategoryId = " & Me.CategoryID & ""
            UpdateData(lsUpdatestr)
            CommitTransaction(lbStartTrans)
            Exit Sub
        Catch lException As Exception
            ErrorLog(System.DateTime.Today, "Object Category", "ObjectCategory", "CreateObjectCategory", lException.Message)
            ' The message is matched exactly against the constraint names, as in create, to pick
            ' the error number placed in VErr.
            RollBackTransaction(lbStartTrans)
            VErr = New VError
            Select Case lException.Message

                Case CATEGORY_PARENT_ID_FK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORY_PARENT_ID_FK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case CATEGORY_ORGID_FK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORY_ORGID_FK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case CATEGORY_SHORTNAME_UK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORY_SHORTNAME_UK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case CATEGORY_NAME_UK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORY_NAME_UK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case CATEGORYMAP_DEPTID_FK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORYMAP_DEPTID_FK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case CATEGORY_LOCATIONID_FK
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.CATEGORY_LOCATIONID_FK
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
                Case Else
                    'Default
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.eSysGeneralerror
                    lsErrMsg = ModVariables.GetErrorMessage(llErrNum)
            End Select

            VErr.SetErrorMsg(llErrNum, lsErrMsg)
            Exit Sub

        Finally


        End Try
    End Sub

    'Purpose : This function will delete the record from the ObjectCategory table
    '         only if the record is not been refered by child table.
    Public Sub DeleteObjectCategory()
        ' Deletes only a category with no children and no Record$Location rows that point to it.
        ' Each blocking case is raised with the constraint name as its description, which becomes
        ' the exception message that the Catch matches to choose the error number.
        Dim lbStartTrans As Boolean

        Const FK_ERROR As String = "FK_ObjectCategory_ObjectCategory"
        Const FK_RECORD_LOCATION As String = "FK_Record$Location_ObjectCategory"
        Dim llErrNum As Long
        Dim lsErrorString As String
        Dim lsDeleteStr As String
        Dim lsSelstr As String
        Dim lvalue As Object
        VErr = Nothing
        Try
            lbStartTrans = BeginTransaction()

            ' Any child category whose ParentID is this id blocks the delete.
            lsSelstr = "SELECT CategoryID FROM ObjectCategory WHERE ParentID  = " & CategoryID & ""
            lvalue = GetValue(lsSelstr)
            ' A returned id above zero counts as a child; Err.Raise with FK_ERROR as the
            ' description makes that the exception message.
            If lvalue > 0 Then
                Err.Raise(27, , FK_ERROR)
            End If
            ' Record$Location rows store the category id in LocationType; any such row blocks the
            ' delete with FK_RECORD_LOCATION.
            lsSelstr = "SELECT LocationId FROM Record$Location WHERE  LocationType = " & Me.CategoryID & " "

            lvalue = GetValue(lsSelstr)
            If lvalue > 0 Then
                Err.Raise(38, , FK_RECORD_LOCATION)
            End If

            ' The mapping row is deleted before the category row, so the category is no longer
            ' referenced when it is removed.
            lsDeleteStr = "DELETE FROM CategoryMapping WHERE CategoryId = " & Me.CategoryID & " "

            ' Both deletes are joined with a semicolon into one batch sent through a single
            ' DeleteData call.
            lsDeleteStr = lsDeleteStr & ";DELETE FROM ObjectCategory WHERE CategoryID = " & CategoryID & " "
            DeleteData(lsDeleteStr)

            CommitTransaction(lbStartTrans)
            Exit Sub

        Catch lException As Exception
            ' Unlike create and update, this path writes no ErrorLog entry before rolling back.
            RollBackTransaction(lbStartTrans)
            VErr = New VError
            ' Only the two check messages get their own error numbers; any other failure,
            ' including a database error, becomes the general error.
            Select Case lException.Message
                Case FK_ERROR
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.ERRFK_OBJECTCATEGORY_OBJECTCATEGORY
                    lsErrorString = ModVariables.GetErrorMessage(llErrNum)
                Case FK_RECORD_LOCATION
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.ERRFK_OBJECTCATEGORY_RECORD_LOCATION
                    lsErrorString = ModVariables.GetErrorMessage(llErrNum)
                Case Else
                    'Default
                    llErrNum = clsSystemErrorMessage.enuErrorNumber.eSysGeneralerror
                    lsErrorString = ModVariables.GetErrorMessage(llErrNum)
            End Select
            VErr.SetErrorMsg(llErrNum, lsErrorString)
            Exit Sub

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Copies the first row of a GetObjectCategoryByID result into the given instance, so the table
    ''' must have at least one row. Values are converted implicitly under Option Strict Off. A
    ''' DBNull in any column other than DeptId cannot convert and is re-raised to the caller.
    ''' </summary>
    Private Sub Initialise_ObjectCategory(ByRef pyObjectCategory As ObjectCategory, ByVal pdtObjectCategory As DataTable)
        Try
            With pyObjectCategory
                .CategoryName = pdtObjectCategory.Rows(0).Item("CategoryName")
                .CategoryShortName = pdtObjectCategory.Rows(0).Item("CategoryShortName")
                .Description = pdtObjectCategory.Rows(0).Item("Description")
                .OfficeCategoryHierarchy = pdtObjectCategory.Rows(0).Item("OfficeCategoryHierarchy")
                .CreatedOn = pdtObjectCategory.Rows(0).Item("CreatedOn")
                .ModifiedOn = pdtObjectCategory.Rows(0).Item("ModifiedOn")
                ' Sets the private field directly because CategoryLevel is read-only; this is
                ' allowed because the target is the same class.
                ._miCategoryLevel = pdtObjectCategory.Rows(0).Item("CategoryLevel")
                .CreatedOfficeId = pdtObjectCategory.Rows(0).Item("CreatedOfficeId")
                .ParentID = pdtObjectCategory.Rows(0).Item("ParentID")
                .OrgID = pdtObjectCategory.Rows(0).Item("OrgID")
                .CategoryID = pdtObjectCategory.Rows(0).Item("CategoryID")
                .ClassID = pdtObjectCategory.Rows(0).Item("ClsId")
                .SubClassID = pdtObjectCategory.Rows(0).Item("SubClsId")
                .TypeID = pdtObjectCategory.Rows(0).Item("TypeId")
                .SubTypeID = pdtObjectCategory.Rows(0).Item("SubTypeId")
                .ObjectID = pdtObjectCategory.Rows(0).Item("ObjectId")
                ' A NULL DeptId becomes 0, which the insert and update methods turn back into
                ' NULL.
                .DepartmentID = IIf(IsDBNull(pdtObjectCategory.Rows(0).Item("DeptId")), 0, pdtObjectCategory.Rows(0).Item("DeptId"))
                .Severity = pdtObjectCategory.Rows(0).Item("Severity")
                .Nature = pdtObjectCategory.Rows(0).Item("Nature")
                .FormID = pdtObjectCategory.Rows(0).Item("FormId")
            End With
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Only suppresses finalization; the class holds no resources of its own to release.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
End Class
