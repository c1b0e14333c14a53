-- Sustituto de SQL Server: tablas y vistas de la base del ERP que lee el Servidor Web Dalrenix.
-- Tipos T-SQL; el sustituto los traduce a SQLite.

-- Maestros
CREATE TABLE GE_Cia (Cia varchar(4) PRIMARY KEY, NomCia varchar(60))
CREATE TABLE GE_Suc (Suc varchar(4) PRIMARY KEY, NomSuc varchar(60), MonSuc varchar(3), SucPrc varchar(4))
CREATE TABLE GE_Usr (Usr varchar(20) PRIMARY KEY, NomUsr varchar(60), Psw varchar(64), StUsr int)
CREATE TABLE GE_UsrXCia (Usr varchar(20), Cia varchar(4), SpfsSucAut varchar(1000), PRIMARY KEY (Usr, Cia))
CREATE TABLE GE_Mon (Mon varchar(3) PRIMARY KEY, SmbMon varchar(5), RdnVta decimal(19,4))
CREATE TABLE GE_Sis (MonSis varchar(3), TipTsaClt varchar(8))
CREATE TABLE GE_TsaCmb (TipTsa varchar(8), Mon varchar(3), FchTsa datetime, Tsa decimal(19,6), PRIMARY KEY (TipTsa, Mon, FchTsa))
CREATE TABLE GE_Um (Um varchar(8) PRIMARY KEY, NomUm varchar(60))
CREATE TABLE GE_Clt (Clt varchar(20) PRIMARY KEY, ClsClt int, NomClt varchar(60), NmbClt varchar(60), ApeClt varchar(60), PolPrc varchar(8), StClt int, TipOpVta int)
CREATE TABLE GE_Pvd (Pvd varchar(20) PRIMARY KEY, NomPvd varchar(60))
CREATE TABLE GE_Alm (Suc varchar(4), Alm varchar(4), NomAlm varchar(60), IndAlmVta bit, PRIMARY KEY (Suc, Alm))
CREATE TABLE GE_Dom (Dom varchar(8), ItmDom varchar(20), NomItmDom varchar(60), PRIMARY KEY (Dom, ItmDom))
CREATE VIEW GE_VwDom AS SELECT Dom, ItmDom, NomItmDom FROM GE_Dom
CREATE TABLE GE_OpDoc (OpDoc varchar(8) PRIMARY KEY, NomOpDoc varchar(60), ClsOpDoc int)
CREATE TABLE GE_ItmOpDoc (OpDoc varchar(8), ClsOpDoc int, ClsDoc int, CodDoc varchar(8), PRIMARY KEY (OpDoc, ClsDoc, CodDoc))
CREATE TABLE GE_PerCtb (PerCtb datetime PRIMARY KEY, FchPerDes datetime, FchPerHas datetime)
CREATE TABLE GE_Qry (IdQry varchar(20) PRIMARY KEY, NomQry varchar(60), DscQry varchar(255), Mdl varchar(8), VlrQry image)
CREATE TABLE GE_DefCcmp (TipCcmp varchar(8) PRIMARY KEY, NomTipCcmp varchar(60))

-- Productos
CREATE TABLE GE_Prd (Prd varchar(20) PRIMARY KEY, DscPrd varchar(100), AbvPrd varchar(30), StPrd int, LCiaAut varchar(100),
    LSpfUmPsn varchar(100), FchIni datetime, TipIvn int, StmMdf datetime, UsrMdf varchar(20))
CREATE TABLE GE_PrdxUm (Prd varchar(20), Um varchar(8), EsBas bit, EsVta bit, EsCmp bit, PRIMARY KEY (Prd, Um))
CREATE VIEW GE_VwPrdUm AS SELECT PrdxUm.Prd, PrdxUm.Um UmPsn, Prd.DscPrd FROM GE_PrdxUm PrdxUm INNER JOIN GE_Prd Prd ON Prd.Prd = PrdxUm.Prd WHERE PrdxUm.EsBas = 1
CREATE TABLE GE_PrdXAlt (Prd varchar(20), UmPrd varchar(8), Alt varchar(20), UmAlt varchar(8), PRIMARY KEY (Prd, UmPrd, Alt, UmAlt))
CREATE TABLE GE_PrdXEqu (Equ varchar(60), TipOri int, Ori varchar(60), Prd varchar(20), UmPrd varchar(8), PRIMARY KEY (Equ, TipOri, Ori))
CREATE TABLE GE_PrdxUbi (Suc varchar(4), Alm varchar(4), Prd varchar(20), Ubi varchar(20), PRIMARY KEY (Suc, Alm, Prd))
CREATE TABLE GE_Fot (Cet int, IdEtd varchar(20), Vfot varchar(8), Img image, StmMdf datetime, UsrMdf varchar(20), PRIMARY KEY (Cet, IdEtd, Vfot))
CREATE TABLE GE_Agp (Agp varchar(8), Cet int, NomAgp varchar(60), PRIMARY KEY (Agp, Cet))
CREATE TABLE GE_Hoj (Agp varchar(8), IdEtd varchar(20), Grp varchar(20), NomSgm1 varchar(60), NomSgm2 varchar(60), NomSgm3 varchar(60),
    NomSgm4 varchar(60), NomSgm5 varchar(60), NomSgm6 varchar(60), PRIMARY KEY (Agp, IdEtd))
