-- Tables the pages and the shared libraries read and write. Dates are varchar(10) "yyyy/MM/dd"
-- (western), years are ROC (民國) years.

-- 功能選單: mnuMode holds "mod=..&frmid=..[&TargetPage=..]".
CREATE TABLE sysMenu (
    PK_MnuNo varchar(20) NOT NULL PRIMARY KEY,
    mnuName varchar(50),
    mnuMode varchar(200)
);

-- 代碼
CREATE TABLE codDepartName (dptCode varchar(10) NOT NULL PRIMARY KEY, dptName varchar(50));
CREATE TABLE codTeam (temTeamNo varchar(10) NOT NULL PRIMARY KEY, temTeamName varchar(50));
CREATE TABLE codAccKind (ackCode varchar(10) NOT NULL PRIMARY KEY, ackName varchar(50));
CREATE TABLE codBgtSource (
    codCodeVer int NOT NULL, bgsCode varchar(10) NOT NULL, bgsName varchar(50),
    PRIMARY KEY (codCodeVer, bgsCode)
);
CREATE TABLE codDepBiz (
    codCodeVer int NOT NULL, dptCode varchar(10) NOT NULL, bizCode varchar(10) NOT NULL, bizName varchar(50),
    PRIMARY KEY (codCodeVer, dptCode, bizCode)
);
CREATE TABLE codPlanCode (
    codCodeVer int NOT NULL, plnPlanCode varchar(20) NOT NULL, plnPlanName varchar(100),
    plnLevel int, plnCreateDate varchar(10), plnStopFlag varchar(1), plnStopDate varchar(10),
    PRIMARY KEY (codCodeVer, plnPlanCode)
);
CREATE TABLE codDepPlan (
    codCodeVer int NOT NULL, dptCode varchar(10) NOT NULL, plnPlanCode varchar(20) NOT NULL,
    PRIMARY KEY (codCodeVer, dptCode, plnPlanCode)
);
CREATE TABLE codOutlayCode (
    codCodeVer int NOT NULL, oulOutlayCode varchar(20) NOT NULL, oulOutlayName varchar(100),
    PRIMARY KEY (codCodeVer, oulOutlayCode)
);
CREATE TABLE codPlanOutlay (
    codCodeVer int NOT NULL, plnPlanCode varchar(20) NOT NULL, oulOutlayCode varchar(20) NOT NULL,
    PRIMARY KEY (codCodeVer, plnPlanCode, oulOutlayCode)
);

-- 憑證
CREATE TABLE actMain (
    acmYear int NOT NULL, acmNo int NOT NULL,
    acmWordNum varchar(20), acmTopWordNum varchar(20), acmSourWordNum varchar(20),
    acmPayName varchar(100), acmWorkUnitNo varchar(10), acmWorkUserNo varchar(20), acmBgtUnitNo varchar(10),
    acmBgtKind varchar(1), acmMarkDate varchar(10), acmMemo varchar(200),
    PRIMARY KEY (acmYear, acmNo)
);
CREATE TABLE actMain1 (
    acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL,
    acmPayName varchar(100), acmWorkUnitNo varchar(10), acmWorkUserNo varchar(20), acmBgtUnitNo varchar(10),
    acmMarkDate varchar(10), acmMemo varchar(200),
    PRIMARY KEY (acmYear, acmNo, acmNo1)
);
CREATE TABLE actMain2 (
    acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmNo2 int NOT NULL,
    acmPayName varchar(100), acmProdCaseNum varchar(30),
    PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2)
);
-- 憑證明細 (earlier years' plans in GetLastPlanCodeSQL)
CREATE TABLE actVisa (
    acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL,
    acvOutlayYear int, acvPlanCode varchar(20), acvOutlayCode varchar(20),
    PRIMARY KEY (acmYear, acmNo, acvNo)
);

-- 暫付 (advance) and its lines
CREATE TABLE ActPay (
    acmYear int NOT NULL, acmNo int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL,
    acpPayMonth int, acpPayDay int, acpGroupNo varchar(20), acpMemo varchar(200), acpPayCnt int,
    acpProdVisaKind varchar(1), acpMarkDate varchar(10), acpPassDate varchar(10),
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo)
);
CREATE TABLE ActPayVisa (
    acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmNo2 int NOT NULL,
    acvNo int NOT NULL, acvNo1 int NOT NULL, acvNo2 int NOT NULL,
    acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL, acmNoPrv int,
    acvPrePayFlag varchar(1), acvOutlayYear int, acvBgtSourceCode varchar(10), acvAccKind varchar(10),
    acvPlanCode varchar(20), acvOutlayCode varchar(20), acvBizCode varchar(10), acvMemo varchar(200),
    acvMoney decimal(14,2),
    acvExchNo varchar(20), acvTranID varchar(20), acvTranBNo varchar(20), acvWExchNo varchar(20), acvWTranID varchar(20),
    PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo)
);
-- GBA values that take precedence over the line's own
CREATE TABLE ActPayVisaGBA (
    acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmNo2 int NOT NULL,
    acvNo int NOT NULL, acvNo1 int NOT NULL, acvNo2 int NOT NULL,
    acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL, acmNoPrv int,
    acvPrePayFlag varchar(1), acvOutlayYear int, acvBgtSourceCode varchar(10), acvAccKind varchar(10),
    acvPlanCode varchar(20), acvOutlayCode varchar(20),
    PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo)
);

