-- The add-on's user tables that the extensions read and write, with the fields they use.
-- Plain SQL that SQL Server and SQLite both take. [@C2055] is the object that StockPostingStatusUdo
-- extends: the first commit does not name it, so this code is chosen here.
CREATE TABLE [@C2060] (Code nvarchar(50) NOT NULL PRIMARY KEY, Name nvarchar(100), U_UpType nvarchar(10),
    U_UpEntry int, U_UpFile nvarchar(254));
CREATE TABLE [@C2050] (DocEntry int NOT NULL PRIMARY KEY, Status nvarchar(10), U_UpType nvarchar(10));
CREATE TABLE [@C2055] (DocEntry int NOT NULL PRIMARY KEY, Status nvarchar(10), U_UpType nvarchar(10),
    U_ToEntry int, U_ToEntry1 int, U_Confirm nvarchar(1));
CREATE TABLE [@B2060] (DocEntry int NOT NULL PRIMARY KEY, U_BatchNum int);
CREATE TABLE [@B2061] (DocEntry int NOT NULL, LineId int NOT NULL, U_LineType nvarchar(10), U_Object nvarchar(20),
    U_Code nvarchar(50), U_CostGrp nvarchar(50), U_Memo nvarchar(254), U_Ref1 nvarchar(100), U_Ref2 nvarchar(100),
    U_Ref3 nvarchar(100), PRIMARY KEY (DocEntry, LineId));
CREATE TABLE [@B2062] (DocEntry int NOT NULL, LineId int NOT NULL, U_Code nvarchar(50), U_CostGrp nvarchar(50),
    U_AcctCode nvarchar(15), U_CardCode nvarchar(15), U_LocManT nvarchar(1), U_Debit numeric(19,6), U_Credit numeric(19,6),
    U_OcrCode1 nvarchar(8), U_OcrCode2 nvarchar(8), U_OcrCode3 nvarchar(8), U_OcrCode4 nvarchar(8), U_OcrCode5 nvarchar(8),
    U_Memo nvarchar(254), U_Ref1 nvarchar(100), U_Ref2 nvarchar(100), U_Ref3 nvarchar(100), U_DocDate datetime,
    U_BPLId int, PRIMARY KEY (DocEntry, LineId));
CREATE TABLE [@B2065] (DocEntry int NOT NULL, LineId int NOT NULL, U_DocDate datetime, U_Memo nvarchar(254),
    U_Ref1 nvarchar(100), U_Ref2 nvarchar(100), U_Ref3 nvarchar(100), U_TrsType nvarchar(20), U_BsEntry int,
    PRIMARY KEY (DocEntry, LineId));
CREATE TABLE [@B2066] (DocEntry int NOT NULL, LineId int NOT NULL, U_JsLine int, U_AcctCode nvarchar(15),
    U_CardCode nvarchar(15), U_LocManT nvarchar(1), U_Debit numeric(19,6), U_Credit numeric(19,6),
    U_OcrCode1 nvarchar(8), U_OcrCode2 nvarchar(8), U_OcrCode3 nvarchar(8), U_OcrCode4 nvarchar(8), U_OcrCode5 nvarchar(8),
    U_Memo nvarchar(254), U_Ref1 nvarchar(100), U_Ref2 nvarchar(100), U_Ref3 nvarchar(100), U_BPLId int,
    PRIMARY KEY (DocEntry, LineId));