CREATE TABLE GE_DefCat (Cet int, Cat varchar(20), NomCat varchar(60), DomCat varchar(8), PRIMARY KEY (Cet, Cat))
CREATE TABLE GE_Cat (Cet int, IdEtd varchar(20), Cat varchar(20), VlrCat varchar(20), PRIMARY KEY (Cet, IdEtd, Cat))
CREATE TABLE GE_DefCdu (Cet int, Cdu varchar(20), NomCdu varchar(60), PRIMARY KEY (Cet, Cdu))
CREATE TABLE GE_Cdu (Cet int, Cdu varchar(20), IdEtd varchar(20), VlrA varchar(255), PRIMARY KEY (Cet, Cdu, IdEtd))
CREATE TABLE GE_DefCmu (Cet int, Cmu varchar(20), NomCmu varchar(60), DomCmu varchar(8), PRIMARY KEY (Cet, Cmu))
CREATE TABLE GE_Cmu (Cmu varchar(20), IdEtd varchar(20), VlrCmu varchar(20), PRIMARY KEY (Cmu, IdEtd, VlrCmu))
CREATE TABLE GE_DefDscEtd (TipDsc varchar(8) PRIMARY KEY, NomDscEtd varchar(60))
CREATE TABLE GE_DscEtd (TipDsc varchar(8), IdEtd varchar(20), IdmDsc varchar(8), TxtDsc varchar(4000), PRIMARY KEY (TipDsc, IdEtd, IdmDsc))

-- Precios
CREATE TABLE GE_Lprc (Lprc varchar(4) PRIMARY KEY, NomLprc varchar(60), MonLprc varchar(3), StLprc int, UsoFac bit)
CREATE TABLE GE_VigPrc (Lprc varchar(4), SucPrc varchar(4), StmVig datetime, StmExp datetime, PRIMARY KEY (Lprc, SucPrc, StmVig))
CREATE TABLE GE_Prc (Lprc varchar(4), SucPrc varchar(4), Prd varchar(20), UmPrc varchar(8), Ltp varchar(8), StmVig datetime,
    PrcEln1 decimal(19,4), PctDct decimal(19,4), PRIMARY KEY (Lprc, SucPrc, Prd, UmPrc, Ltp, StmVig))

-- Documentos y mesas (restaurante)
CREATE TABLE GE_EncCPD (IdDoc int PRIMARY KEY, DscDoc varchar(100))
CREATE TABLE GE_DetPP (IdDoc int, Sec int, Prd varchar(20), CntPed decimal(19,4), PRIMARY KEY (IdDoc, Sec))
CREATE TABLE GE_ZItfT (NomTbl varchar(60), NomCol varchar(60), PkReg int, VlrACol varchar(60), PRIMARY KEY (NomTbl, NomCol, PkReg))
CREATE TABLE GE_VD_Asrv (Suc varchar(4), Asrv varchar(8), NomAsrv varchar(60), BkClrAsrv int, FoClrAsrv int, PRIMARY KEY (Suc, Asrv))
CREATE TABLE GE_VD_Msa (Suc varchar(4), Msa int, Asrv varchar(8), NomMsa varchar(60), EsInactv bit, PRIMARY KEY (Suc, Msa))

-- Movimientos de productos: líneas de venta (clientes) y de compra (proveedores)
CREATE TABLE GE_HstClt (Cia varchar(4), Suc varchar(4), Prd varchar(20), ClsDoc int, CodDoc varchar(8), FchDoc datetime, MonMov varchar(3),
    UmPsn varchar(8), CntMov decimal(19,4), MntVta money, MntDctH money, MntDctV money, Clt varchar(20))
CREATE TABLE GE_HstPvd (Cia varchar(4), Suc varchar(4), Prd varchar(20), ClsDoc int, CodDoc varchar(8), FchDoc datetime, MonDoc varchar(3),
    UmPsn varchar(8), CntMov decimal(19,4), MntCmpCnv money, MntDctHCnv money, MntDctVCnv money, MntDctPpoCnv money, Pvd varchar(20))
