-- Tables of the voucher lines (actVisa, next-year lines in actVisaMore), the vouchers, the code
-- lists and the budget. Stop dates are 'yyyy/MM/dd' text; a code without one stays listed.
CREATE TABLE actMain (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmWordNum varchar(20),
    acmTopWordNum varchar(20),
    acmSourWordNum varchar(20),
    acmBgtUnitNo varchar(10),
    acmWorkUnitNo varchar(10),
    PRIMARY KEY (acmYear, acmNo)
);

CREATE TABLE actVisa (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acvBgtYear int,
    acvBgtMonth int,
    acvPlanCode varchar(20),
    acvOutlayYear int,
    acvOutlayCode varchar(20),
    acvBgtSourceCode varchar(10),
    acvAccKind varchar(10),
    acvBizCode varchar(20),
    acvPrePayFlag varchar(1),
    acvMoney decimal(18,2),
    acvMemo varchar(200),
    inspect varchar(1),
    acvNextYearFlag varchar(1),
    acvBgtDepCode varchar(10),
    acvPlanCateCode varchar(10),
    acvCostKind varchar(10),
    acvBgtSourCnt int,
    PRIMARY KEY (acmYear, acmNo, acvNo)
);

-- The next-year lines keep the same columns, so that the two tables read as one (UNION ALL).
SELECT * INTO actVisaMore FROM actVisa WHERE 1 = 0;
ALTER TABLE actVisaMore ADD PRIMARY KEY (acmYear, acmNo, acvNo);

CREATE TABLE codDep (
    depCode varchar(10) PRIMARY KEY,
    depName varchar(50),
    depStopDate varchar(10)
);

CREATE TABLE codAccKind (
    akdCode varchar(10) PRIMARY KEY,
    akdName varchar(50)
);

CREATE TABLE codBgtSource (
    orgCode varchar(10) PRIMARY KEY,
    orgName varchar(50)
);

CREATE TABLE codPlanCategory (
    plnCateCode varchar(10) PRIMARY KEY,
    plnCateName varchar(50)
);

CREATE TABLE codPlan (
    plnYear int NOT NULL,
    plnPlanCode varchar(20) NOT NULL,
    plnPlanName varchar(100),
    plnAliasNo varchar(20),
    plnDepCode varchar(10),
    plnCategory varchar(10),
    plnStopDate varchar(10),
    PRIMARY KEY (plnYear, plnPlanCode)
);

CREATE TABLE codBiz (
    bizYear int NOT NULL,
    bizCode varchar(20) NOT NULL,
    bizName varchar(100),
    bizDepCode varchar(10),
    bizStopDate varchar(10),
    PRIMARY KEY (bizYear, bizCode)
);

-- codCodeVer is the year of the outlay codes; a code falls under the codes that begin it.
CREATE TABLE codOutlay (
    codCodeVer int NOT NULL,
    oulOutlayCode varchar(20) NOT NULL,
    oulOutlayName varchar(100),
    oulLevel int,
    oulStopDate varchar(10),
    PRIMARY KEY (codCodeVer, oulOutlayCode)
);

-- The budget of a department's plan, by level-1 outlay, source and account kind.
CREATE TABLE actBudget (
    bgtYear int NOT NULL,
    bgtDepCode varchar(10) NOT NULL,
    bgtPlanCode varchar(20) NOT NULL,
    bgtOutlayCode varchar(20) NOT NULL,
    bgtSourceCode varchar(10) NOT NULL,
    bgtAccKind varchar(10) NOT NULL,
    bgtMoney decimal(18,2),
    PRIMARY KEY (bgtYear, bgtDepCode, bgtPlanCode, bgtOutlayCode, bgtSourceCode, bgtAccKind)
);
