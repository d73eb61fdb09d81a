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

-- 006: DaldaNo's document list and selector.
CREATE TABLE IF NOT EXISTS dbo.Matters (
	Code varchar(20) PRIMARY KEY,
	ClientName text,
	Description text);

CREATE TABLE IF NOT EXISTS dbo.DocumentClasses (
	Code varchar(10) PRIMARY KEY,
	Description text);

-- A case document. DocFolderID 0: in no document folder. IMDocID: its id in the iManage store when held there.
CREATE TABLE IF NOT EXISTS dbo.Documents (
	TrackReference serial PRIMARY KEY,
	Matter varchar(20) NOT NULL,
	ActionID integer NOT NULL DEFAULT 0,
	DocFolderID integer NOT NULL DEFAULT 0,
	DocClass varchar(10),
	IMDocID text,
	FilePath text,
	DocumentSource text,
	Type varchar(10),
	Attachments char(1) NOT NULL DEFAULT 'N',
	Subject text,
	Document text,
	ShortText text,
	IsShared boolean NOT NULL DEFAULT false,
	DiaryDate timestamp NOT NULL DEFAULT now(),
	DocumentDate timestamp,
	EmailAddress text,
	AddressTo text,
	CurrentVersion integer NOT NULL DEFAULT 1);

CREATE TABLE IF NOT EXISTS dbo.DocumentVersions (
	DAVID serial PRIMARY KEY,
	TrackReference integer NOT NULL,
	IMDocID text,
	Version integer NOT NULL,
	FilePath text,
	ShortComments text,
	Comments text,
	Timestamp timestamp NOT NULL DEFAULT now(),
	Handler varchar(10));

CREATE UNIQUE INDEX IF NOT EXISTS DocumentVersions_Version ON dbo.DocumentVersions (TrackReference, Version);

CREATE TABLE IF NOT EXISTS dbo.DocumentAccess (
	ID serial PRIMARY KEY,
	TrackReference integer NOT NULL,
	Handler varchar(10),
	Comment varchar(500),
	AccessDate timestamp NOT NULL DEFAULT now());

-- A document list row, with the columns DocumentListItem reads.
CREATE OR REPLACE VIEW dbo.DocumentList AS
	SELECT d.TrackReference AS "TrackReference", d.Matter AS "MATTER", m.ClientName AS "ClientName",
		m.Description AS "MatterDescription", d.DocClass AS "DocClass", c.Description AS "DocumentClassDescription",
		d.IMDocID AS "IMDocID", d.FilePath AS "FilePath", d.DocumentSource AS "DocumentSource", d.Type AS "TYPE",
		d.Attachments::text AS "Attachments", d.Subject AS "Subject", d.Document AS "Document", d.ShortText AS "ShortText",
		d.ActionID AS "ACTIONID", d.DocFolderID AS "DocFolderID", d.DocFolderID <> 0 AS "IsInDocFolder",
		d.IsShared AS "IsShared", d.DiaryDate AS "DiaryDate", d.DocumentDate AS "DocumentDate",
		d.EmailAddress AS "EMAILADDRESS", d.AddressTo AS "ADDRESSTO", d.CurrentVersion AS "CurrentVersion"
	FROM dbo.Documents d LEFT JOIN dbo.Matters m ON m.Code = d.Matter LEFT JOIN dbo.DocumentClasses c ON c.Code = d.DocClass;

-- A document held in the iManage store (IMDocID set) is listed only when the store's list
-- (<IMDocs><Doc id="…"/>…</IMDocs>) names it.
CREATE OR REPLACE FUNCTION dbo.ky_NETSPGetDocumentsIM(p_matter text, p_actionid integer, p_docfolderid integer, p_imdocs text)
RETURNS SETOF dbo.DocumentList LANGUAGE sql AS $$
	SELECT * FROM dbo.DocumentList WHERE "MATTER" = p_matter
		AND (p_actionid = 0 OR "ACTIONID" = p_actionid) AND (p_docfolderid = 0 OR "DocFolderID" = p_docfolderid)
		AND (coalesce("IMDocID", '') = '' OR "IMDocID" IN (SELECT id FROM XMLTABLE('/IMDocs/Doc' PASSING (p_imdocs::xml) COLUMNS id text PATH '@id')))
$$;

-- The documents of <Docs><TR docno="n">track reference</TR>…</Docs>, in docno order; the iManage
-- list as above. The handler's privileges are taken as the caller passes them.
CREATE OR REPLACE FUNCTION dbo.ky_NETSPGetSearchDocumentsIM(p_privileges integer, p_imdocs text, p_docs text)
RETURNS SETOF dbo.DocumentList LANGUAGE sql AS $$
	SELECT l.* FROM XMLTABLE('/Docs/TR' PASSING (p_docs::xml) COLUMNS docno integer PATH '@docno', tr integer PATH '.') t
		JOIN dbo.DocumentList l ON l."TrackReference" = t.tr
		WHERE coalesce(l."IMDocID", '') = '' OR l."IMDocID" IN (SELECT id FROM XMLTABLE('/IMDocs/Doc' PASSING (p_imdocs::xml) COLUMNS id text PATH '@id'))
		ORDER BY t.docno