-- 轉正 (settlement) and its lines
CREATE TABLE ActPay1 (
    acmYear int NOT NULL, acmNo int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acpPayNo1 int NOT NULL,
    acpPayYear1 int, acpPayMonth int, acpPayDay int, acpGroupNo varchar(20), acpMemo varchar(200),
    acpMarkDate varchar(10), acpPassDate varchar(10),
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1)
);
CREATE TABLE ActPayVisa1 (
    acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmNo2 int NOT NULL,
    acvNo int NOT NULL, acvNo1 int NOT NULL, acvNo2 int NOT NULL,
    acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL,
    acpPayNo1 int NOT NULL, acvSubNo1 int NOT NULL, acmNoPrv int,
    acvPrePayFlag varchar(1), acvOutlayYear int, acvBgtSourceCode varchar(10), acvAccKind varchar(10),
    acvPlanCode varchar(20), acvOutlayCode varchar(20), acvBizCode varchar(10), acvMemo varchar(200),
    acvMoney decimal(14,2), acvAdjustMoney decimal(14,2),
    acvExchNo varchar(20), acvExchNo1 varchar(20), acvTranID varchar(20), acvTranID1 varchar(20), acvTranBNo varchar(20),
    acvWExchNo varchar(20), acvWExchNo1 varchar(20), acvWTranID varchar(20), acvWTranID1 varchar(20),
    PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1)
);
CREATE TABLE ActPayVisa1GBA (
    acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmNo2 int NOT NULL,
    acvNo int NOT NULL, acvNo1 int NOT NULL, acvNo2 int NOT NULL,
    acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvSubNo int NOT NULL,
    acpPayNo1 int NOT NULL, acvSubNo1 int NOT NULL, acmNoPrv int,
    acvPrePayFlag varchar(1), acvOutlayYear int, acvBgtSourceCode varchar(10), acvAccKind varchar(10),
    acvPlanCode varchar(20), acvOutlayCode varchar(20),
    PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1)
);

-- 交易計價: the transaction kinds a line takes; an empty rule column matches any value.
CREATE TABLE GBA_ActTran (
    trnYear int NOT NULL, trnEntryNo int NOT NULL, trnPlanCode varchar(20) NOT NULL,
    trnBgtKind varchar(1) NOT NULL, trnProdVisaKind varchar(1) NOT NULL, trnExchKind varchar(1) NOT NULL,
    trnAccountType varchar(10), trnDcId varchar(1), trnTranKind varchar(10),
    PRIMARY KEY (trnYear, trnEntryNo)
);
