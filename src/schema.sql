-- CoServer's database on PostgreSQL, standing in for SQL Server: the tables and views that the
-- library's SQL reads and writes, and the SQL Server functions that it calls. Text is citext, so
-- that names compare and LIKE matches without regard to case, as under SQL Server's collation.
CREATE EXTENSION IF NOT EXISTS citext;
CREATE SCHEMA IF NOT EXISTS dbo;

CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
-- Position of the first match of a '%text%' pattern, 0 when there is none.
CREATE FUNCTION patindex(text, text) RETURNS integer
    LANGUAGE sql IMMUTABLE AS 'SELECT strpos(lower($2), lower(trim(both ''%'' from $1)))';
CREATE FUNCTION space(integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT repeat('' '', $1)';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
-- The values of a column in the rows that match, as a comma list; NULL and empty values are left out.
CREATE FUNCTION GetList(pColumn text, pTable text, pWhere text) RETURNS TABLE (List text)
    LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format('SELECT coalesce(string_agg(nullif(%s::text, ''''), '',''), '''') FROM %s WHERE %s',
        pColumn, pTable, pWhere);
END $$;

CREATE TABLE Organisation (
    OrgId serial CONSTRAINT "PK_Organisation" PRIMARY KEY,
    OrgClsId smallint, OrgSubClsId smallint, OrgTypeId smallint, OrgSubTypeId smallint,
    IdCrDt timestamp, LastAccessed timestamp, LastModified timestamp,
    OrgNm citext, OrgShortNm citext, Address citext, City citext, State citext, Cntry citext, Zip citext,
    Email citext, Phone citext, Fax citext, Mobile citext, TimeZone citext, Description citext,
    Picture citext, Logo citext, LoginNm citext, Password citext,
    CreatedOn timestamp, ModifiedOn timestamp, Status smallint, PTI citext,
    IsAutoChallanRequired smallint, ULBCode citext, AuthorityID citext, ULBCategory integer,
    District integer, Ograde citext, ParentId integer, AutoDCRCode citext
);

CREATE TABLE Person (
    PersonId serial PRIMARY KEY,
    Name citext, ShortName citext, LoginNm citext, Password citext,
    SubClsId smallint DEFAULT 0, RoleID integer DEFAULT 0
);

-- The login names of organisations (class 4) and persons (class 5), kept current from both tables.
CREATE VIEW OrgPerson__Info AS
    SELECT OrgClsId AS ClsId, OrgId AS Id, OrgSubClsId AS SubClsId, 0 AS RoleID, LoginNm FROM Organisation
    UNION ALL
    SELECT 5, PersonId, SubClsId, RoleID, LoginNm FROM Person;

CREATE TABLE UserSessionInfo (
    ID serial PRIMARY KEY,
    SessionId citext, UserId integer, UserClassId integer, UserSubClassId integer, OfficeId integer,
    OrgId integer, PostId integer, DesignationId integer, OrgShortName citext,
    LoginTime timestamp, LogoutTime timestamp
);

-- Records: a Vidya row, its Vidya$Record row and the record's flows. Masters key on RecId.
CREATE TABLE Vidya (
    VidId serial PRIMARY KEY,
    VidClsId smallint, VidSubClsId smallint, VidTypId smallint, VidSubTypId smallint, IdCrDt timestamp
);
CREATE TABLE Vidya$Record (RecId integer PRIMARY KEY REFERENCES Vidya);
CREATE TABLE Record_Flow (
    FlowId serial PRIMARY KEY,
    RecId integer REFERENCES Vidya$Record,
    InwardNo citext, OutwardNo citext, InwardDate timestamp, OutwardDate timestamp,
    FlowOrder integer, OriginatorState integer, ResponderState integer, PrevFlowId integer
);
-- Where an item stands (clsLocation): its parent, under the flag of its kind.
CREATE TABLE Location (
    ID integer, ParentFlag smallint, ParentID integer,
    PRIMARY KEY (ID, ParentFlag)
);

-- Locations. A parent of 0 stands for none: the foreign key is on its generated NULLIF.
CREATE TABLE Record$LocationMapping (
    ID serial PRIMARY KEY,
    CountryName citext, CountryID integer, StateName citext, StateID integer,
    DistrictName citext, DistrictID integer, CityName citext, CityID integer,
    TalukaName citext, TalukaID integer, BlockName citext, BlockID integer,
    VillageName citext, VillageID integer, PostOfficeName citext, PostOfficeID integer,
    PanchayatName citext, PanchayatID integer, ISDCode citext, STDCode citext, PinCode citext
);
CREATE TABLE Record$Location (
    LocationID serial PRIMARY KEY,
    CreatedOfficeId integer, LocationShortName citext, LocationName citext,
    LocationType integer, GroupType smallint,
    LocMapID integer CONSTRAINT "FK_Record$Location_Record$LocationMapping" REFERENCES Record$LocationMapping,
    ParentLocationID integer,
    ParentLocationRef integer GENERATED ALWAYS AS (NULLIF(ParentLocationID, 0)) STORED
        CONSTRAINT "FK_Record$Location_Record$Location" REFERENCES Record$Location,
    FormationDate timestamp, FormationOrderRef citext, FormationOrderDate timestamp,
    ContactClsID smallint, ContactID integer, CityClass smallint, Area numeric, AreaUnit integer,
    Population double precision, Address citext, City citext, State citext, StdCode citext, PhoneNo citext,
    OrgID integer CONSTRAINT "FK_Record$Location_Organisation" REFERENCES Organisation,
    Status smallint, isExternal smallint, CreatedOn timestamp, ModifiedOn timestamp,
    Jurisdiction citext, OfficeCode citext, RateCard integer, DDOCode citext, BCOCode citext,
    LOCNumber citext, LocatedAt integer, ParentLocationId2 integer, DesignationID integer
);
CREATE TABLE Record$LocationOPT (
    PKID serial PRIMARY KEY,
    ID integer REFERENCES Record$Location ON DELETE CASCADE, ParentID integer, OptLevel integer
);
CREATE TABLE Record$LocationHist (
    ID serial PRIMARY KEY,
    LocationID integer REFERENCES Record$Location,
    LocationName citext, LocMapID integer, ParentLocationID integer,
    FormationDate timestamp, FormationOrderRef citext, FormationOrderDate timestamp,
    CityClass smallint, Address citext, StdCode citext, PhoneNo citext,
    Reason smallint, Remarks citext, Status smallint, OfficeCode citext
);
CREATE TABLE LocationMapping (LocMapId integer, CategoryId integer);
CREATE TABLE OfficeConstituencyMapping (
    ID serial PRIMARY KEY,
    OfficeID integer, ConstituencyID integer, ConstituencyType integer
);

-- Budget types, budget records, constituency types and members.
CREATE TABLE Record$Budget_BudgetTypes (
    BudgetHeadID serial PRIMARY KEY,
    CreatedOfficeId integer,
    CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeId, 0)) STORED
        CONSTRAINT "FK_Record$Budget_BudgetTypes_Record$Location" REFERENCES Record$Location,
    BudgetHeadNumber citext, BudgetHeadName citext, ParentHeadID integer,
    ParentHeadRef integer GENERATED ALWAYS AS (NULLIF(ParentHeadID, 0)) STORED
        CONSTRAINT "FK_Record$Budget_BudgetTypes_Record$Budget_BudgetTypes" REFERENCES Record$Budget_BudgetTypes,
    BudgetType smallint, Remarks citext,
    OrgID integer CONSTRAINT "FK_Record$Constituency_Types_Organisation" REFERENCES Organisation,
    CreatedOn timestamp, ModifiedOn timestamp
);
CREATE TABLE Record$Budget (BudgetID integer PRIMARY KEY REFERENCES Vidya$Record);
CREATE TABLE Record$Constituency_Types (
    ConstituencyTypeID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeId integer,
    CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeId, 0)) STORED
        CONSTRAINT "FK_Record$Constituency_Types_Record$Location" REFERENCES Record$Location,
    ConstituencyNo smallint, ConstituencyName citext, District citext, ConstituencyType smallint,
    OrgID integer CONSTRAINT "FK_Record$Constituency_Types_Organisation" REFERENCES Organisation,
    CreatedOn timestamp, ModifiedOn timestamp
);
CREATE TABLE Record$Constituency_Member (
    MemberID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeId integer,
    CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeId, 0)) STORED
        CONSTRAINT "FK_Record$Constituency_Member_Record$Location" REFERENCES Record$Location,
    ConstituencyTypeID integer
        CONSTRAINT "FK_Record$Constituency_Member_Record$Constituency_Types" REFERENCES Record$Constituency_Types,
    MemberName citext, MemberCode citext, AppointmentDate timestamp, EndDate timestamp,
    OrgID integer CONSTRAINT "FK_Record$Constituency_Types_Organisation" REFERENCES Organisation,
    CreatedOn timestamp, ModifiedOn timestamp
);

