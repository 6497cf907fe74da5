-- Schema of the deposits module on SQLite. DAComCon runs this file whenever a database's
-- user_version is not this file's stamp, so every statement must be safe to run again.
-- Audit columns of master tables: Approve, Reject, SendToEdit (Y/N), CrtdBy, CrtdDt, LstModBy,
-- LstModDt, LstApprvdBy, LstApprvdDt. A table's history table is its name with _H: HDU_PK_ID
-- names a history row and LnkID ties the rows of one change together.

-- Framework ------------------------------------------------------------------------------
-- Menus; IsApprReq = 'Y' puts the menu's saves through a checker.
CREATE TABLE IF NOT EXISTS FRW_tMenuMst (MnuID TEXT PRIMARY KEY, MnuDesc TEXT, IsApprReq TEXT NOT NULL DEFAULT 'N');
-- The maker-checker queue: one pending change per menu and record key.
CREATE TABLE IF NOT EXISTS FRW_tUnAuth (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, MnuID TEXT, ScrMnVal TEXT, OprBrID TEXT, DispFld TEXT, ScrXML TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS FRW_tDraft (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, MnuID TEXT, ScrMnVal TEXT, OprBrID TEXT, DispFld TEXT, ScrXML TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT);
-- Last number given per purpose and branch.
CREATE TABLE IF NOT EXISTS ADM_tSeqNos (Purpose TEXT, BrID TEXT, LastVal INTEGER, PRIMARY KEY (Purpose, BrID));
-- Dropdown lists: the SELECT of each purpose; its parameters are bound by name.
CREATE TABLE IF NOT EXISTS FRW_tListItem (Purpose TEXT PRIMARY KEY, ListSql TEXT);
INSERT OR REPLACE INTO FRW_tListItem VALUES ('UNAUTH', 'SELECT HDU_PK_ID, MnuID, ScrMnVal, OprBrID, CrtdBy, CrtdDt FROM FRW_tUnAuth ORDER BY HDU_PK_ID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('DRAFT', 'SELECT HDU_PK_ID, MnuID, ScrMnVal, OprBrID, CrtdBy, CrtdDt FROM FRW_tDraft ORDER BY HDU_PK_ID');

-- Deposit products (OM_ProductEntity) ------------------------------------------------------
CREATE TABLE IF NOT EXISTS SAM_tProductMst (PrdID TEXT PRIMARY KEY, InterPrdId TEXT, PrdDesc TEXT, PrdShortDesc TEXT, PrdTopLvl TEXT, PrdGrpID TEXT, PrdGLHeadID TEXT, CyID TEXT,
  IsReqMinIntDue TEXT, MinIntDueDay NUMERIC, IsReqMonthBaln TEXT, MonthBalnDays NUMERIC,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tProductMst_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, PrdID TEXT, InterPrdId TEXT, PrdDesc TEXT, PrdShortDesc TEXT, PrdTopLvl TEXT, PrdGrpID TEXT, PrdGLHeadID TEXT, CyID TEXT,
  IsReqMinIntDue TEXT, MinIntDueDay NUMERIC, IsReqMonthBaln TEXT, MonthBalnDays NUMERIC,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tPrdParams (PrdID TEXT PRIMARY KEY, IsMinBaln TEXT, MinBalnAmt NUMERIC, IsDecimalReq TEXT, IsMaturityReq TEXT, IsDDCReq TEXT, IsODAllowed TEXT,
  PerdAllowOverride TEXT, LnPeriodMns NUMERIC, LnPeriodDays NUMERIC,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tPrdParams_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, PrdID TEXT, IsMinBaln TEXT, MinBalnAmt NUMERIC, IsDecimalReq TEXT, IsMaturityReq TEXT, IsDDCReq TEXT, IsODAllowed TEXT,
  PerdAllowOverride TEXT, LnPeriodMns NUMERIC, LnPeriodDays NUMERIC,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
-- Product-level interest parameters (clsintparam, level "P"); each value has an AllowOverride flag ('True'/'False').
CREATE TABLE IF NOT EXISTS SAM_tPrdIntParam (PrdID TEXT PRIMARY KEY, IntRateType TEXT, IntCalcType TEXT, IntCmpFreq TEXT, IntCmpFreqType TEXT, IntCrFreq TEXT, IntCrFreqType TEXT,
  PreClsDedCalcType TEXT, IntRepayFreq TEXT, IntRepayFreqType TEXT, IntRepayType TEXT, IntCapFreq TEXT, IntCapFreqType TEXT, IntAccrFreq TEXT, IntAccrFreqType TEXT, IntDueFreq TEXT, IntDueFreqType TEXT,
  IRTAllowOverride TEXT, ICTAllowOverride TEXT, ICmpFAllowOverride TEXT, ICmpFTAllowOverride TEXT, ICFAllowOverride TEXT, ICFTAllowOverride TEXT, PDCTAllowOverride TEXT, IRFAllowOverride TEXT,
  IRFTAllowOverride TEXT, IRepTAllowOverride TEXT, ICapFAllowOverride TEXT, ICapFTAllowOverride TEXT, IAFAllowOverride TEXT, IAFTAllowOverride TEXT, IDFAllowOverride TEXT, IDFTAllowOverride TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tPrdIntParam_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, PrdID TEXT, IntRateType TEXT, IntCalcType TEXT, IntCmpFreq TEXT, IntCmpFreqType TEXT, IntCrFreq TEXT, IntCrFreqType TEXT,
  PreClsDedCalcType TEXT, IntRepayFreq TEXT, IntRepayFreqType TEXT, IntRepayType TEXT, IntCapFreq TEXT, IntCapFreqType TEXT, IntAccrFreq TEXT, IntAccrFreqType TEXT, IntDueFreq TEXT, IntDueFreqType TEXT,
  IRTAllowOverride TEXT, ICTAllowOverride TEXT, ICmpFAllowOverride TEXT, ICmpFTAllowOverride TEXT, ICFAllowOverride TEXT, ICFTAllowOverride TEXT, PDCTAllowOverride TEXT, IRFAllowOverride TEXT,
  IRFTAllowOverride TEXT, IRepTAllowOverride TEXT, ICapFAllowOverride TEXT, ICapFTAllowOverride TEXT, IAFAllowOverride TEXT, IAFTAllowOverride TEXT, IDFAllowOverride TEXT, IDFTAllowOverride TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
INSERT OR REPLACE INTO FRW_tListItem VALUES ('PrdTopLvl', 'SELECT PrdID, PrdDesc FROM SAM_tProductMst WHERE Approve = ''Y'' ORDER BY PrdID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('PrdHist', 'SELECT HDU_PK_ID, PrdID, PrdDesc, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt FROM SAM_tProductMst_H ORDER BY HDU_PK_ID');

-- Product charges (OM_ProdCharges) ---------------------------------------------------------
-- The charge master of the charges module, in its plainest form (its rows are put in as other modules' data).
CREATE TABLE IF NOT EXISTS SAM_tChargeMst (ChrgID TEXT PRIMARY KEY, ChargeName TEXT);
-- A product's charge set per currency and charge, numbered PrdChrgID (sequence CHRGID), and its slab rows.
CREATE TABLE IF NOT EXISTS SAM_tPrdChrgHdr (PrdID TEXT, CyID TEXT, ChrgID TEXT, PrdChrgID TEXT UNIQUE, DurSlabType TEXT, AmtSlabType TEXT, PercSlabType TEXT, Allowoverride TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (PrdID, CyID, ChrgID));
CREATE TABLE IF NOT EXISTS SAM_tPrdChrgHdr_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, PrdID TEXT, CyID TEXT, ChrgID TEXT, PrdChrgID TEXT, DurSlabType TEXT, AmtSlabType TEXT, PercSlabType TEXT, Allowoverride TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tPrdChrgDETL (PKID INTEGER PRIMARY KEY AUTOINCREMENT, PrdChrgID TEXT, DurSlab TEXT, AmtSlab TEXT, PerSlab TEXT, ChrgAmt NUMERIC);
CREATE TABLE IF NOT EXISTS SAM_tPrdChrgDETL_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, PKID INTEGER, PrdChrgID TEXT, DurSlab TEXT, AmtSlab TEXT, PerSlab TEXT, ChrgAmt NUMERIC);
INSERT OR REPLACE INTO FRW_tListItem VALUES ('ChrgID', 'SELECT ChrgID, ChargeName FROM SAM_tChargeMst ORDER BY ChrgID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('PrdChrgHist', 'SELECT HDU_PK_ID, PrdID, CyID, ChrgID, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt FROM SAM_tPrdChrgHdr_H ORDER BY HDU_PK_ID');
