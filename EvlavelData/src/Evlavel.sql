-- Evlavel's schema and procedures as PostgreSQL functions in schema dbo, keeping the
-- procedures' names. Only what the code calls or reads. Loaded by stubs/postgres/start.
CREATE SCHEMA IF NOT EXISTS dbo;

-- Handlers (users): the sign-in finds a handler by e-mail address.
CREATE TABLE IF NOT EXISTS dbo.Handlers (
	Code varchar(10) PRIMARY KEY,
	Name text,
	EmailAddress text,
	Privileges integer NOT NULL DEFAULT 0);

-- 005: one queued search request per handler.
CREATE TABLE IF NOT EXISTS dbo.EvveVanRequests (
	Handler varchar(10) PRIMARY KEY,
	IndexLocation text,
	SearchRequest text,
	MaxResult integer,
	Result text,
	MaxResultExceeded integer);

CREATE OR REPLACE FUNCTION dbo.ky_NETSPGetEvveVanRequest(p_handler text)
RETURNS TABLE("IndexLocation" text, "SearchRequest" text, "MaxResult" integer) LANGUAGE sql AS $$
	SELECT IndexLocation, SearchRequest, MaxResult FROM dbo.EvveVanRequests WHERE Handler = p_handler
$$;

CREATE OR REPLACE FUNCTION dbo.ky_NETSPSetEvveVanRequestResult(p_handler text, p_result text, p_maxresultexceeded integer)
RETURNS void LANGUAGE sql AS $$
	UPDATE dbo.EvveVanRequests SET Result = p_result, MaxResultExceeded = p_maxresultexceeded WHERE Handler = p_handler
$$;