-- Departments, deputations, roles with their consoles, object categories.
-- A parent or office of 0 stands for none: the foreign key is on its generated NULLIF.
CREATE TABLE Department (
    DeptID serial PRIMARY KEY,
    CreatedOfficeID integer, DeptName citext, DeptShortName citext, DeptCode citext, DeptType smallint,
    DeptHead citext, DeptMinistry citext,
    ParentID integer,
    ParentRef integer GENERATED ALWAYS AS (NULLIF(ParentID, 0)) STORED
        CONSTRAINT "FK_Department_Department" REFERENCES Department,
    OrgID integer CONSTRAINT "FK_Department_Organisation" REFERENCES Organisation,
    CreatedByClsID smallint, CreatedByID integer, ModifiedByClsID smallint, ModifiedByID integer,
    CreatedOn timestamp, ModifiedOn timestamp, Status smallint, DeptHeadID integer
);
CREATE TABLE Deputation (
    DeputationID serial PRIMARY KEY,
    OfficeName citext, CreatedOfficeId integer,
    DeptID integer CONSTRAINT "FK_Deputation_Department" REFERENCES Department,
    OrgID integer CONSTRAINT "FK_Deputation_Organisation" REFERENCES Organisation,
    CreatedOn timestamp, ModifiedOn timestamp
);
ALTER TABLE Person
    ADD COLUMN DeptID integer CONSTRAINT "FK_Person_Department" REFERENCES Department,
    ADD COLUMN DeputationID integer CONSTRAINT "FK_Person_Deputation" REFERENCES Deputation;

