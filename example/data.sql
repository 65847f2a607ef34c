-- Example data: approval 115/1/0 (word number 1, department D01, approved) of two lines, and
-- payment 115/1 of 3,000 on line 1 with one GBA sub row. Runs again to reset the tables.
DELETE FROM payVisaGBA;
DELETE FROM payVisa;
DELETE FROM actVisa;
DELETE FROM actMain;
DELETE FROM codDepPlanOutlay;
DELETE FROM codOutlay;
DELETE FROM codPlan;
DELETE FROM codBiz;
DELETE FROM codUserDep;
DELETE FROM codDepart;
DELETE FROM codBgtSource;
DELETE FROM codAccKind;
DELETE FROM codCostKind;
DELETE FROM codLocalAudit;

INSERT INTO codAccKind (akCode, akName) VALUES ('1', '經常門');
INSERT INTO codAccKind (akCode, akName) VALUES ('2', '資本門');

INSERT INTO codBgtSource (orgCode, orgName, orgUseFlag, orgStartDate, orgStopDate) VALUES ('01', '本機關預算', '1', '20260101', NULL);
INSERT INTO codBgtSource (orgCode, orgName, orgUseFlag, orgStartDate, orgStopDate) VALUES ('02', '中央補助款', '1', '20260101', NULL);

INSERT INTO codDepart (depCode, depName) VALUES ('D01', '總務科');
INSERT INTO codDepart (depCode, depName) VALUES ('D02', '資訊科');
INSERT INTO codUserDep (udUserDep, udDepCode) VALUES ('D01', 'D02');

INSERT INTO codBiz (codCodeVer, bizCode, bizName) VALUES (115, 'B1', '一般行政');
INSERT INTO codBiz (codCodeVer, bizCode, bizName) VALUES (115, 'B2', '資訊管理');

INSERT INTO codPlan (codCodeVer, codPlanCode, plnPlanName, plnAliasNo, plnBizCode, plnUseFlag, plnStartDate, plnStopDate) VALUES (115, 'A01', '行政管理', '1-1', 'B1', '1', '20260101', NULL);
INSERT INTO codPlan (codCodeVer, codPlanCode, plnPlanName, plnAliasNo, plnBizCode, plnUseFlag, plnStartDate, plnStopDate) VALUES (115, 'B02', '資訊推動', '2-1', 'B2', '1', '20260101', NULL);

INSERT INTO codOutlay (codCodeVer, oulOutlayCode, oulOutlayName, oulParentCode, oulLevel, oulUseFlag, oulStartDate, oulStopDate) VALUES (115, '1100', '業務費', NULL, 1, '1', '20260101', NULL);
INSERT INTO codOutlay (codCodeVer, oulOutlayCode, oulOutlayName, oulParentCode, oulLevel, oulUseFlag, oulStartDate, oulStopDate) VALUES (115, '1101', '物品', '1100', 2, '1', '20260101', NULL);
INSERT INTO codOutlay (codCodeVer, oulOutlayCode, oulOutlayName, oulParentCode, oulLevel, oulUseFlag, oulStartDate, oulStopDate) VALUES (115, '2200', '設備及投資', NULL, 1, '1', '20260101', NULL);
INSERT INTO codOutlay (codCodeVer, oulOutlayCode, oulOutlayName, oulParentCode, oulLevel, oulUseFlag, oulStartDate, oulStopDate) VALUES (115, '2201', '資訊軟硬體設備', '2200', 2, '1', '20260101', NULL);

INSERT INTO codDepPlanOutlay (rtDepCode, codCodeVer, rtPlanCode, rtOutlayCode) VALUES ('D01', 115, 'A01', '1101');
INSERT INTO codDepPlanOutlay (rtDepCode, codCodeVer, rtPlanCode, rtOutlayCode) VALUES ('D01', 115, 'B02', '2201');
INSERT INTO codDepPlanOutlay (rtDepCode, codCodeVer, rtPlanCode, rtOutlayCode) VALUES ('D02', 115, 'B02', '2201');

INSERT INTO codCostKind (ckCode, ckName) VALUES ('C1', '事務費用');
INSERT INTO codCostKind (ckCode, ckName) VALUES ('C2', '資產購置');

INSERT INTO codLocalAudit (laCode, laName) VALUES (0, '');
INSERT INTO codLocalAudit (laCode, laName) VALUES (1, '王大明');
INSERT INTO codLocalAudit (laCode, laName) VALUES (2, '李小華');

INSERT INTO actMain (acmYear, acmNo, acmNo1, acmMonth, acmWordNum, acmBgtUnitNo, acmStatus) VALUES (115, 1, 0, 3, '1', 'D01', '3');

INSERT INTO actVisa (acmYear, acmNo, acmNo1, acvNo, acvNo1, acmNo2, acvNo2, acvBgtYear, acvBgtMonth, acvAccKind, acvBgtSourceCode, acvBgtDepCode, acvOutlayYear, acvBizCode, acvPlanCode, acvOutlayCode, acvMoney, acvMemo, acvCostKind, acvPrePayFlag, inspect)
    VALUES (115, 1, 0, 1, 0, 0, 0, 115, 3, '1', '01', 'D01', 115, 'B1', 'A01', '1101', 10000, '購置辦公用品', 'C1', '0', 1);
INSERT INTO actVisa (acmYear, acmNo, acmNo1, acvNo, acvNo1, acmNo2, acvNo2, acvBgtYear, acvBgtMonth, acvAccKind, acvBgtSourceCode, acvBgtDepCode, acvOutlayYear, acvBizCode, acvPlanCode, acvOutlayCode, acvMoney, acvMemo, acvCostKind, acvPrePayFlag, inspect)
    VALUES (115, 1, 0, 2, 0, 0, 0, 115, 3, '2', '02', 'D01', 115, 'B2', 'B02', '2201', 5000, '購置資訊設備', 'C2', '0', 2);

INSERT INTO payVisa (acmYear, acmNo, acmNo1, acvNo, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvShouldPayFlag, acvVisaMoney, acvMoney, acvDateMemo, acvMemo, acvFinalKind, acvAdjustMoney, acvPassMoney, acvPassAdjustMoney, inspect, acvCostKind, acvBgtDepCode, FK_VisaNo, FK_DetailNo)
    VALUES (115, 1, 0, 1, 0, 0, 0, 115, 1, 1, 1, 'A01', 115, '1101', '01', '1', 'B1', '0', '0', 10000, 3000, '2026/03/05', '第一期款', '0', 0, 0, 0, 1, 'C1', 'D01', 0, 0);

INSERT INTO payVisaGBA (acmYear, acmNo, acmNo1, acvNo, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, gbaNo, acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvPrePayFlag)
    VALUES (115, 1, 0, 1, 0, 0, 0, 115, 1, 1, 1, 1, NULL, 115, '1101', '02', NULL, '0');
