-- Sample data for the example's request files: branch 001, product HL, an NPA account A1 to
-- file with an ARC, an NPA account O1 to settle, a filed account D1 for its decree, and what
-- their screens read.
INSERT INTO "SAM_tBrMst" VALUES ('001', 'Main branch');
INSERT INTO "SAM_tProductMst" VALUES ('001', 'HL', 'Housing loan');
INSERT INTO "LON_tAcctMst" ("BrID", "PrdID", "AcctID", "CusID", "AssetClass", "NPADate", "NPAClass") VALUES
    ('001', 'HL', 'A1', 'C1', 'N', '2026-03-31', 'SS'), ('001', 'HL', 'O1', 'C2', 'N', '2026-06-30', 'SS'),
    ('001', 'HL', 'D1', 'C3', 'N', '2025-12-31', 'D1');
INSERT INTO "LON_tAcctBaln" VALUES ('001', 'HL', 'A1', 250000, 240000, 9000, 1000, 0),
    ('001', 'HL', 'O1', 90000, 80000, 9000, 1000, 2500), ('001', 'HL', 'D1', 400000, 380000, 15000, 5000, 0);
INSERT INTO "LON_tAcctIRDetl" VALUES ('001', 'HL', 'O1', '2026-01-01', 9.5, 9), ('001', 'HL', 'D1', '2026-01-01', 9.5, 9),
    ('001', 'HL', 'D1', '2026-11-01', 10.25, 9.75);
INSERT INTO "LON_tInstEnt" VALUES ('001', 'HL', 'D1', 500000, '2030-03-31', 'M', 'Y');
INSERT INTO "LON_tAcctDues" VALUES ('001', 'HL', 'D1', 'PRN', 'Principal', 1, '2026-10-05', 100),
    ('001', 'HL', 'D1', 'PRN', 'Principal', 1, '2026-12-05', 80), ('001', 'HL', 'D1', 'INT', 'Interest', 2, '2026-11-05', 30);
INSERT INTO "SAM_tOprtnMst" VALUES ('OP1COL', 'COLLECTION', 'HL'), ('OP3CLS', 'CLOSURE', 'HL');
INSERT INTO "SAM_tChrgMst" ("SetlmntType", "PrdID", "OptnTypeID", "GLHeadName", "ChrgAmt", "EffFrom") VALUES ('BCSH', 'HL', 'CHG', 'Legal charges', 250, '2026-01-01');
INSERT INTO "ARC_tFileDetl" ("ARCCode", "BrID", "ARCDt", "PrdID", "ARCAmount", "AcctID") VALUES ('ARCIL', '001', '2026-10-01', 'HL', 400000, 'D1');
INSERT INTO "SAM_tGLHead" VALUES ('GL01', 'ARC receivable');
INSERT INTO "SAM_tListItem" VALUES ('ARCCode', NULL, NULL, 'ARCIL', 'ARCIL Ltd', 1);
INSERT INTO "SAM_tScrSetting" VALUES ('ARC01', 'Y');
INSERT INTO "TT_tSeq" VALUES ('DecreeNo', 1);
