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
-- The values of a column in the rows that match, as a comma list.
CREATE FUNCTION GetList(pColumn text, pTable text, pWhere text) RETURNS TABLE (List text)
    LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format('SELECT string_agg(%s::text, '','') FROM %s WHERE %s', pColumn, pTable, pWhere);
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
    OfficeID integer REFERENCES Record$Location, ConstituencyID integer, ConstituencyType integer
);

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
-- The post a person holds (0: none; GetVacantOfficePosts reads it with NOT IN) and the department.
ALTER TABLE Person ADD COLUMN PostID integer DEFAULT 0;
ALTER TABLE Person ADD COLUMN DeptID integer;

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
