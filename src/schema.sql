-- Tables of the screens (PostgreSQL). Identifiers are quoted in the mixed case the screens use,
-- so the DataSets that come back carry the screens' names.

-- Masters shared by the screens
CREATE TABLE "SAM_tBrMst" (
    "BrID" varchar(10) PRIMARY KEY,
    "BrName" varchar(100) NOT NULL
);
CREATE TABLE "SAM_tProductMst" (
    "BrID" varchar(10) NOT NULL REFERENCES "SAM_tBrMst",
    "PrdID" varchar(10) NOT NULL,
    "PrdName" varchar(100) NOT NULL,
    PRIMARY KEY ("BrID", "PrdID")
);
-- A loan account; "AssetClass" 'N' marks a non-performing asset (NPA).
CREATE TABLE "LON_tAcctMst" (
    "BrID" varchar(10) NOT NULL,
    "PrdID" varchar(10) NOT NULL,
    "AcctID" varchar(20) NOT NULL,
    "CusID" varchar(20),
    "AssetClass" char(1) NOT NULL DEFAULT 'S',
    "AcctStatus" char(1) NOT NULL DEFAULT 'A', -- 'A' active, 'C' closed, 'F' frozen
    "NPADate" date,
    "NPAClass" varchar(10),
    PRIMARY KEY ("BrID", "PrdID", "AcctID"),
    FOREIGN KEY ("BrID", "PrdID") REFERENCES "SAM_tProductMst"
);
CREATE TABLE "LON_tAcctBaln" (
    "BrID" varchar(10) NOT NULL,
    "PrdID" varchar(10) NOT NULL,
    "AcctID" varchar(20) NOT NULL,
    "TotOS" numeric(18, 2) NOT NULL DEFAULT 0,
    "PrincipalDue" numeric(18, 2) NOT NULL DEFAULT 0,
    "InterestDue" numeric(18, 2) NOT NULL DEFAULT 0,
    "OtherDues" numeric(18, 2) NOT NULL DEFAULT 0,
    "Collection" numeric(18, 2) NOT NULL DEFAULT 0,
    PRIMARY KEY ("BrID", "PrdID", "AcctID"),
    FOREIGN KEY ("BrID", "PrdID", "AcctID") REFERENCES "LON_tAcctMst"
);
-- Rate history of an account: the rate from "EffDt" on.
CREATE TABLE "LON_tAcctIRDetl" (
    "BrID" varchar(10) NOT NULL,
    "PrdID" varchar(10) NOT NULL,
    "AcctID" varchar(20) NOT NULL,
    "EffDt" date NOT NULL,
    "ROI" numeric(6, 2) NOT NULL,
    "NETROI" numeric(6, 2) NOT NULL,
    PRIMARY KEY ("BrID", "PrdID", "AcctID", "EffDt"),
    FOREIGN KEY ("BrID", "PrdID", "AcctID") REFERENCES "LON_tAcctMst"
);
CREATE TABLE "SAM_tGLHead" (
    "GLHeadId" varchar(20) PRIMARY KEY,
    "GLHeadName" varchar(100) NOT NULL
);
-- Drop-down items by purpose; a NULL menu or branch serves every one.
CREATE TABLE "SAM_tListItem" (
    "Purpose" varchar(50) NOT NULL,
    "MnuID" varchar(20),
    "BrID" varchar(10),
    "ItemValue" varchar(50) NOT NULL,
    "ItemText" varchar(200) NOT NULL,
    "SortOrd" integer NOT NULL DEFAULT 0
);
-- Per-screen setting: "KeepHist" 'Y' writes a history row with every approved change.
CREATE TABLE "SAM_tScrSetting" (
    "ScrID" varchar(20) PRIMARY KEY,
    "KeepHist" char(1) NOT NULL DEFAULT 'N'
);

