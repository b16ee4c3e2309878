' A stand-in for SQL Server for this project's own code: what it keeps in PostgreSQL. Every
' database is made from the template tsql_template (ICU "und" ordering, citext, the tinyint, bit
' and datetime types, the last refusing what falls outside SQL Server's range, string +, the SQL
' Server catalog views and the procedures the wizard calls); "master" is one such database. It
' also caches, per database, what result metadata needs: the column names as the DDL wrote them,
' which columns are tinyint or bit, and which are datetime.
Imports Npgsql

Public Class DbSchema
    Public Names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Domains As New Dictionary(Of Long, String)
    Public Tables As New HashSet(Of UInteger)
    Public ColTypes As New Dictionary(Of String, Char)(StringComparer.OrdinalIgnoreCase)   ' table.column: "d" datetime, "n" number
End Class

Public Module Catalog
    Public ReadOnly Socket As String = If(Environment.GetEnvironmentVariable("VALDENOR_PG_SOCKET"), "/var/lib/valdenor/run")
    ''' <summary>The superuser the stand-in does its own catalog work as (the one who ran start,
    ''' also the realm's user whose Windows login makes the wizard's tables).</summary>
    Public ReadOnly AdminRole As String = If(Environment.GetEnvironmentVariable("VALDENOR_ADMIN_ROLE"), "root")
    Public Const Template As String = "tsql_template"

    Const Objects As String = "
CREATE EXTENSION citext;
CREATE DOMAIN tinyint AS smallint CHECK (VALUE BETWEEN 0 AND 255);
CREATE DOMAIN tsql_bit AS smallint CHECK (VALUE IN (0, 1));
CREATE DOMAIN tsql_datetime AS timestamp(3) CHECK (VALUE BETWEEN '1753-01-01' AND '9999-12-31 23:59:59.997');
CREATE FUNCTION tsql_textcat(text, text) RETURNS text IMMUTABLE LANGUAGE sql AS 'SELECT $1 || $2';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_textcat);
CREATE TABLE tsql_names (lname text PRIMARY KEY, name text NOT NULL);
GRANT SELECT ON tsql_names TO PUBLIC;
CREATE VIEW sysdatabases AS
  SELECT datname::citext AS name, oid::int AS dbid FROM pg_database WHERE NOT datistemplate AND datname NOT IN ('postgres', 'tsql_template');
CREATE VIEW sysobjects AS
  SELECT c.oid::int AS id, COALESCE(n.name, c.relname)::citext AS name,
         (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::char(2) AS xtype
  FROM pg_class c LEFT JOIN tsql_names n ON n.lname = c.relname
  WHERE c.relnamespace = 'public'::regnamespace AND c.relkind IN ('r', 'v') AND c.relname <> 'tsql_names';
CREATE VIEW syscolumns AS
  SELECT a.attrelid::int AS id, COALESCE(n.name, a.attname)::citext AS name, a.attnum AS colid
  FROM pg_attribute a JOIN sysobjects o ON o.id = a.attrelid::int LEFT JOIN tsql_names n ON n.lname = a.attname
  WHERE a.attnum > 0 AND NOT a.attisdropped;
CREATE FUNCTION object_id(text) RETURNS int STABLE LANGUAGE sql AS
  $$ SELECT id FROM sysobjects WHERE name = regexp_replace(replace(replace($1, '[', ''), ']', ''), '^dbo\.', '', 'i') $$;
CREATE FUNCTION objectproperty(int, text) RETURNS int STABLE LANGUAGE sql AS
  $$ SELECT CASE WHEN lower($2) = 'isusertable' THEN (SELECT count(*)::int FROM sysobjects WHERE id = $1 AND xtype = 'U') END $$;
CREATE FUNCTION tsql_grantlogin(login text) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = login) THEN
    EXECUTE format('CREATE ROLE %I LOGIN', login);
  END IF;
END $$;
CREATE FUNCTION tsql_grantdbaccess(login text) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = login) THEN
    RAISE EXCEPTION 'The login ''%'' does not exist.', login;
  END IF;
  EXECUTE format('GRANT CONNECT ON DATABASE %I TO %I', current_database(), login);
  EXECUTE format('GRANT USAGE ON SCHEMA public TO %I', login);
