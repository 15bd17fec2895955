-- Sample data for ./run.sh start, in this year's ROC (民國) year: y() is today's ROC year and
-- d(month, day) this year's western date "yyyy/MM/dd". Run by the SQL Server stand-in on PostgreSQL.
CREATE FUNCTION pg_temp.y() RETURNS int AS 'SELECT EXTRACT(YEAR FROM CURRENT_DATE)::int - 1911' LANGUAGE sql;
CREATE FUNCTION pg_temp.d(int, int) RETURNS varchar AS 'SELECT to_char(make_date(EXTRACT(YEAR FROM CURRENT_DATE)::int, $1, $2), ''YYYY/MM/DD'')' LANGUAGE sql;

INSERT INTO sysMenu VALUES ('1', '付款憑證交易計價', 'mod=1&frmid=FrmFindData.aspx'),
    ('2', '付款憑證匯款', 'mod=1&frmid=FrmFindData.aspx&TargetPage=FrmGBA2Voucher.aspx');
INSERT INTO codDepartName VALUES ('D01', '會計室'), ('D02', '總務處');
INSERT INTO codTeam VALUES ('T1', 'T1 第一組'), ('T2', 'T2 第二組');
INSERT INTO codAccKind VALUES ('1', '經常門'), ('2', '資本門');
INSERT INTO codBgtSource VALUES (pg_temp.y(), 'S1', '本府'), (pg_temp.y(), 'S2', '中央補助');
INSERT INTO codDepBiz VALUES (pg_temp.y(), 'D01', 'B01', '一般業務'), (pg_temp.y(), 'D02', 'B02', '採購業務');
INSERT INTO codPlanCode VALUES (pg_temp.y(), 'P01', '行政管理', 1, pg_temp.d(1, 1), NULL, NULL),
    (pg_temp.y(), 'P02', '設備購置', 1, pg_temp.d(1, 1), NULL, NULL),
    (pg_temp.y() - 1, 'P09', '舊年度計畫', 1, NULL, NULL, NULL);
INSERT INTO codDepPlan VALUES (pg_temp.y(), 'D01', 'P01'), (pg_temp.y(), 'D02', 'P02');
INSERT INTO codOutlayCode VALUES (pg_temp.y(), 'O1', '業務費'), (pg_temp.y(), 'O2', '設備及投資'), (pg_temp.y() - 1, 'O1', '業務費');
INSERT INTO codPlanOutlay VALUES (pg_temp.y(), 'P01', 'O1'), (pg_temp.y(), 'P02', 'O2');
INSERT INTO GBA_ActTran VALUES (pg_temp.y(), 1, '', '', '', '', 'A1', 'D', 'T1');

INSERT INTO actMain VALUES
    (pg_temp.y(), 1, 'A0001', NULL, NULL, '王小明', 'D01', 'U001', 'D01', '1', pg_temp.d(1, 3), '差旅費'),
    (pg_temp.y(), 2, 'A0002', NULL, NULL, '大同公司', 'D02', 'U002', 'D02', '1', pg_temp.d(1, 8), '設備採購');
INSERT INTO actVisa VALUES (pg_temp.y(), 1, 1, pg_temp.y() - 1, 'P09', 'O1');

INSERT INTO ActPay VALUES
    (pg_temp.y(), 1, pg_temp.y(), 1, 1, 5, 'G001', '差旅暫付', 1, '1', pg_temp.d(1, 5), pg_temp.d(1, 5)),
    (pg_temp.y(), 2, pg_temp.y(), 2, 1, 10, NULL, '設備暫付', 1, '1', pg_temp.d(1, 10), pg_temp.d(1, 10));
INSERT INTO ActPayVisa (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo,
        acvPrePayFlag, acvOutlayYear, acvBgtSourceCode, acvAccKind, acvPlanCode, acvOutlayCode, acvBizCode, acvMemo, acvMoney) VALUES
    (pg_temp.y(), 1, 0, 0, 1, 0, 0, pg_temp.y(), 1, 1, '1', pg_temp.y(), 'S1', '1', 'P01', 'O1', 'B01', '差旅暫付', 5000),
    (pg_temp.y(), 2, 0, 0, 1, 0, 0, pg_temp.y(), 2, 1, '1', pg_temp.y(), 'S2', '2', 'P02', 'O2', 'B02', '設備暫付', 120000);
INSERT INTO ActPay1 VALUES (pg_temp.y(), 1, pg_temp.y(), 1, 1, NULL, 1, 20, 'G001', '差旅轉正', pg_temp.d(1, 20), pg_temp.d(1, 20));
INSERT INTO ActPayVisa1 (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1,
        acvPrePayFlag, acvOutlayYear, acvBgtSourceCode, acvAccKind, acvPlanCode, acvOutlayCode, acvBizCode, acvMemo, acvMoney, acvAdjustMoney) VALUES
    (pg_temp.y(), 1, 0, 0, 1, 0, 0, pg_temp.y(), 1, 1, 1, 1, '2', pg_temp.y(), 'S1', '1', 'P01', 'O1', 'B01', '差旅轉正', 4200, 800);
