INSERT INTO codDep (depCode, depName, depStopDate) VALUES
    ('D01', '總務處', NULL),
    ('D02', '會計室', NULL),
    ('D03', '資訊中心', ''),
    ('D09', '舊工務課', '2020/12/31');

INSERT INTO codAccKind (akdCode, akdName) VALUES ('1', '經常門'), ('2', '資本門');

INSERT INTO codBgtSource (orgCode, orgName) VALUES
    ('10', '本年度預算'), ('20', '以前年度保留'), ('30', '第二預備金');

INSERT INTO codPlanCategory (plnCateCode, plnCateName) VALUES
    ('1_2', '一般計畫'), ('2_2', '專案計畫'), ('1_1', '非計畫');

INSERT INTO codPlan (plnYear, plnPlanCode, plnPlanName, plnAliasNo, plnDepCode, plnCategory, plnStopDate) VALUES
    (2026, 'P001', '行政管理', 'A-01', 'D01', '1_2', NULL),
    (2026, 'P002', '資訊業務', 'A-02', 'D01', '2_2', NULL),
    (2026, 'P003', '非計畫支出', 'A-03', 'D01', '1_1', NULL),
    (2026, 'P004', '停辦計畫', 'A-04', 'D01', '1_2', '2025/12/31'),
    (2026, 'P101', '會計業務', 'B-01', 'D02', '1_2', NULL);

INSERT INTO codBiz (bizYear, bizCode, bizName, bizDepCode, bizStopDate) VALUES
    (2026, 'B01', '一般行政', 'D01', NULL),
    (2026, 'B02', '資訊推動', 'D01', NULL),
    (2026, 'B11', '會計作業', 'D02', NULL);

INSERT INTO codOutlay (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel, oulStopDate) VALUES
    (2026, '02', '業務費', 1, NULL),
    (2026, '0203', '通訊費', 2, NULL),
    (2026, '020301', '郵資', 3, NULL),
    (2026, '020302', '電話費', 3, NULL),
    (2026, '020309', '電報費', 3, '2025/06/30'),
    (2026, '0251', '國內旅費', 2, NULL),
    (2026, '025101', '國內出差旅費', 3, NULL),
    (2026, '03', '設備及投資', 1, NULL),
    (2026, '0319', '雜項設備', 2, NULL),
    (2026, '031901', '雜項設備費', 3, NULL),
    (2026, '04', '獎補助費', 1, NULL),
    (2026, '0475', '獎勵及慰問', 2, NULL),
    (2026, '047501', '獎勵費', 3, NULL);

INSERT INTO actBudget (bgtYear, bgtDepCode, bgtPlanCode, bgtOutlayCode, bgtSourceCode, bgtAccKind, bgtMoney) VALUES
    (2026, 'D01', 'P001', '02', '10', '1', 100000),
    (2026, 'D01', 'P001', '02', '30', '1', 20000),
    (2026, 'D01', 'P001', '04', '10', '1', 50000),
    (2026, 'D01', 'P002', '03', '10', '2', 200000),
    (2026, 'D02', 'P101', '02', '10', '1', 30000);

-- Voucher 1 has saved lines (line 3 next year); 2 and 5 to 12 have none; 3 and 4 share the top
-- word number T100, under which acvNo 7 is the highest stored; that line's plan and outlay are
-- stopped since.
INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmTopWordNum, acmSourWordNum, acmBgtUnitNo, acmWorkUnitNo) VALUES
    (2026, 1, 'W001', NULL, NULL, 'D01', 'D02'),
    (2026, 2, 'W002', NULL, NULL, NULL, 'D02'),
    (2026, 3, 'W003', 'T100', NULL, 'D01', 'D01'),
    (2026, 4, 'W004', 'T100', NULL, 'D01', 'D01'),
    (2026, 5, 'W005', NULL, NULL, 'D01', 'D01'),
    (2026, 6, 'W006', NULL, NULL, 'D01', 'D01'),
    (2026, 7, 'W007', NULL, NULL, 'D01', 'D01'),
    (2026, 8, 'W008', NULL, NULL, 'D01', 'D01'),
    (2026, 9, 'W009', NULL, NULL, 'D01', 'D01'),
    (2026, 10, 'W010', NULL, NULL, 'D01', 'D01'),
    (2026, 11, 'W011', NULL, NULL, 'D01', 'D01'),
    (2026, 12, 'W012', NULL, NULL, 'D01', 'D01');

INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind,
                     acvBizCode, acvPrePayFlag, acvMoney, acvMemo, inspect, acvNextYearFlag, acvBgtDepCode, acvPlanCateCode, acvCostKind, acvBgtSourCnt) VALUES
    (2026, 1, 1, 2026, 3, 'P001', 2026, '020301', '10', '1', 'B01', '0', 12345.678, '郵寄公文', '1', '0', 'D01', '1_2', '', 0),
    (2026, 1, 2, 2026, 3, 'P002', 2026, '031901', '10', '2', 'B02', '1', 2000, '購置印表機', '0', '0', 'D01', NULL, '', 0),
    (2026, 3, 7, 2026, 3, 'P004', 2026, '020309', '10', '1', 'B01', '0', 300, '電報費', '0', '0', 'D01', '1_2', '', 0);

INSERT INTO actVisaMore (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind,
                         acvBizCode, acvPrePayFlag, acvMoney, acvMemo, inspect, acvNextYearFlag, acvBgtDepCode, acvPlanCateCode, acvCostKind, acvBgtSourCnt) VALUES
    (2026, 1, 3, 2027, 1, 'P001', 2026, '020302', '10', '1', 'B01', '0', 500, '次年電話費', '0', '1', 'D01', '1_2', '', 0);
