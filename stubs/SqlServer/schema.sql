-- Stand-in for SQL Server: the server-side objects (PostgreSQL) that ConnectSQL and DealingDicInProc call, in their
-- plainest working form, with a little sample data and the logins for the tests. setup.sh runs it as the superuser
-- on the stand-in's database; every run starts the schema afresh and resets the test logins.
-- A procedure P is the function P: OUT/INOUT arguments are output parameters, OUT return_value the return status.
-- The stand-in lower-cases login names, so the roles are lower case.

DROP SCHEMA IF EXISTS public CASCADE;
CREATE SCHEMA public;
GRANT USAGE, CREATE ON SCHEMA public TO PUBLIC;
CREATE EXTENSION pgcrypto;

-- Test logins: login / password
--   testuser / Test123         admitted (CheckLogon 5)
--   serviceuser / Service123   service logon only (9)
--   changeuser / Change123     must change the password (10)
--   lockeduser / Locked123     refused with a text (7)
--   stranger / Stranger123     a login without a user record (6)
--   expireduser / Expired123   password expired (login error 18487)
--   infolog / InfoLog          writes the info journal (sp_InsertMSGFA_1)
DO $$
DECLARE r text[];
BEGIN
  FOREACH r SLICE 1 IN ARRAY ARRAY[['testuser', 'Test123'], ['serviceuser', 'Service123'], ['changeuser', 'Change123'],
      ['lockeduser', 'Locked123'], ['stranger', 'Stranger123'], ['expireduser', 'Expired123'], ['infolog', 'InfoLog']] LOOP
    IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = r[1]) THEN
      EXECUTE format('CREATE ROLE %I', r[1]);
    END IF;
    EXECUTE format('ALTER ROLE %I LOGIN PASSWORD %L VALID UNTIL %L', r[1], r[2],
                   CASE r[1] WHEN 'expireduser' THEN '2000-01-01' ELSE 'infinity' END);
  END LOOP;
END $$;

CREATE TABLE Settings (Name varchar(50) PRIMARY KEY, Value varchar(100));
INSERT INTO Settings VALUES ('MinPasswordLength', '8');

CREATE TABLE Users (Login varchar(128) PRIMARY KEY, FullName varchar(100), ServiceOnly boolean NOT NULL DEFAULT false,
                    MustChange boolean NOT NULL DEFAULT false, Locked boolean NOT NULL DEFAULT false);
INSERT INTO Users VALUES ('testuser', 'Test User', false, false, false), ('serviceuser', 'Service Account', true, false, false),
  ('changeuser', 'New User', false, true, false), ('lockeduser', 'Locked User', false, false, true),
  ('expireduser', 'Expired User', false, false, false), ('infolog', 'Info Journal', true, false, false);

CREATE TABLE Sessions (ID serial PRIMARY KEY, Login varchar(128), ApplicationID int, ComputerName varchar(128),
                       LogonTime timestamp DEFAULT LOCALTIMESTAMP, LogoffTime timestamp);
CREATE TABLE PasswordLog (ID serial PRIMARY KEY, Login varchar(128), Description varchar(100), ChangeTime timestamp DEFAULT LOCALTIMESTAMP);
CREATE TABLE InfoJournal (ID serial PRIMARY KEY, MsgID int, UserName varchar(125), Comment varchar(500), StaffID int,
                          Login varchar(128) DEFAULT session_user, EventTime timestamp DEFAULT LOCALTIMESTAMP);
CREATE TABLE ClientLog (ID serial PRIMARY KEY, LogDate timestamp, AppID int, ErrNumber int, MessageText text,
                        Login varchar(128) DEFAULT session_user);

-- Dictionaries: the list (Glossary), the fields of each (GlossaryFields, DataType = ADO type code) and their data tables.
CREATE TABLE Glossary (IDBG int PRIMARY KEY, BGName varchar(50) UNIQUE, Enable int, Optional int, ProcName varchar(128) DEFAULT '',
                       TableName varchar(128));