CREATE TABLE Role (
    RoleID serial PRIMARY KEY,
    CreatedOfficeId integer,
    CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeId, 0)) STORED
        CONSTRAINT "FK_Role_Record$Location" REFERENCES Record$Location,
    RoleName citext CONSTRAINT "UK_RoleName" UNIQUE,
    ConsoleName citext, Remarks citext,
    OrgID integer CONSTRAINT "FK_Role_Organisation" REFERENCES Organisation,
    CreatedOn timestamp, ModifiedOn timestamp, DefaultPage citext
);
ALTER TABLE Person ADD COLUMN RoleRef integer GENERATED ALWAYS AS (NULLIF(RoleID, 0)) STORED
    CONSTRAINT "FK_Person_Role" REFERENCES Role;
-- The menu entries of a role; ParentId is the ConsoleId of the entry above, 0 at the top.
CREATE TABLE ConsoleGroups (
    ConsoleId serial PRIMARY KEY,
    RoleId integer CONSTRAINT "FK_ConsoleGroups_Role" REFERENCES Role,
    ItemName citext, ConsoleLevel citext, URL citext, DisplayName citext, ImagePath citext, ToolTip citext,
    ConsoleIndex integer, Privilege integer, ParentId integer
);

-- Categories form a tree; OfficeCategoryHierarchy is read but written by no SQL of the library.
CREATE TABLE ObjectCategory (
    CategoryID serial PRIMARY KEY,
    CreatedOfficeId integer,
    CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeId, 0)) STORED
        CONSTRAINT "FK_ObjectCategory_Record$Location" REFERENCES Record$Location,
    CategoryName citext CONSTRAINT "UK_ObjectCategoryName" UNIQUE,
    CategoryShortName citext CONSTRAINT "UK_ObjectCategoryShortName" UNIQUE,
    Description citext,
    ParentID integer,
    ParentRef integer GENERATED ALWAYS AS (NULLIF(ParentID, 0)) STORED
        CONSTRAINT "FK_ObjectCategory_ObjectCategory" REFERENCES ObjectCategory,
    OrgID integer CONSTRAINT "FK_ObjectCategory_Organisation" REFERENCES Organisation,
    CreatedOn timestamp, ModifiedOn timestamp, CategoryLevel integer, OfficeCategoryHierarchy citext DEFAULT ''
);
-- The one mapping row of each category.
CREATE TABLE CategoryMapping (
    CategoryId integer PRIMARY KEY,
    ClsId smallint, SubClsId smallint, TypeId smallint, SubTypeId smallint, ObjectId integer,
    DeptId integer CONSTRAINT "FK_CategoryMapping_Department" REFERENCES Department,
    Severity smallint, Nature smallint, FormId integer
);
-- The level of a new child of the category: one below its parent's, 1 at the top (parent 0).
CREATE FUNCTION dbo.GetCategoryLevel(integer) RETURNS integer
    LANGUAGE sql STABLE AS 'SELECT coalesce((SELECT CategoryLevel FROM ObjectCategory WHERE CategoryID = $1), 0) + 1';

