-- Approvals (請示單): header, lines (the grid rows), pay lines of payments against them and their
-- GBA sub rows; then the code tables. Flags are "0"/"1". Years are ROC years; codCodeVer and
-- acvOutlayYear are the code version (the year) of plans, businesses and outlays.

CREATE TABLE actMain (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acmMonth int,
    acmWordNum varchar(20),
    acmBgtUnitNo varchar(10),
    acmStatus varchar(1),
    PRIMARY KEY (acmYear, acmNo, acmNo1)
);

CREATE TABLE actVisa (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo int NOT NULL,
    acvNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acvNo2 int NOT NULL,
    acvBgtYear int,
    acvBgtMonth int,
    acvAccKind varchar(10),
    acvBgtSourceCode varchar(10),
    acvBgtDepCode varchar(10),
    acvOutlayYear int,
    acvBizCode varchar(20),
    acvPlanCode varchar(20),
    acvOutlayCode varchar(20),
    acvMoney numeric(18,2),
    acvMemo varchar(200),
    acvCostKind varchar(10),
    acvPrePayFlag varchar(1),
    inspect int,
    PRIMARY KEY (acmYear, acmNo, acmNo1, acvNo, acvNo1, acmNo2, acvNo2)
);

CREATE TABLE payVisa (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo int NOT NULL,
    acvNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acvNo2 int NOT NULL,
    acpPayYear int NOT NULL,
    acpPayNo int NOT NULL,
    acvSubNo int NOT NULL,
    acmNoPrv int,
    acvPlanCode varchar(20),
    acvOutlayYear int,
    acvOutlayCode varchar(20),
    acvBgtSourceCode varchar(10),
    acvAccKind varchar(10),
    acvBizCode varchar(20),
    acvPrePayFlag varchar(1),
    acvShouldPayFlag varchar(1),
    acvVisaMoney numeric(18,2),
    acvMoney numeric(18,2),
    acvDateMemo varchar(100),
    acvMemo varchar(200),
    acvFinalKind varchar(1),
    acvFinalDate datetime,
    acvAdjustMoney numeric(18,2),
    acvTranID varchar(20),
    acvTranBNo varchar(20),
    acvTranDTime datetime,
    acvTranUser varchar(20),
    acvExchNo varchar(20),
    acvPassMoney numeric(18,2),
    acvPassAdjustMoney numeric(18,2),
    inspect int,
    acvCostKind varchar(10),
    acvBgtDepCode varchar(10),
    acvPayeeNo varchar(20),
    acvPayeeName varchar(100),
    FK_VisaNo int,
    FK_DetailNo int,
    updUser varchar(20),
    PRIMARY KEY (acmYear, acmNo, acmNo1, acvNo, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo)
);

-- NULL codes keep those of the pay line.
CREATE TABLE payVisaGBA (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo int NOT NULL,
    acvNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acvNo2 int NOT NULL,
    acpPayYear int NOT NULL,
    acpPayNo int NOT NULL,
    acvSubNo int NOT NULL,
    gbaNo int NOT NULL,
    acmNoPrv int,
    acvPlanCode varchar(20),
    acvOutlayYear int,
    acvOutlayCode varchar(20),
    acvBgtSourceCode varchar(10),
    acvAccKind varchar(10),
    acvPrePayFlag varchar(1),
    PRIMARY KEY (acmYear, acmNo, acmNo1, acvNo, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, gbaNo)
);

CREATE TABLE codAccKind (
    akCode varchar(10) NOT NULL PRIMARY KEY,
    akName varchar(50)
);

CREATE TABLE codBgtSource (
    orgCode varchar(10) NOT NULL PRIMARY KEY,
    orgName varchar(100),
    orgUseFlag varchar(1),
    orgStartDate datetime,
    orgStopDate datetime
);

CREATE TABLE codDepart (
    depCode varchar(10) NOT NULL PRIMARY KEY,
    depName varchar(50)
);

-- Users of department udUserDep may also choose department udDepCode.
CREATE TABLE codUserDep (
    udUserDep varchar(10) NOT NULL,
    udDepCode varchar(10) NOT NULL,
    PRIMARY KEY (udUserDep, udDepCode)
);

CREATE TABLE codBiz (
    codCodeVer int NOT NULL,
    bizCode varchar(20) NOT NULL,
    bizName varchar(100),
    PRIMARY KEY (codCodeVer, bizCode)
);

CREATE TABLE codPlan (
    codCodeVer int NOT NULL,
    codPlanCode varchar(20) NOT NULL,
    plnPlanName varchar(100),
    plnAliasNo varchar(20),
    plnBizCode varchar(20),
    plnUseFlag varchar(1),
    plnStartDate datetime,
    plnStopDate datetime,
    PRIMARY KEY (codCodeVer, codPlanCode)
);

CREATE TABLE codOutlay (
    codCodeVer int NOT NULL,
    oulOutlayCode varchar(20) NOT NULL,
    oulOutlayName varchar(100),
    oulParentCode varchar(20),
    oulLevel int,
    oulUseFlag varchar(1),
    oulStartDate datetime,
    oulStopDate datetime,
    PRIMARY KEY (codCodeVer, oulOutlayCode)
);

-- Department rtDepCode may pay outlay rtOutlayCode under plan rtPlanCode.
CREATE TABLE codDepPlanOutlay (
    rtDepCode varchar(10) NOT NULL,
    codCodeVer int NOT NULL,
    rtPlanCode varchar(20) NOT NULL,
    rtOutlayCode varchar(20) NOT NULL,
    PRIMARY KEY (rtDepCode, codCodeVer, rtPlanCode, rtOutlayCode)
);

CREATE TABLE codCostKind (
    ckCode varchar(10) NOT NULL PRIMARY KEY,
    ckName varchar(50)
);

-- Code 0 is the empty choice.
CREATE TABLE codLocalAudit (
    laCode int NOT NULL PRIMARY KEY,
    laName varchar(50)
);