CREATE TABLE GlossaryFields (IDBG int, NP int, NameP varchar(50), DataType int, PRIMARY KEY (IDBG, NP));
CREATE TABLE Currency (ID int PRIMARY KEY, Code varchar(3), Name varchar(50));
CREATE TABLE Counterparty (ID int PRIMARY KEY, Name varchar(100), Country varchar(2), Active boolean, CreditLimit numeric(18, 2));
CREATE TABLE Country (Code varchar(2) PRIMARY KEY, Name varchar(50));
INSERT INTO Glossary VALUES (1, 'Currency', 2, 1, '', 'Currency'), (2, 'Counterparty', 2, 2, '', 'Counterparty'),
  (3, 'Country', 2, 1, 'GetCountries', 'Country'), (4, 'Archive', 1, 1, '', 'Currency');
INSERT INTO GlossaryFields VALUES (1, 1, 'ID', 3), (1, 2, 'Code', 202), (1, 3, 'Name', 202),
  (2, 1, 'ID', 3), (2, 2, 'Name', 202), (2, 3, 'Country', 202), (2, 4, 'Active', 11), (2, 5, 'CreditLimit', 131),
  (3, 1, 'Code', 202), (3, 2, 'Name', 202), (4, 1, 'ID', 3), (4, 2, 'Code', 202), (4, 3, 'Name', 202);
INSERT INTO Currency VALUES (1, 'USD', 'US Dollar'), (2, 'EUR', 'Euro'), (3, 'RUB', 'Russian Rouble'), (4, 'GBP', 'Pound Sterling');
INSERT INTO Counterparty VALUES (1, 'First Bank', 'RU', true, 1000000.00), (2, 'Second Bank', 'GB', true, 250000.50),
  (3, 'Closed Broker', 'US', false, 0);
INSERT INTO Country VALUES ('RU', 'Russia'), ('GB', 'United Kingdom'), ('US', 'United States');
-- The dictionary tests add a currency and take it away again.
GRANT INSERT, DELETE ON Currency TO testuser;

-- A table the tests may write to (transactions, uploads).
CREATE TABLE TestData (ID serial PRIMARY KEY, Name varchar(50), Amount numeric(18, 2), Created timestamp DEFAULT LOCALTIMESTAMP);

GRANT SELECT ON ALL TABLES IN SCHEMA public TO PUBLIC;
GRANT ALL ON TestData TO PUBLIC;
GRANT USAGE ON ALL SEQUENCES IN SCHEMA public TO PUBLIC;

-- Does the password match the role's stored SCRAM-SHA-256 (or md5) verifier?
CREATE FUNCTION pw_ok(r text, pw text) RETURNS boolean LANGUAGE plpgsql SECURITY DEFINER AS $$
DECLARE v text := (SELECT rolpassword FROM pg_authid WHERE rolname = r); p text[]; k bytea; u bytea; x bit(256); h text := '';
BEGIN
  IF v IS NULL OR pw IS NULL THEN RETURN false; END IF;
  IF v LIKE 'md5%' THEN RETURN v = 'md5' || md5(pw || r); END IF;
  p := regexp_match(v, '^SCRAM-SHA-256\$(\d+):([^$]+)\$([^:]+):');
  u := hmac(decode(p[2], 'base64') || '\x00000001'::bytea, convert_to(pw, 'UTF8'), 'sha256');
  x := ('x' || encode(u, 'hex'))::bit(256);
  FOR i IN 2..p[1]::int LOOP
    u := hmac(u, convert_to(pw, 'UTF8'), 'sha256');
    x := x # ('x' || encode(u, 'hex'))::bit(256);
  END LOOP;
  FOR i IN 0..63 LOOP h := h || to_hex(substring(x FROM i * 4 + 1 FOR 4)::int); END LOOP;
  k := hmac('Client Key'::bytea, decode(h, 'hex'), 'sha256');
  RETURN encode(sha256(k), 'base64') = p[3];