-- Record masters: each master's key is its record's LeafID (Vidya$Record.RecId).
CREATE TABLE Record$Allowance (
    AllowanceID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer, Amount double precision, PayMode smallint, CityClass smallint, Remarks citext,
    ValidFromDate timestamp, ValidTillDate timestamp, CreatedByClsID smallint, CreatedByID integer,
    ModifiedByClsID smallint, ModifiedByID integer, CreatedOn timestamp, ModifiedOn timestamp,
    Flag smallint, OrgId integer
);
CREATE TABLE Record$Cadre (
    CadreID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer, CadreName citext, CadreShortName citext, CreatedByClsID smallint, CreatedByID integer,
    ModifiedByClsID smallint, ModifiedByID integer, CreatedOn timestamp, ModifiedOn timestamp, Status smallint, OrgId integer
);
CREATE TABLE Record$DepartmentExam (
    DeptExamID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer, DeptExamName citext, DesignationID integer, ExamType smallint, IsGazetted smallint,
    Subjects citext, FromDate timestamp, ToDate timestamp, CreatedByClsID smallint, CreatedByID integer,
    ModifiedByClsID smallint, ModifiedByID integer, CreatedOn timestamp, ModifiedOn timestamp, Status smallint, OrgId integer
);
-- A misc entry's parent of 0 stands for none: the foreign key is on its generated NULLIF.
CREATE TABLE Record$Misc (
    MiscID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeId integer, MiscCode citext, MiscName citext, Remarks citext, ParentID integer,
    ParentRef integer GENERATED ALWAYS AS (NULLIF(ParentID, 0)) STORED
        CONSTRAINT "FK_Record$Misc_Record$Misc" REFERENCES Record$Misc,
    Flag smallint, OrgID integer, CreatedOn timestamp, ModifiedOn timestamp
);
CREATE TABLE Record$GIS (
    GISID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer,
    EmpClassID integer CONSTRAINT "FK_Record$GIS_Record$Misc" REFERENCES Record$Misc,
    CompRate citext, PremiumRate citext, ValidFromDate timestamp, ValidTillDate timestamp, Remarks citext,
    CreatedByClsID smallint, CreatedByID integer, ModifiedByClsID smallint, ModifiedByID integer,
    CreatedOn timestamp, ModifiedOn timestamp, Status smallint, OrgId integer
);
CREATE TABLE Record$GPFSeries (
    GPFSeriesID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer, GPFSeriesName citext, LocationID integer, Remarks citext,
    CreatedByClsID smallint, CreatedByID integer, ModifiedByClsID smallint, ModifiedByID integer,
    CreatedOn timestamp, ModifiedOn timestamp, Status smallint, OrgId integer
);
CREATE TABLE Record$Holiday (
    HolidayID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer, HolidayDate timestamp, LocationCriteria smallint, LocationID integer, LocationName citext,
    HolidayType smallint, CityName citext, Description citext, CreatedByClsID smallint, CreatedByID integer,
    ModifiedByClsID smallint, ModifiedByID integer, CreatedOn timestamp, ModifiedOn timestamp, Status smallint, OrgId integer
);
CREATE TABLE Record$Leave (
    LeaveID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer, LeaveName citext, LeaveShortName citext, Entitlement integer, TribalArea smallint,
    Remarks citext, ApplicableFromDate timestamp, ApplicableToDate timestamp, CreatedByClsID smallint, CreatedByID integer,
    ModifiedByClsID smallint, ModifiedByID integer, CreatedOn timestamp, ModifiedOn timestamp, Status smallint,
    LeavesPerYear real, CreditLimit real, NoticePeriod real, NoOfTimesPerYear integer, MaxLeavesDuringService real,
    MaxLeavesInSingleStreach real, MaxLeavesWithoutMC real, LeaveCarryForward smallint, Encashable smallint, OrgId integer
);
CREATE TABLE Record$PayCommission (
    PayCommissionID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer, PayCommissionName citext, EffectiveDate timestamp, TillDate timestamp,
    CreatedByClsID smallint, CreatedByID integer, ModifiedByClsID smallint, ModifiedByID integer,
    CreatedOn timestamp, ModifiedOn timestamp, Status smallint, OrgId integer
);
CREATE TABLE Record$Scale (
    ScaleID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer,
    PayCommissionID integer CONSTRAINT "FK_Record$Scale_Record$PayCommission" REFERENCES Record$PayCommission,
    StartBasic citext, Increment1 citext, Basic1 citext, Increment2 citext, Basic2 citext, Increment3 citext,
    Basic3 citext, Increment4 citext, Basic4 citext, Increment5 citext, EndBasic citext,
    CreatedByClsID smallint, CreatedByID integer, ModifiedByClsID smallint, ModifiedByID integer,
    CreatedOn timestamp, ModifiedOn timestamp, Status smallint, OrgId integer
);
CREATE TABLE Record$Stream (
    StreamID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer, StreamName citext, ParentID integer, StreamType citext,
    CreatedByClsID smallint, CreatedByID integer, ModifiedByClsID smallint, ModifiedByID integer,
    CreatedOn timestamp, ModifiedOn timestamp, Status smallint, OrgId integer
);
CREATE TABLE Record$Qualification (
    QualificationID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer, QualificationType citext,
    StreamID integer CONSTRAINT "FK_Record$Qualification_Record$Stream" REFERENCES Record$Stream,
    CreatedByClsID smallint, CreatedByID integer, ModifiedByClsID smallint, ModifiedByID integer,
    CreatedOn timestamp, ModifiedOn timestamp, Status smallint, OrgId integer
);
CREATE TABLE Record$Religion (
    ReligionID integer PRIMARY KEY REFERENCES Vidya$Record,
    CreatedOfficeID integer, ReligionName citext, ShortName citext, ParentID integer, ApplicableDate timestamp,
    PercentOfReservation double precision, Flag smallint, OrgID integer, CreatedByClsID smallint, CreatedByID integer,
    ModifiedByClsID smallint, ModifiedByID integer, CreatedOn timestamp, ModifiedOn timestamp, Status smallint, Remark citext
);
CREATE TABLE Record$ReligionHist (
    ID serial PRIMARY KEY,
    ReligionID integer REFERENCES Record$Religion,
    ReligionName citext, ShortName citext, ParentID integer, ApplicableDate timestamp,
    PercentOfReservation double precision, Flag smallint, Status smallint
);
-- DeleteReligion looks for the religion or caste among persons and experts.
ALTER TABLE Person ADD COLUMN ReleigionId integer;
CREATE TABLE Person$Expert (ID serial PRIMARY KEY, CasteId integer);

