-- PostgreSQL schema of RALVOTRO.FRW: the tables the look-ups read, and one set-returning function
-- for each stored procedure the framework calls. Names are unquoted, so any case calls them. The
-- script can be loaded again over an existing database.

CREATE TABLE IF NOT EXISTS CyUnq (
    ID serial PRIMARY KEY,
    UnqID text NOT NULL,
    CyID text NOT NULL
);

-- The currency IDs kept for a unique ID.
CREATE OR REPLACE FUNCTION SAM_sGetCyID(p_UnqID text)
RETURNS TABLE (CyID text) LANGUAGE sql AS $$
    SELECT c.CyID FROM CyUnq c WHERE c.UnqID = p_UnqID ORDER BY c.ID
$$;

CREATE TABLE IF NOT EXISTS Draft (
    DraftID serial PRIMARY KEY,
    ScreenId text NOT NULL,
    DraftTime timestamp NOT NULL,
    DraftData text
);

-- The drafts of a screen stamped from p_FromTime to p_ToTime inclusive; the times arrive as text.
CREATE OR REPLACE FUNCTION GetDraftByDate(p_ScreenId text, p_FromTime text, p_ToTime text)
RETURNS TABLE (DraftID int, ScreenId text, DraftTime timestamp, DraftData text) LANGUAGE sql AS $$
    SELECT d.DraftID, d.ScreenId, d.DraftTime, d.DraftData FROM Draft d
    WHERE d.ScreenId = p_ScreenId AND d.DraftTime BETWEEN p_FromTime::timestamp AND p_ToTime::timestamp
    ORDER BY d.DraftTime
$$;

CREATE TABLE IF NOT EXISTS RecordKey (
    ScrID text NOT NULL,
    TblName text NOT NULL,
    MainVal text NOT NULL,
    PK_ID text NOT NULL,
    PRIMARY KEY (ScrID, TblName, MainVal)
);

-- The key of the record of a screen and table that has that main value.
CREATE OR REPLACE FUNCTION sGetPKID(p_ScrID text, p_TblName text, p_MainVal text)
RETURNS TABLE (PK_ID text) LANGUAGE sql AS $$
    SELECT r.PK_ID FROM RecordKey r
    WHERE r.ScrID = p_ScrID AND r.TblName = p_TblName AND r.MainVal = p_MainVal
$$;

CREATE TABLE IF NOT EXISTS History (
    HistID serial PRIMARY KEY,
    PK_ID text NOT NULL,
    ChangedBy text,
    ChangedOn timestamp NOT NULL DEFAULT now(),
    Detail text
);

-- The history rows of a record key, oldest first.
CREATE OR REPLACE FUNCTION SAM_SGETHIST(p_PK_ID text)
RETURNS TABLE (HistID int, PK_ID text, ChangedBy text, ChangedOn timestamp, Detail text) LANGUAGE sql AS $$
    SELECT h.HistID, h.PK_ID, h.ChangedBy, h.ChangedOn, h.Detail FROM History h
    WHERE h.PK_ID = p_PK_ID ORDER BY h.HistID
$$;

-- A reference-number sequence. A null MaxVal means no maximum.
CREATE TABLE IF NOT EXISTS SeqInit (
    Purpose text NOT NULL,
    StartVal int NOT NULL,
    currentVal int NOT NULL DEFAULT 0,
    prefix text,
    sufix text,
    IncrBy int NOT NULL DEFAULT 1,
    MaxVal int,
    Location text NOT NULL DEFAULT '',
    PRIMARY KEY (Purpose, Location)
);

-- The sequence of a purpose and location, its columns in the order GetNextValue reads them.
CREATE OR REPLACE FUNCTION SeqInit_GetCurrentValue(p_Purpose text, p_Location text)
RETURNS TABLE (Purpose text, StartVal int, currentVal int, prefix text, sufix text, IncrBy int, MaxVal int, Location text)
LANGUAGE sql AS $$
    SELECT s.Purpose, s.StartVal, s.currentVal, s.prefix, s.sufix, s.IncrBy, s.MaxVal, s.Location FROM SeqInit s
    WHERE s.Purpose = p_Purpose AND s.Location = p_Location
$$;

CREATE TABLE IF NOT EXISTS Signature (
    SignID serial PRIMARY KEY,
    CustID text NOT NULL,
    AccID text NOT NULL DEFAULT '',
    SignImage bytea,
    Remarks text
);

-- A customer's signatures; of that account only where p_AccID is not empty.
CREATE OR REPLACE FUNCTION GET_SIGNATURE(p_CustID text, p_AccID text)
RETURNS TABLE (SignID int, CustID text, AccID text, SignImage bytea, Remarks text) LANGUAGE sql AS $$
    SELECT s.SignID, s.CustID, s.AccID, s.SignImage, s.Remarks FROM Signature s
    WHERE s.CustID = p_CustID AND (coalesce(p_AccID, '') = '' OR s.AccID = p_AccID)
    ORDER BY s.SignID
$$;
