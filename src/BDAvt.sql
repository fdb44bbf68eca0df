-- The point-of-sale database as it stands before step 1 of claActBDAvt: what the steps alter or select.
CREATE TABLE AvtVersion (AvtVersion_Vector char(100));
INSERT INTO AvtVersion VALUES ('000000000000000000000');
CREATE TABLE AvtLoc (
    AvtLoc_Cve char(1) NOT NULL PRIMARY KEY, AvtLoc_Des char(80), AvtLoc_Url char(100),
    AvtLoc_Emp char(80), AvtLoc_Dom char(80), AvtLoc_Col char(80), AvtLoc_Ciu char(80),
    AvtLoc_Rfc char(13), AvtLoc_Iva decimal (18,2), AvtLoc_Inc decimal (18,2), AvtLoc_VecSup char(100));
CREATE TABLE AvtPrm (AvtPrm_Cve char(1) NOT NULL PRIMARY KEY);
CREATE TABLE AvtCta (
    AvtCta_Fol char(10), AvtCta_Cta char(6), AvtCta_Hor char(4), AvtCta_Loc char(1), AvtCta_Mea char(4),
    AvtCta_Nma int, AvtCta_Cla char(1), AvtCta_Car decimal (18,2), AvtCta_Iva decimal (18,2),
    AvtCta_Cob decimal (18,2), AvtCta_Cam decimal (18,2), AvtCta_Pos char(2), AvtCta_Per int,
    AvtCta_Caj char(4), AvtCta_Hco char(4), AvtCta_Cli char(6), AvtCta_Reg char(5), AvtCta_Ptr char(5),
    AvtCta_Trf char(6), AvtCta_Ct2 char(6), AvtCta_Not char(1), AvtCta_Fec datetime);
CREATE TABLE AvtEmp (AvtEmp_Cve char(4) NOT NULL PRIMARY KEY, AvtEmp_Nol char(24), AvtEmp_Noc char(12));
CREATE TABLE AvtVod (
    AvtVod_Plu char(5), AvtVod_Hor char(4), AvtVod_Fec datetime, AvtVod_Pos char(2), AvtVod_Cta char(6),
    AvtVod_Not char(1), AvtVod_Qty char(1), AvtVod_Vod char(1), AvtVod_Noc char(12),
    AvtVod_Can decimal (18,4), AvtVod_Imp decimal (18,4), AvtVod_Des decimal (18,4), AvtVod_Mea char(4),
    AvtVod_Meo char(4), AvtVod_Loc char(1), AvtVod_Ger char(4), AvtVod_Pro decimal (18,4),
    AvtVod_Rcd char(5), AvtVod_Ptr char(5), AvtVod_Nol char(24));
CREATE TABLE AvtAn9 (
    AvtAn9_Cta char(6), AvtAn9_Hor char(4), AvtAn9_Plu char(5), AvtAn9_Noc char(12),
    AvtAn9_Imp decimal (18,2), AvtAn9_Mea char(4), AvtAn9_Meo char(4), AvtAn9_Ptr char(5),
    AvtAn9_Rcd char(5), AvtAn9_Loc char(1));
CREATE TABLE AvtCli (AvtCli_Nol char(40), AvtCli_Dom char(40), AvtCli_Col char(40), AvtCli_Ciu char(40));
CREATE TABLE AvtPlu (
    AvtPlu_Plu char(5), AvtPlu_Cta char(6), AvtPlu_Mea char(4), AvtPlu_Loc char(1),
    AvtPlu_Can decimal (18,4), AvtPlu_Imp decimal (18,4));
GO
CREATE VIEW vwPlus18 AS
SELECT AvtPlu_Mea AS aMea, AvtPlu_Cta AS aCta, AvtPlu_Can AS aCan, AvtPlu_Imp AS aImp, AvtPlu_Loc AS aLoc
FROM AvtPlu