-- SQL Server's DATEPART under its short names ('m', 'yy'...), as GetHoliday calls it.
CREATE FUNCTION dbo.getDATEPART(pPart text, pDate timestamp) RETURNS integer
    LANGUAGE sql IMMUTABLE AS $$
SELECT date_part(CASE lower(pPart) WHEN 'm' THEN 'month' WHEN 'yy' THEN 'year' ELSE pPart END, pDate)::integer
$$;
-- The number of days GetNextWorkingDay adds to its target: the holiday dates after pFrom up to pTo,
-- then those in each stretch that the count before added, until a stretch holds none.
CREATE FUNCTION dbo.getHoliday(pFrom timestamp, pTo timestamp) RETURNS integer
    LANGUAGE plpgsql STABLE AS $$
DECLARE
    lTotal integer := 0;
    lCount integer;
BEGIN
    LOOP
        SELECT count(DISTINCT HolidayDate::date) INTO lCount FROM Record$Holiday
        WHERE HolidayDate::date > pFrom::date AND HolidayDate::date <= pTo::date;
        EXIT WHEN lCount = 0;
        lTotal := lTotal + lCount;
        pFrom := pTo;
        pTo := pTo + lCount * interval '1 day';
    END LOOP;
    RETURN lTotal;
END $$;
-- The day itself when it is no holiday, else the first day after it that is none.
CREATE FUNCTION dbo.isWorkingDay(pDay timestamp) RETURNS timestamp
    LANGUAGE plpgsql STABLE AS $$
