-- Stand-in for the IBM i host that OledbDataAccess calls; no IBM i can be had here.
-- qsys.qcmdexc records each CL command in qsys.cmdlog instead of running it, and library APPLIB
-- holds the USERCHECK login check over applib.users. Loaded by postgres.sh; safe to load twice.
CREATE SCHEMA IF NOT EXISTS qsys;
CREATE TABLE IF NOT EXISTS qsys.cmdlog (
    id serial PRIMARY KEY,
    command text NOT NULL,
    logged timestamptz NOT NULL DEFAULT now()
);

CREATE OR REPLACE PROCEDURE qsys.qcmdexc(command text, command_length numeric)
LANGUAGE plpgsql AS $$
BEGIN
    IF btrim(coalesce(command, '')) = '' THEN
        RAISE EXCEPTION 'QCMDEXC: the command is blank';
    END IF;
    IF command_length IS DISTINCT FROM length(command) THEN
        RAISE EXCEPTION 'QCMDEXC: length % differs from the command''s length %', command_length, length(command);
    END IF;
    INSERT INTO qsys.cmdlog (command) VALUES (command);
END $$;

CREATE SCHEMA IF NOT EXISTS applib;
CREATE TABLE IF NOT EXISTS applib.users (
    username text PRIMARY KEY,
    password text NOT NULL
);
INSERT INTO applib.users (username, password) VALUES ('APPUSER', 'APPPASS') ON CONFLICT DO NOTHING;

-- The parameters carry the upper-case names that the call passes them by.
CREATE OR REPLACE PROCEDURE applib.usercheck("IUSER" text, "IPASS" text, "ILIBRARY" text, INOUT "RTNVALID" integer)
LANGUAGE plpgsql AS $$
BEGIN
    "RTNVALID" := CASE WHEN EXISTS (SELECT 1 FROM applib.users u
                                    WHERE u.username = btrim("IUSER") AND u.password = btrim("IPASS"))
                       THEN 1 ELSE 0 END;
END $$;
