-- The tables that the offset controls' data layer (src/Lib/DataLayer.vb) uses.
CREATE TABLE codDepCode (depDepCode varchar(10) NOT NULL PRIMARY KEY, depDepName varchar(60) NOT NULL, depStopDate datetime NULL);
CREATE TABLE codAccKind (akdAccKind varchar(2) NOT NULL PRIMARY KEY, akdAccKindName varchar(30) NOT NULL);
CREATE TABLE codBgtSource (codCodeVer int NOT NULL, orgCode varchar(10) NOT NULL, orgName varchar(60) NOT NULL, orgStopDate datetime NULL,
  PRIMARY KEY (codCodeVer, orgCode));
CREATE TABLE codPlanCode (codCodeVer int NOT NULL, plnPlanCode varchar(20) NOT NULL, plnPlanName varchar(60) NOT NULL, plnAliasNo varchar(20) NULL,
  plnCategory varchar(4) NULL, plnDepCode varchar(10) NULL, plnStopDate datetime NULL, PRIMARY KEY (codCodeVer, plnPlanCode));
CREATE TABLE codOutlayCode (codCodeVer int NOT NULL, oulOutlayCode varchar(20) NOT NULL, oulOutlayName varchar(60) NOT NULL, oulLevel int NOT NULL,
  oulStopDate datetime NULL, PRIMARY KEY (codCodeVer, oulOutlayCode));
CREATE TABLE codBizCode (codCodeVer int NOT NULL, bizBizCode varchar(20) NOT NULL, bizBizName varchar(60) NOT NULL, bizDepCode varchar(10) NULL,
  bizStopDate datetime NULL, PRIMARY KEY (codCodeVer, bizBizCode));

-- A record (M) and its budget.
CREATE TABLE ActMain (acmYear int NOT NULL, acmNo int NOT NULL, acmWordNum varchar(20) NULL, acmBgtUnitNo varchar(10) NULL, PRIMARY KEY (acmYear, acmNo));
CREATE TABLE ActBudget (abgYear int NOT NULL, abgMonth int NOT NULL, abgPlanCode varchar(20) NOT NULL, abgOutlayCode varchar(20) NOT NULL,
  abgBgtSourceCode varchar(10) NOT NULL, abgAccKind varchar(2) NOT NULL, abgDepCode varchar(10) NOT NULL, abgMoney decimal(18, 2) NOT NULL);

-- A payment's visa lines (V), keyed by ten parts.
CREATE TABLE ActPayVisa (acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL, acmNo1 int NOT NULL, acvNo1 int NOT NULL, acmNo2 int NOT NULL,
  acvNo2 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL,
  acvBgtYear int NULL, acvBgtMonth int NULL, acvAccKind varchar(2) NULL, acvBgtSourceCode varchar(10) NULL, acvBgtDepCode varchar(10) NULL,
  acvOutlayYear int NULL, acvBizCode varchar(20) NULL, acvPlanCode varchar(20) NULL, acvOutlayCode varchar(20) NULL, acvMoney decimal(18, 2) NOT NULL,
  acvMemo varchar(200) NULL, acvPrePayFlag char(1) NULL, inspect char(1) NULL, acvDateMemo varchar(100) NULL,
  PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo));

-- The offset details (EV) of an offsetting payment acpPayNo1 against a visa line, and their GBA rows.
CREATE TABLE ActPayVisa1 (acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL, acmNo1 int NOT NULL, acvNo1 int NOT NULL, acmNo2 int NOT NULL,
  acvNo2 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL, acpPayNo1 int NOT NULL, acvSubNo1 int NOT NULL,
  acmNoPrv int NULL, acvPlanCode varchar(20) NULL, acvOutlayYear int NULL, acvOutlayCode varchar(20) NULL, acvBgtSourceCode varchar(10) NULL,
  acvAccKind varchar(2) NULL, acvBizCode varchar(20) NULL, acvPrePayFlag char(1) NULL, acvVisaMoney decimal(18, 2) NULL, acvMoney decimal(18, 2) NULL,
  acvMemo varchar(200) NULL, acvFinalKind char(1) NULL, acvFinalDate datetime NULL, acvAdjustMoney decimal(18, 2) NULL, acvRePayNo varchar(20) NULL,
  acvTranID varchar(20) NULL, acvTranBNo varchar(20) NULL, acvTranDTime datetime NULL, acvTranUser varchar(20) NULL, acvExchNo varchar(20) NULL,
  acvTranID1 varchar(20) NULL, acvExchNo1 varchar(20) NULL, acvPassMoney decimal(18, 2) NULL, acvPassAdjustMoney decimal(18, 2) NULL, inspect char(1) NULL,
  PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1));
CREATE TABLE ActPayVisa1GBA (acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL, acmNo1 int NOT NULL, acvNo1 int NOT NULL, acmNo2 int NOT NULL,
  acvNo2 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL, acpPayNo1 int NOT NULL, acvSubNo1 int NOT NULL,
  acmNoPrv int NULL, acvPlanCode varchar(20) NULL, acvOutlayYear int NULL, acvOutlayCode varchar(20) NULL, acvBgtSourceCode varchar(10) NULL,
  acvAccKind varchar(2) NULL, acvPrePayFlag char(1) NULL,
  PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1));