$$;

CREATE OR REPLACE FUNCTION dbo.ky_NETSPGetDocumentVersioning(p_trackreference integer, p_imdocid text)
RETURNS TABLE("DAVID" integer, "TrackReference" integer, "IMDocID" text, "Version" integer, "FilePath" text,
	"ShortComments" text, "Comments" text, "Timestamp" timestamp, "Handler" text, "HandlerName" text) LANGUAGE sql AS $$
	SELECT v.DAVID, v.TrackReference, v.IMDocID, v.Version, v.FilePath, v.ShortComments, v.Comments, v.Timestamp, v.Handler, h.Name
	FROM dbo.DocumentVersions v LEFT JOIN dbo.Handlers h ON h.Code = v.Handler
	WHERE v.TrackReference = p_trackreference ORDER BY v.Version DESC
$$;

CREATE OR REPLACE FUNCTION dbo.ky_NETSPDocumentAccess(p_trackreference integer, p_handler text, p_comment text)
RETURNS void LANGUAGE sql AS $$
	INSERT INTO dbo.DocumentAccess (TrackReference, Handler, Comment) VALUES (p_trackreference, p_handler, p_comment)
$$;

CREATE OR REPLACE FUNCTION dbo.ky_NETSPGetMatter(p_code text)
RETURNS TABLE("Code" text, "ClientName" text, "Description" text) LANGUAGE sql AS $$
	SELECT Code, ClientName, Description FROM dbo.Matters WHERE Code = p_code
$$;

CREATE OR REPLACE FUNCTION dbo.ky_NETSPGetHandlerPrivileges(p_handler text)
RETURNS TABLE("Privileges" integer) LANGUAGE sql AS $$
	SELECT Privileges FROM dbo.Handlers WHERE Code = p_handler
$$;

-- 004: the Office add-in (KHOfficeAddin). A case document is a row of dbo.Documents; each version's file is
-- kept in the DocumentStore folder and recorded in dbo.DocumentVersions.
CREATE TABLE IF NOT EXISTS dbo.AddinSettings (
	Name text PRIMARY KEY,
	Value text);

-- DatabaseVersion: checked by the add-in; DocumentStore: the folder of stored files; UseAzureBlobStorage: Y when
-- saves go through Evlavel instead of Office's own; SiteGuid: this site, stamped in each case document.
INSERT INTO dbo.AddinSettings (Name, Value) VALUES ('DatabaseVersion', '1'), ('DocumentStore', '/var/lib/evlavel/store'),
	('UseAzureBlobStorage', 'N'), ('SiteGuid', gen_random_uuid()::text) ON CONFLICT (Name) DO NOTHING;

CREATE OR REPLACE FUNCTION dbo.ky_NETSPGetAddinSetting(p_name text)
RETURNS TABLE("Value" text) LANGUAGE sql AS $$
	SELECT Value FROM dbo.AddinSettings WHERE Name = p_name
$$;

-- A new case document of an existing matter; no row when there is no such matter.
CREATE OR REPLACE FUNCTION dbo.ky_NETSPAddCaseDocument(p_matter text, p_document text, p_type text)
RETURNS TABLE("TrackReference" integer) LANGUAGE sql AS $$
	INSERT INTO dbo.Documents (Matter, Document, Type, DocumentSource, DocumentDate)
	SELECT Code, p_document, p_type, 'KHOfficeAddin', now() FROM dbo.Matters WHERE Code = p_matter
	RETURNING TrackReference
$$;

CREATE OR REPLACE FUNCTION dbo.ky_NETSPGetCaseDocument(p_trackreference integer)
RETURNS SETOF dbo.DocumentList LANGUAGE sql AS $$
	SELECT * FROM dbo.DocumentList WHERE "TrackReference" = p_trackreference
$$;

-- Records the stored file of a version (a new one, or the current one stored again) as the current version.
CREATE OR REPLACE FUNCTION dbo.ky_NETSPSaveDocumentVersion(p_trackreference integer, p_version integer, p_filepath text, p_handler text, p_comment text)
RETURNS TABLE("CurrentVersion" integer) LANGUAGE sql AS $$
	INSERT INTO dbo.DocumentVersions (TrackReference, Version, FilePath, ShortComments, Handler)
		VALUES (p_trackreference, p_version, p_filepath, p_comment, p_handler)
		ON CONFLICT (TrackReference, Version) DO UPDATE SET FilePath = EXCLUDED.FilePath, ShortComments = EXCLUDED.ShortComments,
			Handler = EXCLUDED.Handler, Timestamp = now();
	UPDATE dbo.Documents SET CurrentVersion = p_version, FilePath = p_filepath WHERE TrackReference = p_trackreference
		RETURNING CurrentVersion
$$;
