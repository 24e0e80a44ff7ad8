-- The CMSWebServices database as the SQL Server stand-in (stubs/SqlServer) makes it, in SQLite's
-- dialect. A stored procedure is a row of StoredProcedures; a result column named "@X" gives the
-- value of the output parameter @X.
CREATE TABLE StoredProcedures (Name TEXT PRIMARY KEY, Body TEXT NOT NULL);

CREATE TABLE wsUsers (Login TEXT PRIMARY KEY COLLATE NOCASE, Name TEXT);

-- The roles each user holds in each application.
CREATE TABLE wsUserRoles (
  Login TEXT NOT NULL COLLATE NOCASE,
  Application TEXT NOT NULL COLLATE NOCASE,
  Role TEXT NOT NULL COLLATE NOCASE,
  PRIMARY KEY (Login, Application, Role));

INSERT INTO StoredProcedures VALUES ('usp_User_HasRole',
  'SELECT COUNT(*) AS "@HasRole" FROM wsUserRoles WHERE Login = @Login AND Application = @Application AND Role = @Role');