-- ARC filing of an NPA account (OM_ARCFiling); the screen reads BrID, PrdID and AcctID at
-- positions 1, 3 and 5.
CREATE TABLE "ARC_tFileDetl" (
    "ARCCode" varchar(20),
    "BrID" varchar(10) NOT NULL,
    "ARCDt" date,
    "PrdID" varchar(10) NOT NULL,
    "ARCAmount" numeric(18, 2),
    "AcctID" varchar(20) NOT NULL,
    "GLHeadId" varchar(20),
    "Remarks" varchar(200),
    "RecModifiedStatus" char(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(20),
    "CrtdDt" varchar(30),
    "LstModBy" varchar(20),
    "LstModDt" varchar(30),
    "DecreeDt" date,
    "EPNo" varchar(30),
    "EPDt" date,
    "ARCStatus" varchar(20),
    "LstApprvdBy" varchar(20),
    "LstApprvdDt" varchar(30),
    PRIMARY KEY ("BrID", "PrdID", "AcctID"),
    FOREIGN KEY ("BrID", "PrdID", "AcctID") REFERENCES "LON_tAcctMst"
);
CREATE TABLE "ARC_tFileDetlHist" (
    "HDU_PK_ID" serial PRIMARY KEY,
    "ARCCode" varchar(20),
    "BrID" varchar(10) NOT NULL,
    "ARCDt" date,
    "PrdID" varchar(10) NOT NULL,
    "ARCAmount" numeric(18, 2),
    "AcctID" varchar(20) NOT NULL,
    "GLHeadId" varchar(20),
    "Remarks" varchar(200),
    "HistBy" varchar(20),
    "HistDt" varchar(30)
);

-- One-time settlement of a loan account (OM_OTSDetail).
CREATE TABLE "OTS_tAcctDetl" (
    "BrID" varchar(10) NOT NULL,
    "PrdID" varchar(10) NOT NULL,
    "AcctID" varchar(20) NOT NULL,
    "DateCutoff" date,
    "NPADt" date,
    "ROII" numeric(6, 2),
    "NPAC" varchar(10),
    "OTint" numeric(18, 2),
    "OTAmRec" numeric(18, 2),
    "coll" numeric(18, 2),
    "RecStatus" char(1) NOT NULL DEFAULT 'N',
    "RecModifiedStatus" char(1) NOT NULL DEFAULT 'N',
    "SendToEdit" char(1) NOT NULL DEFAULT 'N',
    "CrtdBy" varchar(20),
    "CrtdDt" varchar(30),
    "LstModBy" varchar(20),
    "LstModDt" varchar(30),
    "LstApprvdBy" varchar(20),
    "LstApprvdDt" varchar(30),
    PRIMARY KEY ("BrID", "PrdID", "AcctID"),
    FOREIGN KEY ("BrID", "PrdID", "AcctID") REFERENCES "LON_tAcctMst"
);
CREATE TABLE "OTS_tAcctDetlHist" (
    "HDU_PK_ID" serial PRIMARY KEY,
    "BrID" varchar(10) NOT NULL,
    "PrdID" varchar(10) NOT NULL,
    "AcctID" varchar(20) NOT NULL,
    "DateCutoff" date,
    "NPADt" date,
    "ROII" numeric(6, 2),
    "NPAC" varchar(10),
    "OTint" numeric(18, 2),
    "OTAmRec" numeric(18, 2),
    "coll" numeric(18, 2),
    "HistBy" varchar(20),
    "HistDt" varchar(30)
);

-- Decree details of a filed account (OM_ARCDecreeDetails): one marking row a save, approval,
-- rejection or deletion, with its status flags; the decree fields of an effective entry
-- ("EntryStatus" 'Y', but not an MC waiting for approval) are written into ARC_tFileDetl too.
CREATE TABLE "ARC_tDecreeMark" (
    "HDU_PK_ID" serial PRIMARY KEY,
    "BrID" varchar(10) NOT NULL,
    "PrdID" varchar(10) NOT NULL,
    "AcctID" varchar(20) NOT NULL,
    "DecreeDt" date,
    "EPNo" varchar(30),
    "EPDt" date,
    "ARCStatus" varchar(20),
    "EntryStatus" char(1) NOT NULL,
    "ApprStatus" char(1) NOT NULL,
    "ApprNum" integer NOT NULL,
    "MrkMode" varchar(5),
    "MrkBy" varchar(20),
    "MrkDt" varchar(30)
);
-- Instalment terms of a loan account.
CREATE TABLE "LON_tInstEnt" (
    "BrID" varchar(10) NOT NULL,
    "PrdID" varchar(10) NOT NULL,
    "AcctID" varchar(20) NOT NULL,
    "LnAmt" numeric(18, 2) NOT NULL,
    "ExpiryDt" date,
    "DmdFrq" char(1) NOT NULL DEFAULT 'M', -- 'N' no demand schedule
    "DmdStarted" char(1) NOT NULL DEFAULT 'N',
    PRIMARY KEY ("BrID", "PrdID", "AcctID"),
    FOREIGN KEY ("BrID", "PrdID", "AcctID") REFERENCES "LON_tAcctMst"
);
-- Business operations, their type (DISBURSEMENT, COLLECTION, CLOSURE, ...) and product.
CREATE TABLE "SAM_tOprtnMst" (
    "OprID" varchar(20) PRIMARY KEY,
    "OprtnType" varchar(20) NOT NULL,
    "PrdID" varchar(10) NOT NULL
);
-- Dues of an account by head, in the order a repayment is apportioned to them ("ApprOrd").
CREATE TABLE "LON_tAcctDues" (
    "BrID" varchar(10) NOT NULL,
    "PrdID" varchar(10) NOT NULL,
    "AcctID" varchar(20) NOT NULL,
    "OptnTypeID" varchar(20) NOT NULL,
    "GLHeadName" varchar(100) NOT NULL,
    "ApprOrd" integer NOT NULL,
    "DueDt" date NOT NULL,
    "DueAmt" numeric(18, 2) NOT NULL,
    FOREIGN KEY ("BrID", "PrdID", "AcctID") REFERENCES "LON_tAcctMst"
);
-- Charges by settlement type and product, from "EffFrom" on.
CREATE TABLE "SAM_tChrgMst" (
    "ChrgID" serial PRIMARY KEY,
    "SetlmntType" varchar(10) NOT NULL,
    "PrdID" varchar(10) NOT NULL,
    "OptnTypeID" varchar(20) NOT NULL,
    "GLHeadName" varchar(100) NOT NULL,
    "ChrgAmt" numeric(18, 2) NOT NULL,
    "EffFrom" date NOT NULL
);
