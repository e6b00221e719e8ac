-- Schema of data.mdb, the database AccessProvider reads and writes (Local and Server mode).
-- Where Jet/OLE DB is missing, the stand-in in stubs/OleDb opens data.mdb as SQLite:
--   sqlite3 data.mdb < data.sql
-- Dates are yyyy/MM/dd (Shamsi) text, and so are codes, phone numbers and other digit strings.

-- Cases. id is given by the program (MAX(id)+1, from 1001).
CREATE TABLE table1 (
  id INTEGER PRIMARY KEY,
  sex TEXT, nam TEXT, namkha TEXT, namped TEXT, codemeli TEXT, gserial TEXT,
  tavalod TEXT, sadere TEXT, mobil TEXT, telvahed TEXT, telmanzel TEXT,
  shenas TEXT, se1 TEXT, se2 TEXT, se3 TEXT, khedmat TEXT, tahol TEXT, ttahol TEXT, tahsil TEXT,
  bimeh TEXT, codebime TEXT, melk TEXT, advahed TEXT, pevahed TEXT, codeposti TEXT,
  namvahed TEXT, sabti TEXT, metr TEXT, tatil TEXT, maskan TEXT, admanzel TEXT, pemanzel TEXT,
  vazyat TEXT, raste TEXT, codeshogl TEXT, noepar TEXT, daraje TEXT, barcode TEXT,
  shenase TEXT, etebar TEXT, egdam TEXT, sodor TEXT, engeza TEXT, shakhs TEXT,
  companyname TEXT, companyid TEXT, noepelak TEXT, sokht TEXT, nosokht TEXT,
  model TEXT, tip TEXT, vin TEXT, motor TEXT, shasi TEXT, serial TEXT,
  tozih TEXT,
  bedehkar INTEGER DEFAULT 0,
  sent INTEGER DEFAULT 0,
  mark TEXT
);

-- Job categories.
CREATE TABLE raste (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  raste TEXT, code TEXT, noepar TEXT
);

-- Partners (sharik) and other persons (mobasher) of a case; id holds the case id.
CREATE TABLE sharik (
  id0 INTEGER PRIMARY KEY AUTOINCREMENT,
  id TEXT, semat TEXT, sex TEXT, tahsil TEXT, nam TEXT, namkha TEXT, namped TEXT, sadere TEXT,
  se3 TEXT, codemeli TEXT, shenas TEXT, se1 TEXT, se2 TEXT, mobil TEXT, telmanzel TEXT, tavalod TEXT
);

CREATE TABLE mobasher (
  id0 INTEGER PRIMARY KEY AUTOINCREMENT,
  id TEXT, semat TEXT, sex TEXT, tahsil TEXT, nam TEXT, namkha TEXT, namped TEXT, sadere TEXT,
  se3 TEXT, codemeli TEXT, shenas TEXT, se1 TEXT, se2 TEXT, mobil TEXT, telmanzel TEXT, tavalod TEXT
);

-- Letters. id is digit text given by the program (from 1001); parvande is the case id.
CREATE TABLE andikator (
  id TEXT PRIMARY KEY,
  [date] TEXT, tarikh TEXT, sr TEXT, shomare TEXT, saheb TEXT, mozo TEXT,
  username TEXT, template TEXT, picname TEXT, matn TEXT, parvande TEXT
);

-- Ledger of a case; code is the case id.
CREATE TABLE hesabaza (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  code INTEGER, [name] TEXT, sharh TEXT, [user] TEXT,
  bedehkar INTEGER, bestankar INTEGER, [date] TEXT
);
