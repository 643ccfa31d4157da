-- Seed data for the example and the tests: record 115-1 (word W001) has two prepaid visa lines on
-- payment 1; payment 2 has already offset 300 of the first, with a GBA row. Record 115-2 has spent 200
-- of plan P02's budget of 100 for outlay 31. Record 115-3's one line is used up by an offset that
-- already has a voucher number. Record 115-4's line is paid in year 116, and payment 2 has offset 100 of
-- it, with a GBA row.
TRUNCATE codDepCode, codAccKind, codBgtSource, codPlanCode, codOutlayCode, codBizCode, ActMain, ActBudget, ActPayVisa, ActPayVisa1, ActPayVisa1GBA;
INSERT INTO codDepCode VALUES ('D01', '會計室', NULL), ('D02', '總務處', NULL), ('D09', '已裁撤單位', '2020-01-01');
INSERT INTO codAccKind VALUES ('1', '經常門'), ('2', '資本門');
INSERT INTO codBgtSource VALUES (115, '01', '中央補助', NULL), (115, '02', '自籌', NULL);
INSERT INTO codPlanCode VALUES (115, 'P01', '行政管理', 'A1', '12', 'D01', NULL), (115, 'P02', '設備購置', 'A2', '22', 'D01', NULL),
  (115, 'P03', '其他計畫', 'A3', '11', 'D01', NULL);
INSERT INTO codOutlayCode VALUES (115, '21', '業務費', 1, NULL), (115, '2101', '差旅費', 2, NULL), (115, '2102', '印刷費', 2, NULL),
  (115, '31', '設備費', 1, NULL), (115, '3101', '機械設備', 2, NULL);
INSERT INTO codBizCode VALUES (115, 'B01', '一般行政', 'D01', NULL);
INSERT INTO ActMain VALUES (115, 1, 'W001', 'D01'), (115, 2, 'W002', 'D01'), (115, 3, 'W003', 'D01'), (115, 4, 'W004', 'D01');
INSERT INTO ActBudget VALUES (115, 1, 'P01', '21', '01', '1', 'D01', 5000), (115, 1, 'P02', '31', '01', '2', 'D01', 100);
INSERT INTO ActPayVisa VALUES
  (115, 1, 1, 0, 0, 0, 0, 115, 1, 1, 115, 3, '1', '01', 'D01', 115, 'B01', 'P01', '2101', 1000, '國內出差', '1', '0', '1150301,1150315'),
  (115, 1, 2, 0, 0, 0, 0, 115, 1, 1, 115, 4, '2', '01', 'D01', 115, NULL, 'P02', '3101', 500, '購置設備', '1', '0', '1150401'),
  (115, 2, 1, 0, 0, 0, 0, 115, 1, 1, 115, 4, '2', '01', 'D01', 115, NULL, 'P02', '3101', 200, '購置設備', '1', '0', NULL),
  (115, 3, 1, 0, 0, 0, 0, 115, 1, 1, 115, 5, '1', '01', 'D01', 115, 'B01', 'P01', '2102', 100, '印製手冊', '1', '0', NULL),
  (115, 4, 1, 0, 0, 0, 0, 116, 1, 1, 115, 6, '1', '01', 'D01', 115, 'B01', 'P01', '2101', 400, '跨年度支付', '1', '0', NULL);
INSERT INTO ActPayVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv,
  acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvVisaMoney, acvMoney, acvMemo,
  acvFinalKind, acvAdjustMoney, acvPassMoney, acvPassAdjustMoney, inspect, acvExchNo) VALUES
  (115, 1, 1, 0, 0, 0, 0, 115, 1, 1, 2, 1, 1, 'P01', 115, '2101', '01', '1', 'B01', '0', 1000, 300, '第一次沖銷', '0', 0, 0, 0, '0', NULL),
  (115, 2, 1, 0, 0, 0, 0, 115, 1, 1, 1, 1, 2, 'P02', 115, '3101', '01', '2', NULL, '0', 200, 200, '設備沖銷', '1', 0, 0, 0, '0', NULL),
  (115, 3, 1, 0, 0, 0, 0, 115, 1, 1, 1, 1, 3, 'P01', 115, '2102', '01', '1', 'B01', '0', 100, 100, '手冊沖銷', '1', 0, 0, 0, '0', 'V001'),
  (115, 4, 1, 0, 0, 0, 0, 116, 1, 1, 2, 1, 4, 'P01', 115, '2101', '01', '1', 'B01', '0', 400, 100, '跨年度沖銷', '0', 0, 0, 0, '0', NULL);
INSERT INTO ActPayVisa1GBA VALUES (115, 1, 1, 0, 0, 0, 0, 115, 1, 1, 2, 1, 1, 'P02', 115, '3101', '02', '2', '1'),
  (115, 4, 1, 0, 0, 0, 0, 116, 1, 1, 2, 1, 4, 'P02', 115, '3101', '02', '2', '1');
