-- Schema of the deposits module on SQLite. DAComCon runs this file whenever a database's
-- user_version is not this file's stamp, so every statement must be safe to run again.
-- Audit columns of master tables: Approve, Reject, SendToEdit (Y/N), CrtdBy, CrtdDt, LstModBy,
-- LstModDt, LstApprvdBy, LstApprvdDt. A table's history table is its name with _H: HDU_PK_ID
-- names a history row and LnkID ties the rows of one change together.

-- Framework ------------------------------------------------------------------------------
-- Menus; IsApprReq = 'Y' puts the menu's saves through a checker. An account-opening menu names its
-- product (PrdID) and the screen that serves it (ScrID); the screen's group is its products' PrdGrpID.
CREATE TABLE IF NOT EXISTS FRW_tMenuMst (MnuID TEXT PRIMARY KEY, MnuDesc TEXT, IsApprReq TEXT NOT NULL DEFAULT 'N', PrdID TEXT, ScrID TEXT);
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
-- Interest-rate tables and special rates (OM_PrdIRDetl, OM_FRWprdIRDetl, OM_SplRateDetl) ----------------
-- A product's rate table: one header per product, currency, rate type (IRType; CRDT = credit interest) and
-- effective date, naming its slab types and its IRID (sequence "IRID"). Its slab rows (tied by IRID) each give
-- the rate IntRate (% a year) for amounts AmtFrom..AmtTo kept DurFromMns months DurFromDays days up to
-- DurToMns months DurToDays days. The rate of a date is the approved header with the latest EffDate not after it.
CREATE TABLE IF NOT EXISTS SAM_tPrdIRHdr (PrdID TEXT, CyID TEXT, IRType TEXT, EffDate TEXT, IRID TEXT, DurSlabType TEXT, AmtSlabType TEXT, PerSlabType TEXT, IsRevActLvl TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (PrdID, CyID, IRType, EffDate));
CREATE TABLE IF NOT EXISTS SAM_tPrdIRHdr_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, PrdID TEXT, CyID TEXT, IRType TEXT, EffDate TEXT, IRID TEXT, DurSlabType TEXT, AmtSlabType TEXT, PerSlabType TEXT, IsRevActLvl TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tPrdIRDetl (PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, IRID TEXT, AmtFrom NUMERIC, AmtTo NUMERIC, DurFromMns NUMERIC, DurFromDays NUMERIC, DurToMns NUMERIC, DurToDays NUMERIC, IntRate NUMERIC);
CREATE TABLE IF NOT EXISTS SAM_tPrdIRDetl_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, PK_ID INTEGER, IRID TEXT, AmtFrom NUMERIC, AmtTo NUMERIC, DurFromMns NUMERIC, DurFromDays NUMERIC, DurToMns NUMERIC, DurToDays NUMERIC, IntRate NUMERIC);
-- The same rate tables kept per reference, borrower and claim (OM_FRWprdIRDetl).
CREATE TABLE IF NOT EXISTS Ref_tFRWPrdIRHdr (RefID TEXT, BorrwID TEXT, ClaimNo TEXT, CyID TEXT, IRType TEXT, EffDate TEXT, IRID TEXT, DurSlabType TEXT, AmtSlabType TEXT, PerSlabType TEXT, IsRevActLvl TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (RefID, BorrwID, ClaimNo, CyID, IRType, EffDate));
CREATE TABLE IF NOT EXISTS Ref_tFRWPrdIRHdr_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, RefID TEXT, BorrwID TEXT, ClaimNo TEXT, CyID TEXT, IRType TEXT, EffDate TEXT, IRID TEXT, DurSlabType TEXT, AmtSlabType TEXT, PerSlabType TEXT, IsRevActLvl TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS Ref_tFRWPrdIRDetl (PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, IRID TEXT, AmtFrom NUMERIC, AmtTo NUMERIC, DurFromMns NUMERIC, DurFromDays NUMERIC, DurToMns NUMERIC, DurToDays NUMERIC, IntRate NUMERIC);
CREATE TABLE IF NOT EXISTS Ref_tFRWPrdIRDetl_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, PK_ID INTEGER, IRID TEXT, AmtFrom NUMERIC, AmtTo NUMERIC, DurFromMns NUMERIC, DurFromDays NUMERIC, DurToMns NUMERIC, DurToDays NUMERIC, IntRate NUMERIC);
-- Special-rate names (the special-rate master's rows, put in directly) and a product's special rates: SplRate
-- (% a year) is added to the slab rate for accounts of the special rate SplRateID from EffDate on; SRID from
-- sequence "SRID"; a rate that is not a parent (IsParent 'N') names its top-level rate in SplRateTopLvl.
CREATE TABLE IF NOT EXISTS SAM_tSplRateMst (SplRateID TEXT PRIMARY KEY, SplRateName TEXT);
CREATE TABLE IF NOT EXISTS SAM_tPrdSPLRates (SRID TEXT, PrdID TEXT, SplRateID TEXT, EffDate TEXT, IsParent TEXT, SplRateTopLvl TEXT, SplRate NUMERIC,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (PrdID, SplRateID, EffDate));
CREATE TABLE IF NOT EXISTS SAM_tPrdSPLRates_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, SRID TEXT, PrdID TEXT, SplRateID TEXT, EffDate TEXT, IsParent TEXT, SplRateTopLvl TEXT, SplRate NUMERIC,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
INSERT OR REPLACE INTO FRW_tListItem VALUES ('SplRateID', 'SELECT SplRateID, SplRateName FROM SAM_tSplRateMst ORDER BY SplRateID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('PrdIRHist', 'SELECT HDU_PK_ID, PrdID, CyID, IRType, EffDate, LstApprvdBy, LstApprvdDt FROM SAM_tPrdIRHdr_H ORDER BY HDU_PK_ID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('FRWPrdIRHist', 'SELECT HDU_PK_ID, RefID, BorrwID, ClaimNo, CyID, IRType, EffDate, LstApprvdBy, LstApprvdDt FROM Ref_tFRWPrdIRHdr_H ORDER BY HDU_PK_ID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('SplRateHist', 'SELECT HDU_PK_ID, PrdID, SplRateID, EffDate, SplRate, LstApprvdBy, LstApprvdDt FROM SAM_tPrdSPLRates_H ORDER BY HDU_PK_ID');

-- Deposit account opening (OM_DepAcctCreation) ---------------------------------------------------
-- Branches and customers belong to other modules and are only read here: their rows are put in directly.
CREATE TABLE IF NOT EXISTS ADM_tBranchMst (BrID TEXT PRIMARY KEY, BrName TEXT);
CREATE TABLE IF NOT EXISTS CUS_tCusMst (BrID TEXT, CusID TEXT, MemLName TEXT, DOB TEXT, PANNo TEXT, PRIMARY KEY (BrID, CusID));
-- Addresses (DAL_Address) by PURPOSE: Cus (ID = CusID), NOM (ID = NominID), DepCus (an account's own, ID =
-- BrID|PrdID|AcctID, SUBID 1). The history keeps the authorised rows each authorised change replaced, LnkID
-- numbering the versions of one PURPOSE and ID.
CREATE TABLE IF NOT EXISTS SAM_tAddDetl (PURPOSE TEXT, ID TEXT, SUBID TEXT, AddTypeID TEXT, Addr1 TEXT, Addr2 TEXT, Addr3 TEXT, City TEXT, State TEXT, PinCode TEXT, Country TEXT, Phone TEXT, EMail TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tAddDetl_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, PURPOSE TEXT, ID TEXT, SUBID TEXT, AddTypeID TEXT, Addr1 TEXT, Addr2 TEXT, Addr3 TEXT, City TEXT, State TEXT, PinCode TEXT, Country TEXT, Phone TEXT, EMail TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
-- The account master (key BrID, PrdID, AcctID; number from sequence PrdID per branch) and its links:
-- the guardian of a minor's account, the nominees (nominee master by NominID, sequence "NOM"; the
-- account's links; a minor nominee's guardian), the charges. History: the authorised state each
-- authorised change replaced, one LnkID (sequence "HISLNK") per change.
CREATE TABLE IF NOT EXISTS DEP_tDepAcctMst (BrID TEXT, PrdID TEXT, AcctID TEXT, AcctBrID TEXT, AcctCyID TEXT, CusID TEXT, AccType TEXT, ApplntLName TEXT, AltID TEXT, DepDt TEXT, DepEffDt TEXT,
  PerdMnth NUMERIC, PerdDays NUMERIC, DepAmt NUMERIC, InstallAmt NUMERIC, MatAmt NUMERIC, MatDt TEXT, IntDev TEXT, IntDevPerc NUMERIC, PrdSplRateID TEXT, AutoRenwl TEXT, onMaturity TEXT,
  AcctLvlAddr TEXT, PayModeID TEXT, SplAcctType TEXT, NoofAllowPersn NUMERIC, DDCNo TEXT, AreaCd TEXT, SettlemntPur TEXT, DeliveryMode TEXT, Remarks TEXT,
  Freezed TEXT, FreezedDt TEXT, OldAcctID TEXT, OldPrdID TEXT, RenwlPenalAmt NUMERIC, IsODReq TEXT, ODInterest NUMERIC,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS DEP_tDepAcctMst_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, AcctBrID TEXT, AcctCyID TEXT, CusID TEXT, AccType TEXT, ApplntLName TEXT, AltID TEXT, DepDt TEXT, DepEffDt TEXT,
  PerdMnth NUMERIC, PerdDays NUMERIC, DepAmt NUMERIC, InstallAmt NUMERIC, MatAmt NUMERIC, MatDt TEXT, IntDev TEXT, IntDevPerc NUMERIC, PrdSplRateID TEXT, AutoRenwl TEXT, onMaturity TEXT,
  AcctLvlAddr TEXT, PayModeID TEXT, SplAcctType TEXT, NoofAllowPersn NUMERIC, DDCNo TEXT, AreaCd TEXT, SettlemntPur TEXT, DeliveryMode TEXT, Remarks TEXT,
  Freezed TEXT, FreezedDt TEXT, OldAcctID TEXT, OldPrdID TEXT, RenwlPenalAmt NUMERIC, IsODReq TEXT, ODInterest NUMERIC,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tAcctGuardLnk (BrID TEXT, PrdID TEXT, AcctID TEXT, GuardBrID TEXT, GuardID_DEP_tAcctGuardLnk TEXT, GuardnReln TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tAcctGuardLnk_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, GuardBrID TEXT, GuardID_DEP_tAcctGuardLnk TEXT, GuardnReln TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tApplntNomneeDetl (NominID TEXT PRIMARY KEY, Nomin_BrID TEXT, IsMinor TEXT, Title_DEP_tApplntNomneeDetl TEXT, Initial_DEP_tApplntNomneeDetl TEXT, ApplnLName TEXT,
  DOB_DEP_tApplntNomneeDetl TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tAcctNominLnk (BrID TEXT, PrdID TEXT, AcctID TEXT, NominID TEXT, NominReln TEXT, IfExists TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tAcctNominLnk_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, NominID TEXT, NominReln TEXT, IfExists TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tNominGuardnLnk (NominID TEXT PRIMARY KEY, GuardBr_ID TEXT, GuardID_DEP_tNominGuardnLnk TEXT, RelnID TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS Dep_tAcctCharges (BrID TEXT, PrdID TEXT, AcctID TEXT, ChargeID TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS Dep_tAcctCharges_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, ChargeID TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
-- An account's interest parameters (values as SAM_tPrdIntParam) and the rate it was given (slab rate of
-- the product's rate table, special rate, deviation: NETROI % a year) from each effective date.
CREATE TABLE IF NOT EXISTS DEP_tAcctIntParam (BrID TEXT, PrdID TEXT, AcctID TEXT, IntRateType TEXT, IntCalcType TEXT, IntCmpFreq TEXT, IntCmpFreqType TEXT, IntCrFreq TEXT, IntCrFreqType TEXT, PreClsDedCalcType TEXT,
  IntRepayFreq TEXT, IntRepayFreqType TEXT, IntRepayType TEXT, IntCapFreq TEXT, IntCapFreqType TEXT, IntAccrFreq TEXT, IntAccrFreqType TEXT, IntDueFreq TEXT, IntDueFreqType TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS DEP_tAcctIntParam_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, IntRateType TEXT, IntCalcType TEXT, IntCmpFreq TEXT, IntCmpFreqType TEXT, IntCrFreq TEXT, IntCrFreqType TEXT, PreClsDedCalcType TEXT,
  IntRepayFreq TEXT, IntRepayFreqType TEXT, IntRepayType TEXT, IntCapFreq TEXT, IntCapFreqType TEXT, IntAccrFreq TEXT, IntAccrFreqType TEXT, IntDueFreq TEXT, IntDueFreqType TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tAcctRateDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, CyID TEXT, EffDate TEXT, IRID TEXT, IntRateType TEXT, IntRate NUMERIC, PrdSplRateID TEXT, SplRate NUMERIC,
  IntDev TEXT, IntDevPerc NUMERIC, NETROI NUMERIC, Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, EffDate));
-- Receipt numbering per branch and print type (the last number given, the last original and duplicate
-- printed) and the receipts printed.
CREATE TABLE IF NOT EXISTS DEP_tRcptParam (BrID TEXT, PrintType TEXT, LastRcptNo INTEGER, OrgRcptNo TEXT, DupRcptNo TEXT, PRIMARY KEY (BrID, PrintType));
CREATE TABLE IF NOT EXISTS DEP_tRcptDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, RcptNo TEXT, PrintedBy TEXT, PrintDt TEXT);
-- Business rules per menu (ClsBRValidation): a rule is broken when its SELECT returns a row; the row's
-- values fill the message's {0}, {1} ... Oprtn names the operation ('' every one); IsOverride 'Y' lets an
-- override pass it. Parameters: @Table_Column (first row of each table of the screen XML), @LogDt, @UsrID, @OprBrID.
CREATE TABLE IF NOT EXISTS FRW_tBRRule (MnuID TEXT, Oprtn TEXT, RuleNo INTEGER, RuleSql TEXT, MsgCode TEXT, IsOverride TEXT, PRIMARY KEY (MnuID, Oprtn, RuleNo));
-- Report parameters in order (DAL_ViewReport): ParamSection D = ParamTblName.ParameterField of the screen,
-- H = the event value ParameterField, X = the transaction id, V = ParamValue.
CREATE TABLE IF NOT EXISTS FRW_tRptParam (RptID TEXT, ParamOrder INTEGER, ParameterName TEXT, ParamTblName TEXT, ParameterField TEXT, ParamSection TEXT, ParamValue TEXT, PRIMARY KEY (RptID, ParamOrder));
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('FDRcpt', 1, 'BrID', 'DEP_tDepAcctMst', 'BrID', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('FDRcpt', 2, 'PrdID', 'DEP_tDepAcctMst', 'PrdID', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('FDRcpt', 3, 'AcctID', 'DEP_tDepAcctMst', 'AcctID', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('FDRcpt', 4, 'Name', 'DEP_tDepAcctMst', 'ApplntLName', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('FDRcpt', 5, 'DepAmt', 'DEP_tDepAcctMst', 'DepAmt', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('FDRcpt', 6, 'DepDt', 'DEP_tDepAcctMst', 'DepEffDt', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('FDRcpt', 7, 'MatAmt', 'DEP_tDepAcctMst', 'MatAmt', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('FDRcpt', 8, 'MatDt', 'DEP_tDepAcctMst', 'MatDt', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('FDRcpt', 9, 'PrintedBy', '', 'evUsrId', 'H', '');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('SplRt', 'SELECT DISTINCT s.SplRateID, m.SplRateName FROM SAM_tPrdSPLRates s LEFT JOIN SAM_tSplRateMst m ON m.SplRateID = s.SplRateID WHERE s.PrdID = @P_PrdID AND s.Approve = ''Y'' ORDER BY s.SplRateID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('pchrge', 'SELECT DISTINCT h.ChrgID, c.ChargeName FROM SAM_tPrdChrgHdr h LEFT JOIN SAM_tChargeMst c ON c.ChrgID = h.ChrgID WHERE h.PrdID = @P_PrdID AND h.Approve = ''Y'' ORDER BY h.ChrgID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('DepAcctHist', 'SELECT HDU_PK_ID, BrID, PrdID, AcctID, ApplntLName, LstApprvdBy, LstApprvdDt FROM DEP_tDepAcctMst_H ORDER BY HDU_PK_ID');

-- Account balances and ledger, shared by every screen that posts to deposit accounts ------
-- One balance row per account (absent = nothing posted yet): cleared and uncleared balance,
-- interest credited to date (TotIntDueTo), interest paid out, the date interest is reckoned to.
CREATE TABLE IF NOT EXISTS DEP_tAcctBaln (BrID TEXT, PrdID TEXT, AcctID TEXT, ClrBaln NUMERIC DEFAULT 0, UnClrBaln NUMERIC DEFAULT 0, TotIntDueTo NUMERIC DEFAULT 0, TotIntPaid NUMERIC DEFAULT 0,
  IntCalcUptoDt TEXT, LstTxnDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
-- One row per posting to an account: DrCr 'D' debit or 'C' credit; RefType/RefID name what posted it.
CREATE TABLE IF NOT EXISTS DEP_tAcctLdgr (TxnSlNo INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, TxnDt TEXT, ValueDt TEXT, TxnType TEXT, DrCr TEXT, Amount NUMERIC,
  Narration TEXT, RefType TEXT, RefID TEXT, CrtdBy TEXT, CrtdDt TEXT);

-- Post-dated cheques (OM_PDC_IssueScreen) ---------------------------------------------------
-- A lot of post-dated cheques a customer gives for a deposit account (key BrID, PrdID, AcctID and
-- PDCReceiptRefNo, the number from sequence "PDCIssue" per branch): the first and last cheque
-- number, the first cheque's date, the amount of each cheque and the bank; ChequeStatus PENDING
-- until the cheques are presented. Its cheques: one row each, with the MICR code of its bank.
-- History: the authorised state each authorised change replaced, one LnkID (sequence "HISLNK").
CREATE TABLE IF NOT EXISTS SAM_tPDC (BrID TEXT, PrdID TEXT, AcctID TEXT, PDCReceiptRefNo TEXT, PDCReceiptDt TEXT, FromChequeNo TEXT, ToChequeNo TEXT, ChequeDt TEXT, Amount NUMERIC,
  TotalChequeAmount NUMERIC, BankName TEXT, DraweeBranch TEXT, ChequeStatus TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, PDCReceiptRefNo));
CREATE TABLE IF NOT EXISTS SAM_tPDC_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, PDCReceiptRefNo TEXT, PDCReceiptDt TEXT, FromChequeNo TEXT, ToChequeNo TEXT, ChequeDt TEXT, Amount NUMERIC,
  TotalChequeAmount NUMERIC, BankName TEXT, DraweeBranch TEXT, ChequeStatus TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tPDCDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, PDCReceiptRefNo TEXT, ChequeNo TEXT, ChequeDt TEXT, Amount NUMERIC, MICRNO TEXT, BankName TEXT, DraweeBranch TEXT, ChequeStatus TEXT);
CREATE TABLE IF NOT EXISTS SAM_tPDCDetl_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, PDCReceiptRefNo TEXT, ChequeNo TEXT, ChequeDt TEXT, Amount NUMERIC, MICRNO TEXT, BankName TEXT, DraweeBranch TEXT, ChequeStatus TEXT);
-- The MICR codes of the loans module's bank master (bank and branch a cheque is drawn on), put in directly.
CREATE TABLE IF NOT EXISTS SAM_tMICRTEST (MICRNO TEXT PRIMARY KEY, DraweeBankName TEXT, BranchName TEXT);
INSERT OR REPLACE INTO FRW_tListItem VALUES ('PDCHist', 'SELECT HDU_PK_ID, BrID, PrdID, AcctID, PDCReceiptRefNo, LstApprvdBy, LstApprvdDt FROM SAM_tPDC_H ORDER BY HDU_PK_ID');
-- Joint holders and authorised signatories (OM_JointDetails, OM_AuthoriseDetails) -------------
-- An account's joint holders: customers (JntHldrBrID, JntHldrID of CUS_tCusMst) linked to it.
CREATE TABLE IF NOT EXISTS DEP_tAcctJntHldrLnk (BrID TEXT, PrdID TEXT, AcctID TEXT, JntHldrBrID TEXT, JntHldrID TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, JntHldrID));
CREATE TABLE IF NOT EXISTS DEP_tAcctJntHldrLnk_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, JntHldrBrID TEXT, JntHldrID TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
-- Persons authorised to operate accounts (AuthID from sequence "AUTH"; addresses PURPOSE AUTH, ID AuthID,
-- SUBID 1) and their links to accounts. History: one LnkID (sequence "HISLNK") per applied change, the
-- linked persons kept with the links.
CREATE TABLE IF NOT EXISTS DEP_tAuthoriseDetl (AuthID TEXT PRIMARY KEY, AuthBrID TEXT, Title TEXT, initial TEXT, ApplntLName TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tAuthoriseDetl_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, AuthID TEXT, AuthBrID TEXT, Title TEXT, initial TEXT, ApplntLName TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tAcctAuthLnk (BrID TEXT, PrdID TEXT, AcctID TEXT, AuthID TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, AuthID));
CREATE TABLE IF NOT EXISTS DEP_tAcctAuthLnk_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, AuthID TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
INSERT OR REPLACE INTO FRW_tListItem VALUES ('JntHldrHist', 'SELECT HDU_PK_ID, BrID, PrdID, AcctID, JntHldrID, LstApprvdBy, LstApprvdDt FROM DEP_tAcctJntHldrLnk_H ORDER BY HDU_PK_ID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('AuthDetHist', 'SELECT HDU_PK_ID, BrID, PrdID, AcctID, AuthID, LstApprvdBy, LstApprvdDt FROM DEP_tAcctAuthLnk_H ORDER BY HDU_PK_ID');
-- Renewal of matured deposits and certificate cancellation (OM_RenewalDetails, OM_CertCancel) -----
-- A renewal is the DEP_tDepAcctMst row of the new account naming the deposit it renews (OldPrdID, OldAcctID).
-- A product's renewal settings: the days past maturity within which a renewal still runs from the maturity
-- date (ODIntAllowPerd) and the operation that closes its deposits (OprtnID).
CREATE TABLE IF NOT EXISTS DEP_tPrdRenwlParam (PrdID TEXT PRIMARY KEY, ODIntAllowPerd NUMERIC, OprtnID TEXT);
-- Cancelled receipts and certificates: the receipt's account, the cheque replacing it, reason and remarks.
CREATE TABLE IF NOT EXISTS DEP_tInstrCancDetl (BrID TEXT, InvType TEXT, ReceiptNo TEXT, PrdID TEXT, AcctID TEXT, CancelChkNo TEXT, Reason TEXT, Remarks TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, InvType, ReceiptNo));
CREATE TABLE IF NOT EXISTS DEP_tInstrCancDetl_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, InvType TEXT, ReceiptNo TEXT, PrdID TEXT, AcctID TEXT, CancelChkNo TEXT, Reason TEXT, Remarks TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
INSERT OR REPLACE INTO FRW_tListItem VALUES ('RenewalHist', 'SELECT HDU_PK_ID, BrID, OldPrdID, OldAcctID, PrdID, AcctID, LstApprvdBy, LstApprvdDt FROM DEP_tDepAcctMst_H WHERE LENGTH(OldAcctID) > 0 ORDER BY HDU_PK_ID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('CertCancHist', 'SELECT HDU_PK_ID, BrID, InvType, ReceiptNo, Reason, LstApprvdBy, LstApprvdDt FROM DEP_tInstrCancDetl_H ORDER BY HDU_PK_ID');
-- Instalment ledger and data integrity (OM_DepInstLdgr, OM_DataIntegrity) ------------------------
-- Operations the instalment ledger posts, each on one product: OprtnType OPENING, RECEIPTS, CLOSURE, PRECLOSURE or
-- PRECLOSUREWD; ShowApprop 'Y' shows the appropriation of the account's dues. A menu posts the operations linked to
-- it, on a branch (BrID '' = every branch); ParentMnuID names the account-opening menu a child menu's groups go with.
CREATE TABLE IF NOT EXISTS SAM_tOprtnMst (OprtnID TEXT PRIMARY KEY, OprtnName TEXT, OprtnType TEXT, PrdID TEXT, ShowApprop TEXT);
CREATE TABLE IF NOT EXISTS SAM_tMnuOprtn (MnuID TEXT, OprtnID TEXT, BrID TEXT NOT NULL DEFAULT '', ParentMnuID TEXT, PRIMARY KEY (MnuID, OprtnID, BrID));
-- The heads an operation's amount is split into, each a grid column named GLHeadName: OptnTypeID 1 principal, 2 instalment
-- or interest, 8 penalty; the GL head it posts to (the product's PrdGLHeadID when empty); ToAcct 'Y' when it also posts to
-- the deposit account; MainHead 'Y' takes a reversal; ChrgID the product charge it collects.
CREATE TABLE IF NOT EXISTS SAM_tOprtnOptn (OprtnID TEXT, GLHeadName TEXT, OptnName TEXT, OptnTypeID TEXT, GLHeadID TEXT, ToAcct TEXT, MainHead TEXT, ChrgID TEXT, PRIMARY KEY (OprtnID, GLHeadName));
-- Automatic lines per operation and option type (Purpose Reversal of excess interest, Penalty_Colln of an RD penalty):
-- the operation (AOprtnID) and settlement they post with.
CREATE TABLE IF NOT EXISTS SAM_tOprtnAutoLn (OprtnID TEXT, OptnTypeID TEXT, Purpose TEXT, AOprtnID TEXT, SetlmntID TEXT, GLHead TEXT, VchType TEXT, AutoCr TEXT, PRIMARY KEY (OprtnID, OptnTypeID, Purpose));
-- Settlements (TCSH cash, TTFR transfer, ...): the GL head the other side of a line posts to when no account is named.
CREATE TABLE IF NOT EXISTS SAM_tSetlmntMst (SetlmntID TEXT PRIMARY KEY, SetlmntName TEXT, GLHeadID TEXT);
-- RD penalty: PenalPer100 of each 100 of an unpaid instalment for each full month it is late.
CREATE TABLE IF NOT EXISTS SAM_tRDPenalParam (PrdID TEXT PRIMARY KEY, PenalPer100 NUMERIC);
-- Instalment groups: a header per group (InsGrpID numbered per operating branch and business date) and a line per grid row
-- (InsGrpSlNo) and head. Approve 'Y' once posted; SendToEdit 'Y' while a checker must approve it; Reject 'Y' when turned
-- down. The history keeps the group as it stood after each post, approval or rejection, one LnkID each.
CREATE TABLE IF NOT EXISTS DEP_tInstLdgrHdr (OprBrID TEXT, BusnDt TEXT, InsGrpID INTEGER, OprID TEXT, BrID TEXT, PrdID TEXT, AcctID TEXT, CyID TEXT, DDCID TEXT, VchNo TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (OprBrID, BusnDt, InsGrpID));
CREATE TABLE IF NOT EXISTS DEP_tInstLdgrHdr_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, OprBrID TEXT, BusnDt TEXT, InsGrpID INTEGER, OprID TEXT, BrID TEXT, PrdID TEXT, AcctID TEXT, CyID TEXT, DDCID TEXT, VchNo TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tInstLdgrDetl (PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, OprBrID TEXT, BusnDt TEXT, InsGrpID INTEGER, InsGrpSlNo INTEGER, HdrUnqID TEXT, OprID TEXT,
  BrID TEXT, PrdID TEXT, AcctID TEXT, CyID TEXT, GLHeadName TEXT, OptnTypeID TEXT, TxnAmt NUMERIC, SetGLHeadID TEXT, TxnBrID TEXT, TxnPrdID TEXT, TxnAcctNo TEXT,
  InstrNo TEXT, ChequeType TEXT, MICRNo TEXT, DrawnBnk TEXT, DrawnBr TEXT, InFavourOf TEXT, InstrDt TEXT, GLHeadIdCD TEXT, GLHead TEXT, ValueDt TEXT, AvailDt TEXT,
  Narration TEXT, IDHID TEXT, AutoCr TEXT, GLHeadGrp TEXT, VchType TEXT, AOprtnID TEXT, TokenNo INTEGER, Purpose TEXT, ChargeID TEXT, DDCID TEXT, TxnID TEXT, FASTxnID TEXT,
  TmpVch TEXT, BRDID TEXT, IsIDH TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS DEP_tInstLdgrDetl_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, PK_ID INTEGER, OprBrID TEXT, BusnDt TEXT, InsGrpID INTEGER, InsGrpSlNo INTEGER, HdrUnqID TEXT, OprID TEXT,
  BrID TEXT, PrdID TEXT, AcctID TEXT, CyID TEXT, GLHeadName TEXT, OptnTypeID TEXT, TxnAmt NUMERIC, SetGLHeadID TEXT, TxnBrID TEXT, TxnPrdID TEXT, TxnAcctNo TEXT,
  InstrNo TEXT, ChequeType TEXT, MICRNo TEXT, DrawnBnk TEXT, DrawnBr TEXT, InFavourOf TEXT, InstrDt TEXT, GLHeadIdCD TEXT, GLHead TEXT, ValueDt TEXT, AvailDt TEXT,
  Narration TEXT, IDHID TEXT, AutoCr TEXT, GLHeadGrp TEXT, VchType TEXT, AOprtnID TEXT, TokenNo INTEGER, Purpose TEXT, ChargeID TEXT, DDCID TEXT, TxnID TEXT, FASTxnID TEXT,
  TmpVch TEXT, BRDID TEXT, IsIDH TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
-- The bank an account's remittances go to (menu DM410).
CREATE TABLE IF NOT EXISTS DEP_tAcctIFSC (AcctID TEXT PRIMARY KEY, IFSC TEXT, BankName TEXT, BranchName TEXT);
-- The transaction queue: groups of a menu that needs a checker, waiting (TTUnAuthorized *TXN members).
CREATE TABLE IF NOT EXISTS FRW_tUnAuthTxn (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, MnuID TEXT, OprtnID TEXT, BrID TEXT, InsGrpID INTEGER, BusnDt TEXT, TxnSrc TEXT,
  CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT);
-- General ledger heads; vouchers (header and debit/credit lines, a line that posts to a deposit account naming it) and the
-- day book (an entry per voucher by branch and date), for every screen that posts money.
CREATE TABLE IF NOT EXISTS FAS_tGLHeadMst (GLHeadID TEXT PRIMARY KEY, GLHeadName TEXT, GLType TEXT);
CREATE TABLE IF NOT EXISTS FAS_tVchHdr (VchNo INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, VchDt TEXT, VchType TEXT, Narration TEXT, RefType TEXT, RefID TEXT, CrtdBy TEXT, CrtdDt TEXT);
CREATE TABLE IF NOT EXISTS FAS_tVchDetl (VchNo INTEGER, SlNo INTEGER, GLHeadID TEXT, DrCr TEXT, Amount NUMERIC, AcctBrID TEXT, PrdID TEXT, AcctID TEXT, PRIMARY KEY (VchNo, SlNo));
CREATE TABLE IF NOT EXISTS FAS_tDayBook (VchNo INTEGER PRIMARY KEY, BrID TEXT, BookDt TEXT, VchType TEXT, Amount NUMERIC, Narration TEXT);
INSERT OR REPLACE INTO FRW_tListItem VALUES ('BSOPR', 'SELECT m.OprtnID, o.OprtnName FROM SAM_tMnuOprtn m JOIN SAM_tOprtnMst o ON o.OprtnID = m.OprtnID WHERE m.MnuID = @p_MnuID AND m.BrID IN ('''', @p_BrID) AND (@p_OprID = '''' OR m.OprtnID = @p_OprID) ORDER BY m.OprtnID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('UNAUTHTXN', 'SELECT HDU_PK_ID, MnuID, OprtnID, BrID, InsGrpID, BusnDt, CrtdBy, CrtdDt FROM FRW_tUnAuthTxn ORDER BY HDU_PK_ID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('InstLdgrHist', 'SELECT HDU_PK_ID, LnkID, OprBrID, BusnDt, InsGrpID, AcctID, Approve, Reject, LstApprvdBy FROM DEP_tInstLdgrHdr_H ORDER BY HDU_PK_ID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('DIPrdType', 'SELECT ''DEP'' AS PrdType, ''Deposits'' AS PrdTypeDesc');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('DEPDISP', 1, 'InsGrpID', 'DEP_tInstLdgrHdr', 'InsGrpID', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('DEPDISP', 2, 'AcctID', 'DEP_tInstLdgrHdr', 'AcctID', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('DEPDISP', 3, 'Approp', '', '', 'X', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('DEPDISP', 4, 'PrintedBy', '', 'evUsrId', 'H', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('VCH_Dep', 1, 'InsGrpID', 'DEP_tInstLdgrHdr', 'InsGrpID', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('VCH_Dep', 2, 'Lines', '', '', 'X', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('VCH_Dep', 3, 'PrintedBy', '', 'evUsrId', 'H', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('CHP_DEP', 1, 'InsGrpID', 'DEP_tInstLdgrHdr', 'InsGrpID', 'D', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('CHP_DEP', 2, 'Challan', '', '', 'X', '');
INSERT OR REPLACE INTO FRW_tRptParam VALUES ('CHP_DEP', 3, 'PrintedBy', '', 'evUsrId', 'H', '');
-- Daily deposit collection (OM_DDCEnty, OM_ChangeDDCID, OM_DDCTxtFleGen, OM_DDCUpload, OM_DDCPosting) --------
-- Collectors: a customer of the branch registered under the branch's DDC number (sequence "DDC" per branch);
-- Deleted 'Y' once deleted. History: the approved state each applied change replaced (LnkID from "HISLNK").
-- A collector's accounts carry its number in DEP_tDepAcctMst.DDCNo.
CREATE TABLE IF NOT EXISTS DEP_tDDCEntity (BrID TEXT, DDCNo TEXT, CusID TEXT, DDCLName TEXT, Deleted TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, DDCNo));
CREATE TABLE IF NOT EXISTS DEP_tDDCEntity_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, DDCNo TEXT, CusID TEXT, DDCLName TEXT, Deleted TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
-- A collector's collection file taken back: one upload per branch, collector (DDCID = DDCNo), business date
-- and serial SLNo. History: each approved state of an upload.
CREATE TABLE IF NOT EXISTS Dep_tDDCUpLoad (BrID TEXT, DDCID TEXT, SLNo TEXT, BusnsDt TEXT, FileName TEXT, DispFileName TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, PRIMARY KEY (BrID, DDCID, SLNo, BusnsDt));
CREATE TABLE IF NOT EXISTS Dep_tDDCUpLoad_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, DDCID TEXT, SLNo TEXT, BusnsDt TEXT, FileName TEXT, DispFileName TEXT,
  Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
-- An upload's lines, one collection (CollAmt) for an account of the collector. The posting queue is the lines
-- of approved uploads (Approve 'Y') not posted yet (Posted 'N'); Posted 'Y' once credited to the account,
-- 'E' when the account could not take it (Remarks says why).
CREATE TABLE IF NOT EXISTS Dep_tDDCUpLoad_Dtl (PKID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, DDCID TEXT, SLNo TEXT, BusnsDt TEXT, PrdID TEXT, AcctID TEXT, CollAmt NUMERIC,
  Approve TEXT, Posted TEXT, PostedDt TEXT, Remarks TEXT);
-- Uploads that could not be saved, logged apart from the save that was rolled back.
CREATE TABLE IF NOT EXISTS Dep_tDDCUpLoadLog (LogID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, DDCID TEXT, SLNo TEXT, BusnsDt TEXT, FileName TEXT, Oprtn TEXT, CrtdBy TEXT, CrtdDt TEXT);
INSERT OR REPLACE INTO FRW_tListItem VALUES ('DDCNo', 'SELECT DDCNo, DDCLName FROM DEP_tDDCEntity WHERE BrID = @p_BrID AND Approve = ''Y'' AND COALESCE(Deleted,''N'') <> ''Y'' ORDER BY CAST(DDCNo AS INTEGER)');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('DDCHist', 'SELECT HDU_PK_ID, BrID, DDCNo, CusID, DDCLName, LstApprvdBy, LstApprvdDt FROM DEP_tDDCEntity_H ORDER BY HDU_PK_ID');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('DDCUpLoadHist', 'SELECT HDU_PK_ID, BrID, DDCID, SLNo, BusnsDt, DispFileName, LstApprvdBy, LstApprvdDt FROM Dep_tDDCUpLoad_H ORDER BY HDU_PK_ID');
-- Lien marking, account status, rate change (OM_LienMarking, OM_ChgAcctStat, OM_ChangeROI) ------
-- Loan accounts belong to the loans module and are only read here (the account a lien secures): rows are put in directly.
CREATE TABLE IF NOT EXISTS LON_tLoanAcctMst (BrID TEXT, PrdID TEXT, AcctID TEXT, AcctName TEXT, LnAmt NUMERIC, ExpiryDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
-- Liens (LienID from sequence "LienID") on an account BrID|PrdID|AcctID of a screen group (GroupID: DEP, SHR, LON,
-- INT, the prefix of the screen id), held for the lien account LienBrID|LienPrdID|LienAcctID. History: the
-- authorised liens of the account that an authorised change replaced, one LnkID (sequence "HISLNK") per change.
CREATE TABLE IF NOT EXISTS SAM_tLienRefDet (LienID TEXT PRIMARY KEY, GroupID TEXT, BrID TEXT, PrdID TEXT, AcctID TEXT, LienBrID TEXT, LienPrdID TEXT, LienAcctID TEXT, LienAmt NUMERIC,
  LienMrkDt TEXT, LienCancDt TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tLienRefDet_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, LienID TEXT, GroupID TEXT, BrID TEXT, PrdID TEXT, AcctID TEXT, LienBrID TEXT, LienPrdID TEXT, LienAcctID TEXT, LienAmt NUMERIC,
  LienMrkDt TEXT, LienCancDt TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
INSERT OR REPLACE INTO FRW_tListItem VALUES ('LienHist', 'SELECT MIN(HDU_PK_ID) AS HDU_PK_ID, GroupID, BrID, PrdID, AcctID, COUNT(*) AS Liens FROM SAM_tLienRefDet_H GROUP BY LnkID ORDER BY 1');
-- The account's rates (DEP_tAcctRateDetl) as they were before an authorised rate change, under the LnkID
-- of the account's history (DEP_tDepAcctMst_H).
CREATE TABLE IF NOT EXISTS DEP_tAcctRateDetl_H (HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT, LnkID INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, CyID TEXT, EffDate TEXT, IRID TEXT, IntRateType TEXT, IntRate NUMERIC, PrdSplRateID TEXT, SplRate NUMERIC,
  IntDev TEXT, IntDevPerc NUMERIC, NETROI NUMERIC, Approve TEXT, Reject TEXT, SendToEdit TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT);
-- A screen and menu whose authorised changes keep no history (IsHistReq 'N'); with no row the history is kept.
CREATE TABLE IF NOT EXISTS FRW_tHistReq (ScrID TEXT, MnuID TEXT, IsHistReq TEXT, PRIMARY KEY (ScrID, MnuID));
-- Interest and end-of-day routines (OM_IntRoutine) ----------------------------------------------------
-- A product's interest GL heads: the interest paid on its deposits (IntExpGLHeadID) and the interest payable that accruals
-- provide for and unclaimed payouts wait in (IntPrvGLHeadID).
CREATE TABLE IF NOT EXISTS SAM_tPrdIntGL (PrdID TEXT PRIMARY KEY, IntExpGLHeadID TEXT, IntPrvGLHeadID TEXT);
-- What a routine computed per account and date (CalcType: the interest type calculated, REPORTS, ACCRU, ODACCRU, PAYOUT,
-- SI, CHRGCAPZ, CHRGVRDCAPZ), on Principal (the deposit, the amount charged on) at ROI, from FromDt to CalcToDt: Amount.
-- Status N calculated (to be capitalised), I for a report only, C capitalised, A accrued, R reversed, Y posted, F not done
-- (Remarks why). RefID: the charge, the SI or where a payout went. A posting takes the branch's transaction number of its
-- date (TxnID, PostDt) and a voucher (VchNo); the accounts' ledger rows name the row (RefType INTROUTINE, RefID PKID).
CREATE TABLE IF NOT EXISTS DEP_tIntRoutineDetl (PKID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, CalcType TEXT, FromDt TEXT, CalcToDt TEXT, ValueDt TEXT,
  Principal NUMERIC, ROI NUMERIC, Amount NUMERIC, Status TEXT, RefID TEXT, Remarks TEXT, TxnID INTEGER, VchNo INTEGER, PostDt TEXT, CrtdBy TEXT, CrtdDt TEXT);
-- Where the periodic interest payouts of an account go: a deposit account (ToBrID, ToPrdID, ToAcctID), else a GL head.
CREATE TABLE IF NOT EXISTS DEP_tAcctPayOut (BrID TEXT, PrdID TEXT, AcctID TEXT, ToBrID TEXT, ToPrdID TEXT, ToAcctID TEXT, GLHeadID TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
-- Standing instructions (the SI module's rows, put in directly): Amount from an account to another every FreqMns months
-- from NextDueDt until EndDt ('' none); LstExecDt the day they were last carried out.
CREATE TABLE IF NOT EXISTS DEP_tSISettings (SIID TEXT PRIMARY KEY, BrID TEXT, PrdID TEXT, AcctID TEXT, ToBrID TEXT, ToPrdID TEXT, ToAcctID TEXT, Amount NUMERIC, FreqMns NUMERIC,
  NextDueDt TEXT, EndDt TEXT, LstExecDt TEXT, Approve TEXT);
-- A branch's transaction numbers per date: the last given; TxnRun 'N' while a routine that reset them runs, 'Y' once it ran.
CREATE TABLE IF NOT EXISTS FAS_tTxnID (BrID TEXT, TxnDt TEXT, LastTxnID INTEGER, TxnRun TEXT, PRIMARY KEY (BrID, TxnDt));
INSERT OR REPLACE INTO FRW_tListItem VALUES ('IntRtnType', 'SELECT ''INTEREST'' AS CalcType, ''Interest calculation'' AS CalcDesc UNION ALL SELECT ''REPORTS'', ''Interest for reports'' UNION ALL SELECT ''CAPITALISE'', ''Capitalise interest'' ' ||
  'UNION ALL SELECT ''REVERSAL'', ''Reverse capitalised interest'' UNION ALL SELECT ''APROPOSAL'', ''Accrue interest'' UNION ALL SELECT ''AREVERSAL'', ''Reverse accrued interest'' ' ||
  'UNION ALL SELECT ''ODPROPOSAL'', ''Accrue overdue interest'' UNION ALL SELECT ''PAYOUT'', ''Interest payouts'' UNION ALL SELECT ''SI'', ''Standing instructions'' ' ||
  'UNION ALL SELECT ''CHRGCAPZ'', ''DDC charges on collections'' UNION ALL SELECT ''CHRGVRDCAPZ'', ''DDC charges on the VRD amount''');
INSERT OR REPLACE INTO FRW_tListItem VALUES ('IntRtnPrd', 'SELECT DISTINCT p.PrdID, p.PrdDesc FROM SAM_tProductMst p JOIN DEP_tDepAcctMst a ON a.PrdID = p.PrdID AND a.Approve = ''Y'' WHERE p.Approve = ''Y'' AND (COALESCE(@p_BrID, '''') = '''' OR a.BrID = @p_BrID) ORDER BY p.PrdID');