CREATE VIEW GE_VwHstClt AS SELECT Cia, Suc, Prd, ClsDoc, CodDoc, FchDoc, MonMov, UmPsn, CntMov, MntVta, MntDctH, MntDctV, Clt FROM GE_HstClt
CREATE VIEW GE_VwHstPvd AS SELECT Cia, Suc, Prd, ClsDoc, CodDoc, FchDoc, MonDoc, UmPsn, CntMov, MntCmpCnv, MntDctHCnv, MntDctVCnv, MntDctPpoCnv, Pvd FROM GE_HstPvd
CREATE VIEW GE_VwHstPrd AS
    SELECT Cia, Suc, Prd, CodDoc, FchDoc, MonMov MonDoc, UmPsn, CntMov CntVta, -CntMov CntIvn, MntVta, MntDctH + MntDctV MntDctVta, 0.0 MntCmp, 0.0 MntDctCmp FROM GE_HstClt
    UNION ALL
    SELECT Cia, Suc, Prd, CodDoc, FchDoc, MonDoc, UmPsn, 0.0, CntMov, 0.0, 0.0, MntCmpCnv, MntDctHCnv + MntDctVCnv FROM GE_HstPvd

-- Inventario por almacén y parámetros por sucursal
CREATE TABLE GE_IvnAlm (Suc varchar(4), Alm varchar(4), Prd varchar(20), UmPsn varchar(8), CntExs decimal(19,4), CntPdph decimal(19,4), CntTrst decimal(19,4),
    CntEnkt decimal(19,4), CntAsg decimal(19,4), CntOpnd decimal(19,4), CntPpnd decimal(19,4), CntRsvg decimal(19,4), FchUent datetime, FchUsal datetime,
    PRIMARY KEY (Suc, Alm, Prd, UmPsn))
CREATE TABLE GE_PrdxSuc (Suc varchar(4), Prd varchar(20), CntMin decimal(19,4), CntMax decimal(19,4), CntReord decimal(19,4), PRIMARY KEY (Suc, Prd))
CREATE VIEW GE_VwIvnAlm AS SELECT Suc, Alm, Prd, UmPsn, CntExs, CntPdph, CntTrst, CntEnkt, FchUent, FchUsal FROM GE_IvnAlm
CREATE VIEW GE_VwIvnAlmDua AS SELECT Suc, Alm, Prd, UmPsn FROM GE_IvnAlm
CREATE VIEW GE_VwIvnSuc AS
    SELECT IvnAlm.Suc, IvnAlm.Prd, IvnAlm.UmPsn, SUM(IvnAlm.CntAsg) CntAsg, PrdxSuc.CntMin, PrdxSuc.CntMax, SUM(IvnAlm.CntOpnd) CntOpnd,
           SUM(IvnAlm.CntPpnd) CntPpnd, PrdxSuc.CntReord, SUM(IvnAlm.CntRsvg) CntRsvg, MAX(IvnAlm.FchUent) FchUent, MAX(IvnAlm.FchUsal) FchUsal
      FROM GE_IvnAlm IvnAlm
      LEFT JOIN GE_PrdxSuc PrdxSuc ON PrdxSuc.Suc = IvnAlm.Suc AND PrdxSuc.Prd = IvnAlm.Prd
     GROUP BY IvnAlm.Suc, IvnAlm.Prd, IvnAlm.UmPsn, PrdxSuc.CntMin, PrdxSuc.CntMax, PrdxSuc.CntReord

-- Cuentas por cobrar y por pagar
CREATE TABLE GE_MovCC (Cia varchar(4), Cart varchar(8), Clt varchar(20), MonDoc varchar(3), SldMov money, FchVncMov datetime)
CREATE TABLE GE_MovCP (Cia varchar(4), Cart varchar(8), Pvd varchar(20), MonDoc varchar(3), SldMov money, FchVncMov datetime)
CREATE VIEW GE_VwMovCC AS SELECT Cia, Cart, Clt, MonDoc, SldMov, FchVncMov FROM GE_MovCC
CREATE VIEW GE_VwMovCP AS SELECT Cia, Cart, Pvd, MonDoc, SldMov, FchVncMov FROM GE_MovCP

-- Costos (GE_PrdCcmp + GE_Ccmp) y facturas de proveedor
CREATE TABLE GE_Ccmp (Cia varchar(4), Suc varchar(4), Prd varchar(20), TipCcmp varchar(8), FchCcmp datetime, CnsMdf int, Ccmp decimal(19,4),
    CcmpOri decimal(19,4), CcmpRef decimal(19,4), CntCmp decimal(19,4), IdFte int, TipCalCcmp int, MonOri varchar(3), MonRef varchar(3), MonSuc varchar(3),
    TsaLiq decimal(19,6), TsaRef decimal(19,6), UmBas varchar(8))
CREATE VIEW GE_VwCcmp AS SELECT Cia, Suc, Prd, TipCcmp, FchCcmp, CnsMdf, Ccmp, CcmpOri, CcmpRef, CntCmp, IdFte, TipCalCcmp, MonOri, MonRef, MonSuc, TsaLiq, TsaRef, UmBas FROM GE_Ccmp
CREATE TABLE GE_EncPFA (IdDoc int PRIMARY KEY, Pvd varchar(20))
CREATE VIEW GE_VwEncPFA AS SELECT IdDoc, Pvd FROM GE_EncPFA
