-- Stand-in for the framework's own stores: pending-approval entries, drafts, sequences and the
-- per-menu approval setting, used by stubs/TTUnAuthorized.vb, DAL_Draft.vb, DAComCon_SeqCreator.vb.
CREATE TABLE "TT_tUnAuth" (
    "HDU_PK_ID" serial PRIMARY KEY,
    "MnuID" varchar(20) NOT NULL,
    "KeyVal" varchar(200) NOT NULL,
    "BrID" varchar(10),
    "DispFld" varchar(200),
    "XmlStr" text NOT NULL,
    "CrtdBy" varchar(20),
    "CrtdDt" varchar(30)
);
CREATE TABLE "TT_tDraft" (
    "HDU_PK_ID" serial PRIMARY KEY,
    "MnuID" varchar(20) NOT NULL,
    "KeyVal" varchar(200) NOT NULL,
    "BrID" varchar(10),
    "DispFld" varchar(200),
    "XmlStr" text NOT NULL,
    "CrtdBy" varchar(20),
    "CrtdDt" varchar(30)
);
CREATE TABLE "TT_tSeq" (
    "Purpose" varchar(50) PRIMARY KEY,
    "NextVal" bigint NOT NULL DEFAULT 1
);
-- A menu listed here with "ApprvReq" 'Y' sends its changes for approval; any other is saved at once.
CREATE TABLE "TT_tMnuApprv" (
    "MnuID" varchar(20) PRIMARY KEY,
    "ApprvReq" char(1) NOT NULL DEFAULT 'Y'
);
