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