END $$;
REVOKE ALL ON FUNCTION pw_ok(text, text) FROM PUBLIC;

-- Logon check: 5 admitted (@UM back), 6 unknown user, 9 service logon only, 10 must change the password,
-- anything else refused with @CheckResult as the reason.
CREATE FUNCTION CheckLogon(ApplicationID int, ComputerName varchar, INOUT UM varchar DEFAULT NULL,
                           INOUT CheckResult varchar DEFAULT NULL, OUT return_value int)
LANGUAGE plpgsql SECURITY DEFINER AS $$
DECLARE u Users;
BEGIN
  SELECT * INTO u FROM Users WHERE Login = session_user;
  UM := session_user; CheckResult := '';
  IF NOT FOUND THEN return_value := 6; RETURN; END IF;
  IF u.Locked THEN CheckResult := 'User ' || session_user || ' is locked.'; return_value := 7; RETURN; END IF;
  INSERT INTO Sessions (Login, ApplicationID, ComputerName) VALUES (session_user, ApplicationID, ComputerName);
  return_value := CASE WHEN u.MustChange THEN 10 WHEN u.ServiceOnly THEN 9 ELSE 5 END;
END $$;

-- Log-off: closes the open sessions of this user on this computer and application.
CREATE FUNCTION CheckLogOff(ApplicationID int, ComputerName varchar, OUT return_value int)
LANGUAGE plpgsql SECURITY DEFINER AS $$
BEGIN
  UPDATE Sessions s SET LogoffTime = LOCALTIMESTAMP WHERE s.Login = session_user AND s.ApplicationID = CheckLogOff.ApplicationID
     AND s.ComputerName = CheckLogOff.ComputerName AND s.LogoffTime IS NULL;
  return_value := 0;
END $$;

-- Minimum password length.
CREATE FUNCTION GetLenghtPSW(INOUT LPSW int DEFAULT NULL, OUT return_value int)
LANGUAGE plpgsql SECURITY DEFINER AS $$
BEGIN
  LPSW := (SELECT Value::int FROM Settings WHERE Name = 'MinPasswordLength');
  return_value := 0;
END $$;

-- @Action 1: the caller changes his password (@OLDPSW the current one, @NewI the new one);
-- @Action 2: records a change made elsewhere, @OLDPSW being its description. 0 = done, else @CheckResult says why not.
CREATE FUNCTION ChangeUserLogon(Action int DEFAULT 1, OLDPSW varchar DEFAULT NULL, NewI varchar DEFAULT NULL,
                                INOUT CheckResult varchar DEFAULT '', OUT return_value int)
LANGUAGE plpgsql SECURITY DEFINER AS $$
BEGIN
  CheckResult := '';
  IF Action = 1 THEN
    IF NOT pw_ok(session_user, OLDPSW) THEN
      CheckResult := 'The old password is invalid.'; return_value := 1; RETURN;
    END IF;
    IF length(coalesce(NewI, '')) < (SELECT Value::int FROM Settings WHERE Name = 'MinPasswordLength') THEN
      CheckResult := 'The new password is too short.'; return_value := 2; RETURN;
    END IF;
    EXECUTE format('ALTER ROLE %I PASSWORD %L', session_user, NewI);
    OLDPSW := 'Password changed by the user.';
  END IF;
  INSERT INTO PasswordLog (Login, Description) VALUES (session_user, OLDPSW);
  UPDATE Users SET MustChange = false WHERE Login = session_user;
  return_value := 0;
END $$;

-- The info journal (unauthorised access attempts are written as the login InfoLog).
CREATE FUNCTION sp_InsertMSGFA_1(MSGID_2 int, UserName_1 varchar, Comment_5 varchar, StaffID_4 int DEFAULT 0, OUT return_value int)
LANGUAGE plpgsql SECURITY DEFINER AS $$
BEGIN
  INSERT INTO InfoJournal (MsgID, UserName, Comment, StaffID) VALUES (MSGID_2, UserName_1, Comment_5, StaffID_4);
  return_value := 0;