END $$;
CREATE FUNCTION tsql_addrolemember(rolename text, member text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE privs text := CASE lower(rolename) WHEN 'db_datareader' THEN 'SELECT'
  WHEN 'db_datawriter' THEN 'INSERT, UPDATE, DELETE' WHEN 'db_owner' THEN 'ALL' END;
BEGIN
  IF privs IS NULL THEN
    RAISE EXCEPTION 'The role ''%'' does not exist in the current database.', rolename;
  END IF;
  EXECUTE format('GRANT %s ON ALL TABLES IN SCHEMA public TO %I', privs, member);
  EXECUTE format('ALTER DEFAULT PRIVILEGES IN SCHEMA public GRANT %s ON TABLES TO %I', privs, member);
END $$;
GRANT SELECT ON sysdatabases, sysobjects, syscolumns TO PUBLIC;
"
    ''' <summary>exec sp_tables [name]: the tables by name, as SQL Server lists them.</summary>
    Public Const SpTables As String = "SELECT current_database() AS TABLE_QUALIFIER, 'dbo' AS TABLE_OWNER, name AS TABLE_NAME, " &
        "'TABLE' AS TABLE_TYPE, CAST(NULL AS varchar(254)) AS REMARKS FROM sysobjects WHERE xtype = 'U' AND name ILIKE @name ORDER BY name"

    ''' <summary>The connection string for a database. A SQL login (with its password) goes over
    ''' TCP and PostgreSQL checks the password; a Windows login, checked by Sspi, goes through the socket.</summary>
    Public Function ConnString(ByVal Db As String, ByVal User As String, ByVal Password As String) As String
        Dim b As New NpgsqlConnectionStringBuilder
        b.Host = If(Password Is Nothing, Socket, "127.0.0.1")
        b.Port = 5432
        b.Username = User
        If Password IsNot Nothing Then b.Password = Password
        b.Database = Db
        b.Pooling = False
        b.SslMode = SslMode.Disable
        b.CommandTimeout = 0
        b.Timeout = 30
        b.Options = "-c DateStyle=ISO,MDY"
        Return b.ToString()
    End Function

    ''' <summary>The PostgreSQL name of a database: SQL Server names are case-insensitive.</summary>
    Public Function PgName(ByVal Db As String) As String
        Return Db.ToLowerInvariant()
    End Function

    Public Function Admin(ByVal Db As String) As NpgsqlConnection
        Dim c As New NpgsqlConnection(ConnString(Db, AdminRole, Nothing))
        c.Open()
        Return c
    End Function

    Public Sub Run(ByVal c As NpgsqlConnection, ByVal Sql As String, ByVal ParamArray Params() As Object)
        Using cmd As New NpgsqlCommand(Sql, c)
            For i As Integer = 0 To Params.Length - 1
                cmd.Parameters.AddWithValue("p" & i, Params(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Scalar(ByVal c As NpgsqlConnection, ByVal Sql As String, ByVal ParamArray Params() As Object) As Object
        Using cmd As New NpgsqlCommand(Sql, c)
            For i As Integer = 0 To Params.Length - 1
                cmd.Parameters.AddWithValue("p" & i, Params(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Makes the template (again, when its objects changed) and master.</summary>
    Public Sub Bootstrap()
        Using c As NpgsqlConnection = Admin("postgres")
            Dim have As Object = Scalar(c, "SELECT shobj_description(oid, 'pg_database') FROM pg_database WHERE datname = @p0", Template)
            If have IsNot Nothing AndAlso Not TypeOf have Is DBNull AndAlso CStr(have) = StableHash() Then Return
            Run(c, "DROP DATABASE IF EXISTS master WITH (FORCE)")
            Run(c, "DROP DATABASE IF EXISTS " & Template & " WITH (FORCE)")
            Run(c, "CREATE DATABASE " & Template & " TEMPLATE template0 ENCODING 'UTF8' LOCALE_PROVIDER icu ICU_LOCALE 'und' LOCALE 'C.UTF-8'")
            Using t As NpgsqlConnection = Admin(Template)
                Run(t, Objects)
                Using cmd As New NpgsqlCommand("SELECT format('ALTER DEFAULT PRIVILEGES FOR ROLE %I GRANT SELECT, INSERT, UPDATE, DELETE ON TABLES TO cam', @p0)", t)
                    cmd.Parameters.AddWithValue("p0", AdminRole)
                    Run(t, CStr(cmd.ExecuteScalar()))
                End Using
            End Using
            Run(c, "CREATE DATABASE master TEMPLATE " & Template)
            Using cmd As New NpgsqlCommand("SELECT format('COMMENT ON DATABASE %I IS %L', @p0, @p1)", c)
                cmd.Parameters.AddWithValue("p0", Template)
                cmd.Parameters.AddWithValue("p1", StableHash())
                Run(c, CStr(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub

    ''' <summary>A hash of the template's objects that stays the same from run to run.</summary>
    Private Function StableHash() As String
        Using h As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Return Convert.ToHexString(h.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Objects & AdminRole))).Substring(0, 16)
        End Using
    End Function

    ' ---------------------------------------------------------------- per-database cache

    ReadOnly Schemas As New Dictionary(Of String, DbSchema)

    Public Function Schema(ByVal Db As String, Optional ByVal Reload As Boolean = False) As DbSchema
        SyncLock Schemas
            Dim s As DbSchema = Nothing
            If Not Reload AndAlso Schemas.TryGetValue(Db, s) Then Return s
            s = New DbSchema
            Using c As NpgsqlConnection = Admin(Db)
                Using cmd As New NpgsqlCommand("SELECT c.oid, a.attnum, a.attname, t.typname, c.relname FROM pg_class c " &
                        "JOIN pg_attribute a ON a.attrelid = c.oid JOIN pg_type t ON t.oid = a.atttypid " &
                        "WHERE c.relnamespace = 'public'::regnamespace AND a.attnum > 0 AND NOT a.attisdropped", c)
                    Using r As NpgsqlDataReader = cmd.ExecuteReader()
                        While r.Read()
                            Dim oid As UInteger = CUInt(r.GetValue(0))
                            s.Tables.Add(oid)
                            Dim ty As String = r.GetString(3)
                            If ty = "tinyint" OrElse ty = "tsql_bit" Then s.Domains((CLng(oid) << 16) Or CLng(r.GetInt16(1))) = ty
                            If ty.StartsWith("timestamp") OrElse ty = "tsql_datetime" Then s.ColTypes(r.GetString(4) & "." & r.GetString(2)) = "d"c
                            If ty.StartsWith("int") OrElse ty.StartsWith("float") OrElse ty = "numeric" OrElse ty = "tinyint" OrElse ty = "tsql_bit" Then s.ColTypes(r.GetString(4) & "." & r.GetString(2)) = "n"c
                        End While
                    End Using
                End Using
                Using cmd As New NpgsqlCommand("SELECT lname, name FROM tsql_names", c)
                    Using r As NpgsqlDataReader = cmd.ExecuteReader()
                        While r.Read()
                            s.Names(r.GetString(0)) = r.GetString(1)
                        End While
                    End Using
                End Using
            End Using
            Schemas(Db) = s
            Return s
        End SyncLock
    End Function

    Public Sub Forget(ByVal Db As String)
        SyncLock Schemas
            Schemas.Remove(Db)
        End SyncLock
    End Sub

    ''' <summary>Keeps the names a CREATE TABLE wrote, in their case, for the result columns.</summary>
    Public Sub RecordNames(ByVal Db As String, ByVal Names As List(Of String))
        Using c As NpgsqlConnection = Admin(Db)
            Run(c, "INSERT INTO tsql_names (lname, name) SELECT DISTINCT ON (lower(n)) lower(n), n FROM unnest(@p0) AS n " &
                "ON CONFLICT DO NOTHING", CObj(Names.ToArray()))
        End Using
        Forget(Db)
    End Sub
End Module
