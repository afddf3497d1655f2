-- Sample data for the example: user demo, orders with positions and three print configurations.
CREATE TABLE IF NOT EXISTS ORD (ord_nr integer PRIMARY KEY, ord_customer text, ord_date date, ord_amount numeric(12,2));
CREATE TABLE IF NOT EXISTS POS (pos_ord integer, pos_nr integer, pos_article text, pos_qty integer, PRIMARY KEY (pos_ord, pos_nr));
DELETE FROM POS;
DELETE FROM ORD;
INSERT INTO ORD VALUES
  (1001, 'Bäckerei Huber', '2026-11-02', 240.50),
  (1002, 'Café Lindner', '2026-11-09', 99.00),
  (1003, 'Hotel Seeblick', '2026-11-17', 1280.00),
  (1004, 'Metzgerei Wolf', '2026-12-01', 57.30);
INSERT INTO POS VALUES
  (1001, 1, 'Mehl Type 550', 20), (1001, 2, 'Hefe', 5),
  (1002, 1, 'Kaffeebohnen', 3),
  (1003, 1, 'Bettwäsche', 40), (1003, 2, 'Handtücher', 80),
  (1004, 1, 'Gewürzmischung', 6);

DELETE FROM S001 WHERE S001_UserId = 'demo';
INSERT INTO S001 (S001_UserId, S001_Group) VALUES ('demo', 'DEMO');

DELETE FROM S998 WHERE S998_Type = 'TABLE' AND S998_Key IN ('Orders', 'Positions');
INSERT INTO S998 (S998_Lang, S998_Type, S998_Key, S998_Text) VALUES
  ('DE', 'TABLE', 'Orders', 'Aufträge'), ('DE', 'TABLE', 'Positions', 'Positionen');

DELETE FROM S997 WHERE S997_Group = 'DEMO' AND S997_ApplKz = 'DG1K800';
INSERT INTO S997 (S997_Group, S997_ApplKz, S997_Name, S997_Type, S997_Xml) VALUES
('DEMO', 'DG1K800', 'ORDERS', 'PRINT', '<root>
  <REPORT>Orders.rpt</REPORT>
  <TABLE>ORD</TABLE>
  <PREVIEW>1</PREVIEW>
  <SQLLIST>SELECT ord_nr, ord_customer, ord_date, ord_amount FROM ORD ORDER BY ord_nr</SQLLIST>
  <SQLLISTFIELD>ord_nr;ord_customer;ord_date;ord_amount</SQLLISTFIELD>
  <SQLDATA>SELECT _TMPTABLE_Text1 AS ord_nr, _TMPTABLE_Text2 AS customer, _TMPTABLE_Text3 AS ord_date, _TMPTABLE_Num4 AS amount FROM _TMPTABLE ORDER BY _TMPTABLE_ID</SQLDATA>
  <SUBREPORT><REPORT><NAME>Pos</NAME><SQLDATA>SELECT pos_ord, pos_nr, pos_article, pos_qty FROM POS WHERE pos_ord IN (SELECT _TMPTABLE_Num1 FROM _TMPTABLE) ORDER BY pos_ord, pos_nr</SQLDATA></REPORT></SUBREPORT>
  <FOODLINE><FOMID>info@example.org</FOMID><FURIGHT>Demo GmbH</FURIGHT></FOODLINE>
</root>'),
('DEMO', 'DG1K800', 'ORDERS_RDL', 'PRINT', '<root>
  <REPORT>Orders.rdl</REPORT>
  <TABLE>ORD</TABLE>
  <PREVIEW>1</PREVIEW>
  <SQLLIST>SELECT ord_nr, ord_customer, ord_date, ord_amount FROM ORD ORDER BY ord_nr</SQLLIST>
  <SQLLISTFIELD>ord_nr;ord_customer;ord_date;ord_amount</SQLLISTFIELD>
  <SQLDATA>SELECT * FROM _TMPTABLE ORDER BY _TMPTABLE_ID</SQLDATA>
</root>');
-- ORDERS_PDF: ORDERS without preview, exported to a folder.
INSERT INTO S997 (S997_Group, S997_ApplKz, S997_Name, S997_Type, S997_Xml)
SELECT S997_Group, S997_ApplKz, 'ORDERS_PDF', S997_Type,
       replace(S997_Xml, '<PREVIEW>1</PREVIEW>', '<PREVIEW>0</PREVIEW><EXPORTPATH>/tmp/ks800export</EXPORTPATH>')
FROM S997 WHERE S997_Group = 'DEMO' AND S997_ApplKz = 'DG1K800' AND S997_Name = 'ORDERS';