END $$;

-- Moves the rows of the caller's #LogTable into ClientLog.
CREATE FUNCTION BWClientLog(OUT return_value int)
LANGUAGE plpgsql SECURITY DEFINER AS $$
BEGIN
  INSERT INTO ClientLog (LogDate, AppID, ErrNumber, MessageText, Login)
    SELECT LogDate, AppID, ErrNumber, MessageText, session_user FROM LogTable;
  DELETE FROM LogTable;
  return_value := 0;
END $$;

-- @BGName1 NULL: the dictionary list. A name: its field list, a message set (BGCount, RetValue, StrMsg) and its data.
CREATE FUNCTION BGGetBaseGlossary(BGName1 varchar DEFAULT NULL) RETURNS SETOF refcursor
LANGUAGE plpgsql SECURITY DEFINER AS $$
DECLARE g Glossary; c1 refcursor; c2 refcursor; c3 refcursor; cols text;
BEGIN
  IF BGName1 IS NULL THEN
    OPEN c1 FOR SELECT IDBG AS "IDBG", BGName AS "BGName", Enable AS "Enable", Optional AS "Optional", ProcName AS "ProcName"
      FROM Glossary ORDER BY IDBG;
    RETURN NEXT c1;
    RETURN;
  END IF;
  SELECT * INTO g FROM Glossary WHERE lower(BGName) = lower(BGName1);
  IF NOT FOUND THEN
    OPEN c2 FOR SELECT 0 AS "BGCount", 1 AS "RetValue", 'Unknown dictionary ' || BGName1 AS "StrMsg";
    RETURN NEXT c2;
    RETURN;
  END IF;
  OPEN c1 FOR SELECT IDBG AS "IDBG", NameP AS "NameP", NP AS "NP", DataType AS "DataType" FROM GlossaryFields f
    WHERE f.IDBG = g.IDBG ORDER BY NP;
  RETURN NEXT c1;
  OPEN c2 FOR EXECUTE format('SELECT count(*)::int AS "BGCount", 0 AS "RetValue", %L AS "StrMsg" FROM %I', g.BGName, lower(g.TableName));
  RETURN NEXT c2;
  SELECT string_agg(format('%I AS %I', lower(NameP), NameP), ', ' ORDER BY NP) INTO cols FROM GlossaryFields f WHERE f.IDBG = g.IDBG;
  OPEN c3 FOR EXECUTE format('SELECT %s FROM %I ORDER BY 1', cols, lower(g.TableName));
  RETURN NEXT c3;
END $$;

-- The source of the Country dictionary (its ProcName): a procedure that returns a table.
CREATE FUNCTION GetCountries() RETURNS TABLE ("Code" varchar, "Name" varchar) LANGUAGE sql AS $$
  SELECT Code, Name FROM Country ORDER BY Code
$$;

-- For the tests: an input, an in/out and an output parameter and a return value.
CREATE FUNCTION TestParams(InValue int, INOUT Note varchar DEFAULT NULL, OUT OutValue int, OUT return_value int)
LANGUAGE plpgsql AS $$
BEGIN
  OutValue := InValue * 2;
  Note := coalesce(Note, '') || '+' || InValue;
  return_value := InValue + 1;
END $$;

-- For the tests: two result sets and an info message.
CREATE FUNCTION TestSets(MaxID int DEFAULT 100) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE a refcursor; b refcursor;
BEGIN
  RAISE NOTICE 'TestSets up to %', MaxID;
  OPEN a FOR SELECT ID AS "ID", Code AS "Code", Name AS "Name" FROM Currency WHERE ID <= MaxID ORDER BY ID;
  RETURN NEXT a;
  OPEN b FOR SELECT ID AS "ID", Name AS "Name", Active AS "Active", CreditLimit AS "CreditLimit" FROM Counterparty
    WHERE ID <= MaxID ORDER BY ID;
  RETURN NEXT b;
END $$;
