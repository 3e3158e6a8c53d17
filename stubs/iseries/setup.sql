-- Stand-in for the IBM i database (DB2 for i) the product reaches through StarSQL: what PostgreSQL
-- lacks of it (SYSIBM.SYSDUMMY1, STARSQL.DOCMD carrying out CL user-profile commands) and the
-- imaging library's tables. Run by start.sh as the administrator (postgres) in the database named like
-- the connecting user (psqlODBC's default), with the psql variables usr = that user and lib = the
-- library (schema) name in lower case. The user may run DOCMD and read the profile table, not change
-- them (the product's own DROP FUNCTION STARSQL.DOCMD is refused, as for a user without the authority).
\set ON_ERROR_STOP 1

CREATE SCHEMA IF NOT EXISTS sysibm;
CREATE TABLE IF NOT EXISTS sysibm.sysdummy1 (ibmreqd CHAR(1) NOT NULL);
INSERT INTO sysibm.sysdummy1 SELECT 'Y' WHERE NOT EXISTS (SELECT 1 FROM sysibm.sysdummy1);

-- DB2 for i compares a character value with a number by converting it (trim(RVINDX)=3).
CREATE OR REPLACE FUNCTION public.db2_text_eq_int(text, integer) RETURNS boolean
LANGUAGE sql IMMUTABLE AS 'SELECT $1::numeric = $2';
DO $$ BEGIN
  CREATE OPERATOR public.= (LEFTARG = text, RIGHTARG = integer, FUNCTION = public.db2_text_eq_int);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;

-- *USRPRF objects: one row a profile, one column a CRTUSRPRF/CHGUSRPRF parameter.
CREATE SCHEMA IF NOT EXISTS starsql;
CREATE TABLE IF NOT EXISTS starsql.usrprf (
  usrprf   VARCHAR(10) PRIMARY KEY,
  password TEXT NOT NULL DEFAULT '*USRPRF',
  status   TEXT NOT NULL DEFAULT '*ENABLED',
  text     TEXT NOT NULL DEFAULT '',
  inlpgm   TEXT NOT NULL DEFAULT '*NONE',
  jobd     TEXT NOT NULL DEFAULT 'QDFTJOBD',
  owner    TEXT NOT NULL DEFAULT '*USRPRF',
  grpprf   TEXT NOT NULL DEFAULT '*NONE',
  acgcde   TEXT NOT NULL DEFAULT '*BLANK',
  outq     TEXT NOT NULL DEFAULT '*WRKSTN',
  inlmnu   TEXT NOT NULL DEFAULT 'MAIN',
  lmtcpb   TEXT NOT NULL DEFAULT '*NO',
  atnpgm   TEXT NOT NULL DEFAULT '*SYSVAL',
  spcaut   TEXT NOT NULL DEFAULT '*USRCLS',
  eimassoc TEXT                              -- EIM association type (*TGTSRC ...) or NULL
);
-- every command DOCMD receives and its outcome ('OK' or the message)
CREATE TABLE IF NOT EXISTS starsql.cmdlog (id SERIAL PRIMARY KEY, command TEXT, result TEXT);

-- CL parameters of a command string: KEYWORD(value value ...), values blank-separated; a quoted
-- value keeps its case ('' stands for '), an unquoted one is folded to upper case, as CL does.
CREATE OR REPLACE FUNCTION starsql.clparse(cmd TEXT) RETURNS TABLE(kw TEXT, vals TEXT[])
LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
  i INT := 1; n INT := length(cmd); c TEXT; tok TEXT;
BEGIN
  WHILE i <= n AND substr(cmd, i, 1) = ' ' LOOP i := i + 1; END LOOP;
  WHILE i <= n AND substr(cmd, i, 1) <> ' ' LOOP i := i + 1; END LOOP;   -- the command name
  LOOP
    WHILE i <= n AND substr(cmd, i, 1) = ' ' LOOP i := i + 1; END LOOP;
    EXIT WHEN i > n;
    kw := substring(substr(cmd, i) FROM '^([A-Za-z][A-Za-z0-9]*)\(');
    IF kw IS NULL THEN RAISE EXCEPTION 'CPD0013 Command name or keyword expected at: %', substr(cmd, i); END IF;
    i := i + length(kw) + 1; kw := upper(kw); vals := '{}';
    LOOP
      WHILE i <= n AND substr(cmd, i, 1) = ' ' LOOP i := i + 1; END LOOP;
      IF i > n THEN RAISE EXCEPTION 'Closing parenthesis missing for %.', kw; END IF;
      c := substr(cmd, i, 1);
      EXIT WHEN c = ')';
      IF c = '(' THEN RAISE EXCEPTION 'Unexpected ( in parameter %.', kw; END IF;
      IF c = '''' THEN
        tok := ''; i := i + 1;
        LOOP
          IF i > n THEN RAISE EXCEPTION 'Closing apostrophe missing in parameter %.', kw; END IF;
          c := substr(cmd, i, 1);
          IF c = '''' AND substr(cmd, i + 1, 1) = '''' THEN tok := tok || ''''; i := i + 2;
          ELSIF c = '''' THEN i := i + 1; EXIT;
          ELSE tok := tok || c; i := i + 1;
          END IF;
        END LOOP;
      ELSE
        tok := substring(substr(cmd, i) FROM '^[^ ()'']+');
        i := i + length(tok); tok := upper(tok);
      END IF;
      vals := vals || tok;
    END LOOP;
    i := i + 1;
    RETURN NEXT;
  END LOOP;
END $$;

-- Carries out CRTUSRPRF, CHGUSRPRF and DLTUSRPRF against starsql.usrprf. Like the C library's
-- system() that the IBM i function is bound to, it returns 0 when the command completed and 1 when
-- it failed (the message goes to starsql.cmdlog), so "...WHERE STARSQL.DOCMD('cmd')=0" gives a row
-- only on success.
CREATE OR REPLACE FUNCTION starsql.docmd(command VARCHAR) RETURNS INTEGER
LANGUAGE plpgsql SECURITY DEFINER AS $$
DECLARE
  verb TEXT := upper(split_part(btrim(command), ' ', 1));
  maxv JSONB;   -- parameters the command takes, and how many values each
  parms JSONB; k TEXT; prf TEXT; nparms INT; msg TEXT := 'OK';
BEGIN
  BEGIN
    maxv := CASE verb
      WHEN 'CRTUSRPRF' THEN '{"USRPRF":1,"PASSWORD":1,"STATUS":1,"TEXT":1,"INLPGM":1,"JOBD":1,"OWNER":1,
        "GRPPRF":1,"ACGCDE":1,"OUTQ":1,"INLMNU":1,"LMTCPB":1,"ATNPGM":1,"SPCAUT":8}'
      WHEN 'CHGUSRPRF' THEN '{"USRPRF":1,"PASSWORD":1,"STATUS":1,"TEXT":1,"INLPGM":1,"JOBD":1,"OWNER":1,
        "GRPPRF":1,"ACGCDE":1,"OUTQ":1,"INLMNU":1,"LMTCPB":1,"ATNPGM":1,"SPCAUT":8,"EIMASSOC":4}'
      WHEN 'DLTUSRPRF' THEN '{"USRPRF":1,"OWNOBJOPT":2}' END;
    IF maxv IS NULL THEN RAISE EXCEPTION 'CPD0030 Command % in library *LIBL not found.', verb; END IF;
    SELECT jsonb_object_agg(p.kw, to_jsonb(p.vals)), count(*) INTO parms, nparms FROM starsql.clparse(command) p;
    parms := coalesce(parms, '{}');
    IF nparms <> (SELECT count(*) FROM jsonb_object_keys(parms)) THEN
      RAISE EXCEPTION 'A keyword was given more than once.';
    END IF;
    FOR k IN SELECT jsonb_object_keys(parms) LOOP
      IF NOT maxv ? k THEN RAISE EXCEPTION 'CPD0043 Keyword % not valid for this command.', k; END IF;
      IF jsonb_array_length(parms->k) = 0 OR jsonb_array_length(parms->k) > (maxv->>k)::INT THEN
        RAISE EXCEPTION 'Parameter %: % values given, % allowed.', k, jsonb_array_length(parms->k), maxv->>k;
      END IF;
    END LOOP;
    prf := parms->'USRPRF'->>0;
    IF prf IS NULL THEN RAISE EXCEPTION 'CPD0071 Value for parameter USRPRF required.'; END IF;
    IF prf !~ '^[A-Z$#@][A-Z0-9$#@_]{0,9}$' THEN RAISE EXCEPTION 'Value % for parameter USRPRF not a valid name.', prf; END IF;
    IF verb = 'CRTUSRPRF' THEN
      IF EXISTS (SELECT 1 FROM starsql.usrprf WHERE usrprf = prf) THEN
        RAISE EXCEPTION 'CPF2214 Object % type *USRPRF already exists.', prf;
      END IF;
      INSERT INTO starsql.usrprf(usrprf) VALUES (prf);
    ELSIF NOT EXISTS (SELECT 1 FROM starsql.usrprf WHERE usrprf = prf) THEN
      RAISE EXCEPTION 'CPF2204 User profile % not found.', prf;
    END IF;
    IF verb = 'DLTUSRPRF' THEN
      DELETE FROM starsql.usrprf WHERE usrprf = prf;
    ELSE
      FOR k IN SELECT jsonb_object_keys(parms) LOOP
        CONTINUE WHEN k = 'USRPRF';
        IF k = 'EIMASSOC' THEN   -- (*USRPRF type *ADD|*REPLACE|*REMOVE *CRTEIMID|*NOCRTEIMID)
          UPDATE starsql.usrprf SET eimassoc = CASE WHEN parms->'EIMASSOC'->>2 = '*REMOVE' THEN NULL
            ELSE parms->'EIMASSOC'->>1 END WHERE usrprf = prf;
        ELSE
          EXECUTE format('UPDATE starsql.usrprf SET %I = $1 WHERE usrprf = $2', lower(k))
            USING (SELECT string_agg(v, ' ') FROM jsonb_array_elements_text(parms->k) v), prf;
        END IF;
      END LOOP;
    END IF;
  EXCEPTION WHEN OTHERS THEN
    msg := SQLERRM;
  END;
  INSERT INTO starsql.cmdlog(command, result) VALUES (command, msg);
  RETURN CASE WHEN msg = 'OK' THEN 0 ELSE 1 END;
END $$;

GRANT USAGE ON SCHEMA sysibm, starsql TO :"usr";
GRANT SELECT ON sysibm.sysdummy1, starsql.usrprf, starsql.cmdlog TO :"usr";
GRANT EXECUTE ON FUNCTION starsql.docmd(VARCHAR) TO :"usr";

-- The imaging library. Character columns are NOT NULL DEFAULT blank, as DDS-described files are.
-- Columns are in the order the code reads them by ordinal; names ending in # are created quoted in
-- upper case (the front on port 446 quotes them in the SQL it passes on).
CREATE SCHEMA IF NOT EXISTS :"lib" AUTHORIZATION :"usr";
SET ROLE :"usr";
SET search_path = :"lib";

CREATE TABLE IF NOT EXISTS rviinspf (          -- imaging users: user, password, delivery type
  rvusr CHAR(10) PRIMARY KEY, rvpwr CHAR(10) NOT NULL DEFAULT '', rvtyp CHAR(10) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS rvwcmupf (          -- groups (RGUSR = *NAME) and members (RGGRP = *NAME)
  rggrp CHAR(30) NOT NULL DEFAULT '', pgmseq NUMERIC(5) NOT NULL DEFAULT 0,
  pgdseq NUMERIC(5) NOT NULL DEFAULT 0, rgsys CHAR(1) NOT NULL DEFAULT '', rgusr CHAR(30) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS rvdsecpf (          -- system access of a user
  "RVUSR#" CHAR(10) NOT NULL DEFAULT '', "RVSYS#" CHAR(1) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS rvdsec3f (          -- per-user dynamic index values
  "ILSYS#" CHAR(1) NOT NULL DEFAULT '', "ILIND#" CHAR(2) NOT NULL DEFAULT '', ilval CHAR(30) NOT NULL DEFAULT '',
  "ILUSR#" CHAR(10) NOT NULL DEFAULT '', ilinc CHAR(1) NOT NULL DEFAULT '');
-- per-user, per-system index settings; the user cache reads column 0 as the index-1 visible flag
-- and column 1 as the system
CREATE TABLE IF NOT EXISTS rvnetmpf (
  nmixv1 CHAR(1) NOT NULL DEFAULT '', nmsys CHAR(1) NOT NULL DEFAULT '', nmuser CHAR(10) NOT NULL DEFAULT '',
  nmixc1 CHAR(1) NOT NULL DEFAULT '', nmixc2 CHAR(1) NOT NULL DEFAULT '', nmixc3 CHAR(1) NOT NULL DEFAULT '',
  nmixc4 CHAR(1) NOT NULL DEFAULT '', nmixc5 CHAR(1) NOT NULL DEFAULT '', nmixc6 CHAR(1) NOT NULL DEFAULT '',
  nmixc7 CHAR(1) NOT NULL DEFAULT '',
  nmixt1 CHAR(1) NOT NULL DEFAULT '', nmixt2 CHAR(1) NOT NULL DEFAULT '', nmixt3 CHAR(1) NOT NULL DEFAULT '',
  nmixt4 CHAR(1) NOT NULL DEFAULT '', nmixt5 CHAR(1) NOT NULL DEFAULT '', nmixt6 CHAR(1) NOT NULL DEFAULT '',
  nmixt7 CHAR(1) NOT NULL DEFAULT '',
  nmixv2 CHAR(1) NOT NULL DEFAULT '', nmixv3 CHAR(1) NOT NULL DEFAULT '', nmixv4 CHAR(1) NOT NULL DEFAULT '',
  nmixv5 CHAR(1) NOT NULL DEFAULT '', nmixv6 CHAR(1) NOT NULL DEFAULT '', nmixv7 CHAR(1) NOT NULL DEFAULT '',
  nmixr1 CHAR(1) NOT NULL DEFAULT '', nmixr2 CHAR(1) NOT NULL DEFAULT '', nmixr3 CHAR(1) NOT NULL DEFAULT '',
  nmixr4 CHAR(1) NOT NULL DEFAULT '', nmixr5 CHAR(1) NOT NULL DEFAULT '', nmixr6 CHAR(1) NOT NULL DEFAULT '',
  nmixr7 CHAR(1) NOT NULL DEFAULT '',
  nmixz1 CHAR(1) NOT NULL DEFAULT '', nmixz2 CHAR(1) NOT NULL DEFAULT '', nmixz3 CHAR(1) NOT NULL DEFAULT '',
  nmixz4 CHAR(1) NOT NULL DEFAULT '', nmixz5 CHAR(1) NOT NULL DEFAULT '', nmixz6 CHAR(1) NOT NULL DEFAULT '',
  nmixd1 CHAR(30) NOT NULL DEFAULT '', nmixd2 CHAR(30) NOT NULL DEFAULT '', nmixd3 CHAR(30) NOT NULL DEFAULT '',
  nmixd4 CHAR(30) NOT NULL DEFAULT '', nmixd5 CHAR(30) NOT NULL DEFAULT '', nmixd6 CHAR(30) NOT NULL DEFAULT '',
  nmixd7 CHAR(30) NOT NULL DEFAULT '');
-- index flag strings, one character per index 1-7, 4th-6th columns; wsopt is a spare the code never names
CREATE TABLE IF NOT EXISTS rvwsecpf (
  wsuser CHAR(10) NOT NULL DEFAULT '', wssys CHAR(1) NOT NULL DEFAULT '', wsopt CHAR(1) NOT NULL DEFAULT '',
  wsview CHAR(7) NOT NULL DEFAULT '', wscons CHAR(7) NOT NULL DEFAULT '', wsprot CHAR(7) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS rvwsecp2 (p2user CHAR(10) NOT NULL DEFAULT '', p2sys CHAR(1) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS rvusrvpf (ususr CHAR(10) NOT NULL DEFAULT '', ussys CHAR(1) NOT NULL DEFAULT '');
-- imaging systems and their index captions: system code, index 1 caption, description, index 2-7
-- captions, active flag
CREATE TABLE IF NOT EXISTS rvaarel1 (
  aaaacd CHAR(1) PRIMARY KEY, aaix1 CHAR(30) NOT NULL DEFAULT '', aadesc CHAR(30) NOT NULL DEFAULT '',
  aaix2 CHAR(30) NOT NULL DEFAULT '', aaix3 CHAR(30) NOT NULL DEFAULT '', aaix4 CHAR(30) NOT NULL DEFAULT '',
  aaix5 CHAR(30) NOT NULL DEFAULT '', aaix6 CHAR(30) NOT NULL DEFAULT '', aaix7 CHAR(30) NOT NULL DEFAULT '',
  aaactv CHAR(1) NOT NULL DEFAULT '');
-- document types: type code, description, active flag (non-blank = active)
CREATE TABLE IF NOT EXISTS rvdoctpf (
  dtcode CHAR(10) PRIMARY KEY, dtdesc CHAR(30) NOT NULL DEFAULT '', dtactv CHAR(1) NOT NULL DEFAULT '');
-- index values of a system: system, index, value
CREATE TABLE IF NOT EXISTS rvsysvpf (
  rvsys CHAR(1) NOT NULL DEFAULT '', rvindx CHAR(2) NOT NULL DEFAULT '', rvvalu CHAR(30) NOT NULL DEFAULT '');
