-- The job tests' data, in this year's ROC (民國) year: y() is today's ROC year and d(month, day)
-- this year's western date "yyyy/MM/dd". Voucher n has word number A<n>; each test reads its own
-- group number (acpGroupNo).
CREATE FUNCTION pg_temp.y() RETURNS int AS 'SELECT EXTRACT(YEAR FROM CURRENT_DATE)::int - 1911' LANGUAGE sql;
CREATE FUNCTION pg_temp.d(int, int) RETURNS varchar AS 'SELECT to_char(make_date(EXTRACT(YEAR FROM CURRENT_DATE)::int, $1, $2), ''YYYY/MM/DD'')' LANGUAGE sql;
-- An advance line of voucher n (line acvNo2 = no2) in group grp, paid on month/day.
CREATE FUNCTION pg_temp.advance(n int, grp varchar, money numeric, month int, day int, exch varchar, wexch varchar, no2 int) RETURNS void AS $$
    INSERT INTO actMain SELECT pg_temp.y(), n, 'A' || n, NULL, NULL, '受款人' || n, 'D01', 'U001', 'D01', '1', pg_temp.d(month, day), '摘要' || n
        WHERE NOT EXISTS (SELECT 1 FROM actMain WHERE acmNo = n);
    INSERT INTO ActPay SELECT pg_temp.y(), n, pg_temp.y(), n, month, day, grp, '暫付' || n, 1, '1', pg_temp.d(month, day), pg_temp.d(month, day)
        WHERE NOT EXISTS (SELECT 1 FROM ActPay WHERE acmNo = n);
    INSERT INTO ActPayVisa (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPrePayFlag,
            acvOutlayYear, acvBgtSourceCode, acvAccKind, acvPlanCode, acvOutlayCode, acvBizCode, acvMoney, acvExchNo, acvWExchNo)
        VALUES (pg_temp.y(), n, 0, 0, 1, 0, no2, pg_temp.y(), n, 1, '1', pg_temp.y(), 'S1', '1', 'P01', 'O1', 'B01', money, exch, wexch);
$$ LANGUAGE sql;
-- The settlement of voucher n's advance line, paid on month/day.
CREATE FUNCTION pg_temp.settle(n int, money numeric, adjust numeric, month int, day int) RETURNS void AS $$
    INSERT INTO ActPay1 SELECT pg_temp.y(), n, pg_temp.y(), n, 1, NULL, month, day, acpGroupNo, '轉正' || n, pg_temp.d(month, day), pg_temp.d(month, day)
        FROM ActPay WHERE acmNo = n;
    INSERT INTO ActPayVisa1 (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1,
            acvPrePayFlag, acvMoney, acvAdjustMoney)
        VALUES (pg_temp.y(), n, 0, 0, 1, 0, 0, pg_temp.y(), n, 1, 1, 1, '2', money, adjust);
$$ LANGUAGE sql;

INSERT INTO sysMenu VALUES ('1', '付款憑證交易計價', 'mod=1&frmid=FrmFindData.aspx'),
    ('2', '付款憑證匯款', 'mod=1&frmid=FrmFindData.aspx&TargetPage=FrmGBA2Voucher.aspx');
INSERT INTO codDepartName VALUES ('D01', '會計室'), ('D02', '總務處');
INSERT INTO codTeam VALUES ('T1', 'T1 第一組');
INSERT INTO codAccKind VALUES ('1', '經常門'), ('2', '資本門');
INSERT INTO codBgtSource VALUES (pg_temp.y(), 'S1', '本府'), (pg_temp.y() - 1, 'S9', '去年來源');
INSERT INTO codDepBiz VALUES (pg_temp.y(), 'D01', 'B01', '一般業務');
INSERT INTO codPlanCode VALUES (pg_temp.y(), 'P01', '行政管理', 1, pg_temp.d(1, 1), NULL, NULL),
    (pg_temp.y(), 'P03', '已停計畫', 1, pg_temp.d(1, 1), 'Y', pg_temp.d(1, 2)),
    (pg_temp.y() - 1, 'P09', '舊年度計畫', 1, NULL, NULL, NULL);
INSERT INTO codOutlayCode VALUES (pg_temp.y(), 'O1', '業務費'), (pg_temp.y() - 1, 'O9', '去年科目');
INSERT INTO GBA_ActTran VALUES (pg_temp.y(), 1, '', '', '', '', 'A1', 'D', 'T1');

-- G1: lists, totals and the exchange-number state: A1 has numbers and a settlement, A2 none.
SELECT pg_temp.advance(1, 'G1', 1000, 1, 5, 'X1', 'W1', 0), pg_temp.settle(1, 800, 200, 2, 5), pg_temp.advance(2, 'G1', 3000, 1, 6, NULL, NULL, 0);
INSERT INTO actVisa VALUES (pg_temp.y(), 1, 1, pg_temp.y() - 1, 'P09', 'O9');
-- Voucher 3 differs from all others in every filter the list has.
SELECT pg_temp.advance(3, 'G3', 120000, 3, 3, NULL, NULL, 0);
UPDATE actMain SET acmTopWordNum = 'T3', acmPayName = '大同公司', acmWorkUnitNo = 'D02', acmBgtUnitNo = 'D02', acmWorkUserNo = 'U003' WHERE acmNo = 3;
UPDATE ActPayVisa SET acmNo2 = 1, acvOutlayYear = pg_temp.y() - 1, acvBgtSourceCode = 'S2', acvAccKind = '2', acvPlanCode = 'P02',
    acvOutlayCode = 'O2', acvBizCode = 'B02', acvMemo = '設備採購' WHERE acmNo = 3;
INSERT INTO actMain2 VALUES (pg_temp.y(), 3, 0, 1, '大同公司', 'C001');
-- GP: 25 lines, two pages.
SELECT pg_temp.advance(n, 'GP', 100, 1, 10, NULL, NULL, 0) FROM generate_series(10, 34) n;
-- G40, G43: saves; G41: A41 (listed first) and A42, for a rollback; G44: a failing GBA2 save.
SELECT pg_temp.advance(40, 'G40', 500, 1, 7, NULL, NULL, 0), pg_temp.settle(40, 400, 100, 2, 7),
    pg_temp.advance(41, 'G41', 500, 1, 20, 'OLD41', NULL, 0), pg_temp.advance(42, 'G41', 500, 1, 8, 'OLD42', NULL, 0),
    pg_temp.advance(43, 'G43', 500, 1, 9, NULL, NULL, 0), pg_temp.settle(43, 400, 100, 2, 9),
    pg_temp.advance(44, 'G44', 500, 1, 11, NULL, 'OLD44', 0);
-- G50: two advance lines that differ only in acvNo2, and the settlement of the first.
SELECT pg_temp.advance(50, 'G50', 700, 1, 12, NULL, NULL, 0), pg_temp.advance(50, 'G50', 900, 1, 12, NULL, NULL, 1), pg_temp.settle(50, 600, 100, 2, 12);
-- G60: a payee name with an ampersand.
SELECT pg_temp.advance(60, 'G60', 600, 1, 13, NULL, NULL, 0);
UPDATE actMain SET acmPayName = '受款人&甲' WHERE acmNo = 60;
