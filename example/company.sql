-- A small company for the example and the tests: the settings record 'C2' and its upload folder,
-- a B2060 document with two cost groups (G1, G2) and two settlement lines, its previous batch 7 of
-- journal vouchers (the host's tables of objects 29 and 28), a C2050 posting and a C2055 record.
INSERT INTO [@C2060] (Code, Name, U_UpType, U_UpEntry, U_UpFile) VALUES ('C2', 'Settings', '0', 0, '/tmp/InventoryPostingUdos-upload');
INSERT INTO [@B2060] (DocEntry, U_BatchNum) VALUES (1, 7);
INSERT INTO [@B2061] (DocEntry, LineId, U_LineType, U_Object, U_Code, U_CostGrp, U_Memo, U_Ref1) VALUES
    (1, 1, '2', 'W_MCTTL', 'A', 'G1', 'Overhead G1', 'R1'),
    (1, 2, '2', 'W_MCTTL', 'A', 'G2', 'Overhead G2', 'R2'),
    (1, 3, '2', 'C2040', 'B', 'G1', 'Not carried over', 'R3'),
    (1, 4, '2', 'B2050', 'C', 'G1', 'Zero stock', 'R4'),
    (1, 5, '2', 'B2051', 'D', 'G2', 'Warehouse account', 'R5');
INSERT INTO [@B2062] (DocEntry, LineId, U_Code, U_CostGrp, U_AcctCode, U_CardCode, U_LocManT, U_Debit, U_Credit, U_OcrCode1, U_Memo, U_DocDate, U_BPLId) VALUES
    (1, 1, 'A', 'G1', '5001', 'V01', 'Y', 100, 0, 'P1', 'Overhead', '2026-12-01', 1),
    (1, 2, 'A', 'G1', '1401', 'V01', 'N', 0, 100, 'P1', 'Overhead', '2026-12-01', 0),
    (1, 3, 'A', 'G2', '5001', '', 'N', 50, 0, 'P2', 'Overhead', '2026-12-01', 0),
    (1, 4, 'A', 'G2', '1401', '', 'N', 0, 50, 'P2', 'Overhead', '2026-12-01', 0),
    (1, 5, 'B', 'G1', '5002', '', 'N', 30, 0, 'P1', 'Not carried', '2026-12-01', 0),
    (1, 6, 'B', 'G1', '1402', '', 'N', 0, 30, 'P1', 'Not carried', '2026-12-01', 0),
    (1, 7, 'C', 'G1', '5003', '', 'N', 20, 0, 'P1', 'Zero stock', '2026-12-01', 0),
    (1, 8, 'C', 'G1', '1403', '', 'N', 0, 20, 'P1', 'Zero stock', '2026-12-01', 0),
    (1, 9, 'D', 'G2', '5004', '', 'N', 10, 0, 'P2', 'Warehouse', '2026-12-01', 0),
    (1, 10, 'D', 'G2', '1404', '', 'N', 0, 10, 'P2', 'Warehouse', '2026-12-01', 0);
INSERT INTO [@B2065] (DocEntry, LineId, U_DocDate, U_Memo, U_TrsType, U_BsEntry) VALUES
    (1, 1, '2026-12-02', 'Invoice', '13', 11),
    (1, 2, '2026-12-03', 'Goods receipt', '59', 12);
INSERT INTO [@B2066] (DocEntry, LineId, U_JsLine, U_AcctCode, U_CardCode, U_LocManT, U_Debit, U_Credit, U_Memo, U_BPLId) VALUES
    (1, 1, 1, '1122', 'C01', 'Y', 200, 0, 'Receivable', 0),
    (1, 2, 1, '6001', '', 'N', 0, 200, 'Revenue', 0),
    (1, 3, 2, '1405', '', 'N', 80, 0, 'Stock', 0),
    (1, 4, 2, '2202', '', 'N', 0, 80, 'Payable', 0);
CREATE TABLE OBJ29 (BatchNum int, Memo nvarchar(50));
CREATE TABLE OBJ28 (BatchNum int, TransId int);
CREATE TABLE OBJ28_12 (BatchNum int, TransId int, Account nvarchar(15));
CREATE TABLE OBJ28_13 (BatchNum int, TransId int, Account nvarchar(15));
INSERT INTO OBJ29 VALUES (7, 'Previous batch'), (8, 'Another batch');
INSERT INTO OBJ28 VALUES (7, 1);
INSERT INTO OBJ28_12 VALUES (7, 1, '5001');
INSERT INTO OBJ28_13 VALUES (7, 1, '1401');
INSERT INTO [@C2050] (DocEntry, Status, U_UpType) VALUES (1, 'O', '0');
INSERT INTO [@C2055] (DocEntry, Status, U_UpType, U_ToEntry, U_ToEntry1, U_Confirm) VALUES (1, 'O', '0', 1, 1, 'Y');