BEGIN
    WHILE EXISTS (SELECT 1 FROM Record$Holiday WHERE HolidayDate::date = pDay::date) LOOP
        pDay := pDay + interval '1 day';
    END LOOP;
    RETURN pDay;
END $$;

-- Designations, posts and their hierarchies; person-post mapping (Designation, MstPost,
-- clsClasses, PersonPostMapping). A parent or created office of 0 stands for none: the foreign key
-- is on its generated NULLIF. Each <table>OPT holds the closure rows of clsHierarchy.
CREATE TABLE Designation (
    DesignationID serial PRIMARY KEY,
    DesignationName citext CONSTRAINT "UK_DesignationName" UNIQUE,
    DesignationShortName citext CONSTRAINT "UK_DesignationShortName" UNIQUE,
    CreatedOfficeId integer,
    CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeId, 0)) STORED
        CONSTRAINT "FK_Designation_Record$Location" REFERENCES Record$Location,
    ClsID smallint, CadreID integer, IsTechnical smallint, RetirementAge integer, PostCategory smallint,
    OrgID integer CONSTRAINT "FK_Designation_Organisation" REFERENCES Organisation,
    ParentID integer,
    ParentRef integer GENERATED ALWAYS AS (NULLIF(ParentID, 0)) STORED
        CONSTRAINT "FK_Designation_Designation" REFERENCES Designation,
    CreatedOn timestamp, ModifiedOn timestamp, AuthorityType smallint, SysCode citext
);
CREATE TABLE DesignationOPT (
    PKID serial PRIMARY KEY,
    ID integer REFERENCES Designation ON DELETE CASCADE, ParentID integer, OptLevel integer
);
ALTER TABLE Person ADD COLUMN DesignID integer CONSTRAINT "FK_Person_Designation" REFERENCES Designation;
-- The post a person holds (0: none; GetVacantOfficePosts reads it with NOT IN): GetLocations
-- names the person on a post, and a location that is a person's post is not deleted.
ALTER TABLE Person ADD COLUMN PostID integer DEFAULT 0;

-- OrderReferance is written as text and holds the post type (1 or 2) that the lists compare with a
-- number (OrderReferance = 1), as SQL Server compares text with a number: the operator below.
CREATE TABLE Mst_Post (
    ID serial PRIMARY KEY,
    PostName citext, PostShortname citext,
    ParentId integer,
    ParentRef integer GENERATED ALWAYS AS (NULLIF(ParentId, 0)) STORED
        CONSTRAINT "FK_Mst_Post_Mst_Post" REFERENCES Mst_Post,
    FormationDate timestamp, OrderReferance citext, OrderDate timestamp, OrgId integer, Status smallint,
    CreatedOn timestamp, ModifiedOn timestamp, OfficeId integer, DesignationId integer, SequenceNo integer
);
CREATE FUNCTION citext_eq_integer(citext, integer) RETURNS boolean
    LANGUAGE sql IMMUTABLE AS 'SELECT $1::text = $2::text';
CREATE OPERATOR = (LEFTARG = citext, RIGHTARG = integer, FUNCTION = citext_eq_integer);
CREATE TABLE Mst_PostOPT (
    PKID serial PRIMARY KEY,
    ID integer REFERENCES Mst_Post ON DELETE CASCADE, ParentID integer, OptLevel integer
);
CREATE TABLE Mst_PostReportTo (
    ID serial PRIMARY KEY,
    PostId integer REFERENCES Mst_Post, ReportToID integer REFERENCES Mst_Post
);
CREATE TABLE Mst_PostDept (
    ID serial PRIMARY KEY,
    PostId integer REFERENCES Mst_Post, DeptId integer
);
CREATE TABLE Mst_PostArea (
    PostAreaID serial PRIMARY KEY,
    PostId integer REFERENCES Mst_Post, LocationID integer
);
CREATE TABLE Person_PostMapping (
    MappingId serial PRIMARY KEY,
    EmployeeId integer, PostID integer REFERENCES Mst_Post,
    FromDate timestamp, ToDate timestamp, MappingType smallint
);

-- References between designations and the record masters.
ALTER TABLE Designation ADD COLUMN CadreRef integer GENERATED ALWAYS AS (NULLIF(CadreID, 0)) STORED
    CONSTRAINT "FK_Designation_Record$Cadre" REFERENCES Record$Cadre;
ALTER TABLE Record$DepartmentExam ADD CONSTRAINT "FK_Record$DepartmentExam_Designation"
    FOREIGN KEY (DesignationID) REFERENCES Designation;

-- The names that the error maps match on: each master's organisation, and the office that created it
-- or that it is for. An office of 0 stands for none: the foreign key is on its generated NULLIF.
ALTER TABLE Record$Allowance
    ADD CONSTRAINT "FK_Record$Allowance_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$Allowance_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Record$Cadre
    ADD CONSTRAINT "FK_Record$Cadre_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$Cadre_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Record$DepartmentExam
    ADD CONSTRAINT "FK_Record$DepartmentExam_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$DepartmentExam_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Record$GIS
    ADD CONSTRAINT "FK_Record$GIS_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$GIS_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Record$GPFSeries
    ADD CONSTRAINT "FK_Record$GPFSeries_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$GPFSeries_Record$Location_Created" REFERENCES Record$Location,
    ADD COLUMN LocationRef integer GENERATED ALWAYS AS (NULLIF(LocationID, 0)) STORED
        CONSTRAINT "FK_Record$GPFSeries_Record$Location" REFERENCES Record$Location;
ALTER TABLE Record$Holiday
    ADD CONSTRAINT "FK_Record$Holiday_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$Holiday_Record$Location_Created" REFERENCES Record$Location,
    ADD COLUMN LocationRef integer GENERATED ALWAYS AS (NULLIF(LocationID, 0)) STORED
        CONSTRAINT "FK_Record$Holiday_Record$Location" REFERENCES Record$Location;
ALTER TABLE Record$Leave
    ADD CONSTRAINT "FK_Record$Leave_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$Leave_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Record$PayCommission
    ADD CONSTRAINT "FK_Record$PayCommission_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$PayCommission_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Record$Qualification
    ADD CONSTRAINT "FK_Record$Qualification_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$Qualification_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Record$Religion
    ADD CONSTRAINT "FK_Record$Religion_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$Religion_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Record$Scale
    ADD CONSTRAINT "FK_Record$Scale_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$Scale_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Record$Stream
    ADD CONSTRAINT "FK_Record$Stream_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Record$Stream_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Record$Misc
    ADD CONSTRAINT "FK_Record$Misc_Organisation" FOREIGN KEY (OrgId) REFERENCES Organisation,
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeId, 0)) STORED
        CONSTRAINT "FK_Record$Misc_Record$Location" REFERENCES Record$Location;
ALTER TABLE Department
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeID, 0)) STORED
        CONSTRAINT "FK_Department_Record$Location_Created" REFERENCES Record$Location;
ALTER TABLE Deputation
    ADD COLUMN CreatedOfficeRef integer GENERATED ALWAYS AS (NULLIF(CreatedOfficeId, 0)) STORED
        CONSTRAINT "FK_Deputation_Record$Location_Department" REFERENCES Record$Location;
