' Loads product-related data from SQL Server into DataSets: documents grouped by an 'Msa' value, a
' product's full record with its related tables, and a product's stock per warehouse. Each
' function builds its SQL text, binds parameters, and fills one named DataTable per query into a
' fresh DataSet. Two of them then link the child tables to the Prd table through DataRelations on
' the product code. DS_PrdEXObt and DS_IvnAlm first pass the input code through PrdxEqu_Bsc unless
' NoUsarEqu is True. Errors come back through the ByRef Ierr argument rather than being thrown;
' three functions then return Nothing, while DS_IvnAlm still returns its DataSet.
Imports System.Globalization
Imports System.Text
Imports System.Data.SqlClient

Partial Public Class DMWeb
    ''' <summary>
    ''' Returns a DataSet with two tables. Ctas holds the GE_EncCPD documents whose GE_ZItfT entry
    ''' for column 'Msa' equals Msa. MsaCta holds the GE_DetPP lines of those same documents, with
    ''' product and document descriptions.
    ''' </summary>
    Public Shared Function DS_MsaCta(Msa As Integer, ByRef Ierr As Exception) As DataSet
        Dim Cult As CultureInfo = CultureInfo.InvariantCulture
        Dim DS As DataSet = New DataSet
        Dim DtCta As DataTable = New DataTable
        Dim DtMsaCta As DataTable = New DataTable
        Dim QryCta, QryMsaCta As String
        Dim MyCta As SqlDataAdapter
        Dim MyMsaCta As SqlDataAdapter
        ' Msa is an Integer, so formatting it into the text can only insert digits. Both queries
        ' apply the same GE_ZItfT filter, so MsaCta rows belong to documents listed in Ctas.
        QryCta = String.Format("SELECT EncCPD.IdDoc, DscDoc, VlrACol Msa
	                    FROM GE_EncCPD EncCPD
	                   INNER JOIN GE_ZItfT ZitfT
		                  ON ZitfT.PkReg = EncCPD.IdDoc
	                     And ZitfT.NomTbl = 'GE_EncCPD'
	                     And ZitfT.NomCol = 'Msa'
	                   WHERE VlrACol = {0}", Msa)
        ' The EXISTS subquery repeats the Ctas filter per detail line. The LEFT JOINs keep a line
        ' even when its product or header description is missing.
        QryMsaCta = String.Format("SELECT DetPP.IdDoc, EncCPD.DscDoc, DetPP.Sec, DetPP.Prd, DscPrd, DetPP.CntPed
                          FROM GE_DetPP DetPP
                          LEFT JOIN GE_Prd Prd
                            ON Prd.Prd = DetPP.Prd
                          LEFT JOIN GE_EncCPD EncCPD
                            ON EncCPD.IdDoc = DetPP.IdDoc
                         WHERE Exists (
	                          SELECT *
	                            FROM GE_EncCPD EncCPD
	                           INNER JOIN GE_ZItfT ZitfT
		                          ON ZitfT.PkReg = EncCPD.IdDoc
	                             And ZitfT.NomTbl = 'GE_EncCPD'
	                             And ZitfT.NomCol = 'Msa'
	                           WHERE VlrACol = {0}
	                             And DetPP.IdDoc = EncCPD.IdDoc)", Msa)

        Try
            ' Each adapter gets a connection string rather than a connection, so each one opens
            ' and closes its own connection inside Fill.
            MyCta = New SqlDataAdapter(QryCta, GenSQL.CnxStr_Obt)
            MyMsaCta = New SqlDataAdapter(QryMsaCta, GenSQL.CnxStr_Obt)
            ' Callers find the results by these table names, "Ctas" and "MsaCta".
            MyCta.Fill(DS, "Ctas")
            MyMsaCta.Fill(DS, "MsaCta")
            Return DS
        Catch ex As Exception
            Dim Metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            ' The log entry carries both SQL texts and the message, so the exact statements that
            ' failed can be rerun by hand.
            Logger.WriteToErrorLog("QryCtas: " & vbNewLine & QryCta & "QryMsaCta: " & vbNewLine & QryMsaCta & vbNewLine & vbNewLine & ex.Message, Metodo, ex.StackTrace)
            ' The exception is handed back through Ierr; Nothing tells the caller no DataSet was
            ' built.
            Ierr = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Entrega conjunto de datos de un producto, para la solicitud de F4
    ''' </summary>
    ''' <param name="Prd">Producto</param>
    ''' <param name="Ierr">Exception que retorna un error, si ocurre</param>
    ''' <returns></returns>
    Public Shared Function DS_PrdEXObt(Prd As String, NoUsarEqu As Boolean, ByRef Ierr As Exception) As DataSet
        Dim Cult As CultureInfo = CultureInfo.InvariantCulture
        Dim DS As DataSet = New DataSet
        Dim DtPcn As DataTable = New DataTable
        Dim DtCat As DataTable = New DataTable
        Dim DtCdu As DataTable = New DataTable
        Dim DtCmu As DataTable = New DataTable
        Dim DtEqu As DataTable = New DataTable
        Dim DtCft As DataTable = New DataTable
        Dim DtPrd As DataTable = New DataTable
        Dim MyPcn As SqlDataAdapter
        Dim MyCat As SqlDataAdapter
        Dim MyCdu As SqlDataAdapter
        Dim MyCmu As SqlDataAdapter
        Dim MyEqu As SqlDataAdapter
        Dim MyPrd As SqlDataAdapter
        Dim MyPrc As SqlDataAdapter
        Dim QryPcn, QryCat, QryCdu, QryCmu, QryEquv, QryCft, QryPrd, QryPrc As String
        Dim XPrd As String
        Dim Err As Exception = Nothing

        ' With NoUsarEqu True the trimmed input code is queried as given. Otherwise XPrd starts
        ' empty, and the queries use whatever XPrd holds after PrdxEqu_Bsc has run on the trimmed
        ' code.
        If NoUsarEqu Then
            XPrd = Prd.Trim
        Else
            XPrd = ""
            PrdxEqu_Bsc(Prd.Trim, XPrd, Err)
        End If

        ' Only the PrdxEqu_Bsc branch can set Err. On error no query runs.
        If Err IsNot Nothing Then
            Ierr = Err
            Return Nothing
        End If

        ' The {0}..{8} placeholders only receive line breaks; no value is formatted into the SQL.
        ' The product code goes in through @Prd, and StPrd codes other than 3, 2 or 1 yield NULL.
        QryPrd = String.Format("SELECT Prd.Prd, Prd.AbvPrd, Prd.DscPrd{0}
              , dbo.LUmVta_Obt(Prd.Prd, ',') LUmVta{1}
              , dbo.LUmCmp_Obt(Prd.Prd, ',') LUmCmp{2}
              , LCiaAut{3}
              , Case StPrd{4}  
                  WHEN 3 THEN 'Activo'{5}  
                  WHEN 2 THEN 'Bloqueado'{6}  
                  WHEN 1 THEN 'Inactivo' 
                END StPrd{7}  
              FROM GE_Prd Prd{8} 
              WHERE Prd.Prd = @Prd", vbNewLine, vbNewLine, vbNewLine, vbNewLine, vbNewLine, vbNewLine, vbNewLine, vbNewLine, vbNewLine)

        ' Returns the product's grouping leaf with its segment names. The LEFT JOIN keeps the
        ' product row even when no GE_Agp row exists for Cet 70.
        QryPcn = String.Format("SELECT IdEtd Prd, NomAgp, Agp.Agp, NomSgm1, NomSgm2, NomSgm3, NomSgm4, NomSgm5, NomSgm6, Grp{0}
                FROM GE_Hoj Hoj{1}
                LEFT JOIN GE_Agp Agp{2}  
                  ON Agp.Agp = Hoj.Agp{3} 
                 AND Agp.Cet = 70{4}
               WHERE IdEtd = @Prd", vbNewLine, vbNewLine, vbNewLine, vbNewLine, vbNewLine)

        ' The aliasing IdEtd AS Prd lets this table join to Prd through the FKPrd_Cat relation
        ' below.
        QryCat = "SELECT Cat.IdEtd Prd, Cat.Cat, DefCat.NomCat, Cat.VlrCat, NomItmDom NomVlrCat
FROM GE_Cat Cat
LEFT JOIN GE_DefCat DefCat
  ON DefCat.Cat = Cat.Cat
LEFT JOIN GE_VwDom Dom
  ON Dom.Dom = DefCat.DomCat
 AND Dom.ItmDom = Cat.VlrCat
WHERE IdEtd = @Prd
  AND Cat.Cet = 70"

        ' Driven from GE_DefCdu, so every single-value definition for Cet 70 appears. IdEtd and
        ' VlrA are NULL where the product has no value for a definition.
        QryCdu = String.Format("SELECT DefCdu.Cdu, NomCdu, IdEtd, VlrA
FROM GE_DefCdu DefCdu
LEFT JOIN GE_Cdu Cdu
  ON Cdu.Cdu = DefCdu.Cdu
 AND Cdu.Cet = DefCdu.Cet
 AND Cdu.IdEtd = @Prd
WHERE DefCdu.Cet = {0}", 70)

        ' One row per multi-value entry of the product, with the domain item name where GE_Dom has
        ' a match. The rows are sorted so the values of each attribute come out in order.
        QryCmu = String.Format("SELECT DefCmu.NomCmu, DefCmu.Cmu, IdEtd Prd, VlrCmu, NomItmDom NomVlrCmu, DomCmu 
FROM GE_Cmu Itm
LEFT JOIN GE_DefCmu DefCmu
  ON DefCmu.Cmu = Itm.Cmu
 AND DefCmu.Cet = {0}
LEFT JOIN GE_Dom Dom
  ON Dom.Dom = DefCmu.DomCmu
 AND Dom.ItmDom = Itm.VlrCmu
WHERE IdEtd = @Prd
ORDER BY IdEtd, VlrCmu", 70)

        ' TipOri codes 1 to 5 are turned into labels; any other code yields NULL.
        QryEquv = "SELECT Prd, UmPrd 
,CASE TipOri  
 WHEN 1 THEN 'Misc'  
 WHEN 2 THEN 'Cliente' 
 WHEN 3 THEN 'Proveedor' 
 WHEN 4 THEN 'Fabricante' 
 WHEN 5 THEN 'Plu' 
END TipOri 
, Ori, Equ  
 FROM GE_PrdXEqu 
WHERE Prd = @Prd "


        QryCft = "SELECT DscEtd.TipDsc, NomDscEtd, DscEtd.IdEtd, DscEtd.IdmDsc, Dom_IDM.NomItmDom NomIdm, TxtDsc 
FROM GE_DscEtd DscEtd 
LEFT JOIN GE_DefDscEtd Def 
  ON Def.TipDsc = DscEtd.TipDsc 
LEFT JOIN GE_Dom Dom_IDM 
  ON DscEtd.IdmDsc = Dom_IDM.ItmDom 
 And '$IDM' = Dom_IDM.Dom  
WHERE DscEtd.IdEtd = @Prd"

        ' Finds the current price per branch, list, currency, product and unit. @Vig keeps, for
        ' each key, the latest StmVig at or before now whose GE_VigPrc period has not expired; the
        ' WHERE on StmExp drops prices with no GE_VigPrc row. @Prc then joins back to GE_Prc to
        ' fetch PrcEln1 for exactly that timestamp. Example: a key with StmVig on day 1 and day
        ' 10, both open and both before today, keeps only day 10.
        QryPrc = "DECLARE @FchEfc as DateTime
    SET @FchEfc = GETDATE()
DECLARE @Vig TABLE (
  Lprc     varchar(4)  COLLATE SQL_Latin1_General_CP1_CI_AS, 
  SucPrc   varchar(8)  COLLATE SQL_Latin1_General_CP1_CI_AS, 
  MonLprc  varchar(8)  COLLATE SQL_Latin1_General_CP1_CI_AS, 
  Prd      varchar(20) COLLATE SQL_Latin1_General_CP1_CI_AS, 
  UmPrc    varchar(8)  COLLATE SQL_Latin1_General_CP1_CI_AS, 
  StmVig   DateTime
PRIMARY Key (SucPrc, Lprc, MonLprc, Prd, UmPrc, StmVig)
)
INSERT INTO @Vig
SELECT Prc.Lprc, Prc.SucPrc, MonLprc, Prd, UmPrc, MAX(Prc.StmVig) StmVig
FROM GE_Prc Prc
LEFT JOIN GE_VigPrc VigPrc
  ON VigPrc.Lprc = Prc.Lprc
 AND VigPrc.SucPrc = Prc.SucPrc
 AND VigPrc.StmVig = Prc.StmVig
 LEFT JOIN GE_Lprc Lprc 
   ON Lprc.Lprc = Prc.Lprc 
WHERE Prc.Prd = @Prd
  AND Prc.StmVig <= @FchEfc
  AND VigPrc.StmExp >= @FchEfc 
GROUP BY Prc.SucPrc, Prc.Lprc, MonLprc, Prd, UmPrc
DECLARE @Prc TABLE (
  Lprc     varchar(4)  COLLATE SQL_Latin1_General_CP1_CI_AS, 
  SucPrc   varchar(8)  COLLATE SQL_Latin1_General_CP1_CI_AS, 
  MonLprc  varchar(8)  COLLATE SQL_Latin1_General_CP1_CI_AS, 
  Prd      varchar(20) COLLATE SQL_Latin1_General_CP1_CI_AS, 
  UmPrc    varchar(8)  COLLATE SQL_Latin1_General_CP1_CI_AS, 
  StmVig   DateTime,
  PrcEln1 Decimal(19, 4)
PRIMARY Key (SucPrc, Lprc, MonLprc, Prd, UmPrc, StmVig)
)
INSERT INTO @Prc 
SELECT Prc.Lprc, Vig.SucPrc, Vig.MonLprc, Prc.Prd, Prc.UmPrc, Prc.StmVig, PrcEln1
FROM GE_Prc Prc
INNER JOIN @Vig Vig
  ON Vig.Prd = Prc.Prd
 AND Vig.SucPrc = Prc.SucPrc
 AND Vig.Lprc = Prc.Lprc
 AND Vig.UmPrc = Prc.UmPrc
 AND Vig.StmVig = Prc.StmVig
SELECT * FROM @Prc"

        ' As in DS_MsaCta, each adapter opens its own connection during Fill.
        Try
            MyPcn = New SqlDataAdapter(QryPcn, GenSQL.CnxStr_Obt)
            MyCat = New SqlDataAdapter(QryCat, GenSQL.CnxStr_Obt)
            MyCdu = New SqlDataAdapter(QryCdu, GenSQL.CnxStr_Obt)
            MyCmu = New SqlDataAdapter(QryCmu, GenSQL.CnxStr_Obt)
            MyEqu = New SqlDataAdapter(QryEquv, GenSQL.CnxStr_Obt)
            Dim MyCft As SqlDataAdapter = New SqlDataAdapter(QryCft, GenSQL.CnxStr_Obt)
            MyPrd = New SqlDataAdapter(QryPrd, GenSQL.CnxStr_Obt)
            MyPrc = New SqlDataAdapter(QryPrc, GenSQL.CnxStr_Obt)

            ' A Nothing XPrd is sent as an empty string, which simply matches no product.
            MyPcn.SelectCommand.Parameters.AddWithValue("@Prd", If(XPrd, ""))
            MyCat.SelectCommand.Parameters.AddWithValue("@Prd", If(XPrd, ""))
            MyCdu.SelectCommand.Parameters.AddWithValue("@Prd", If(XPrd, ""))
            MyCmu.SelectCommand.Parameters.AddWithValue("@Prd", If(XPrd, ""))
            MyEqu.SelectCommand.Parameters.AddWithValue("@Prd", If(XPrd, ""))
            MyPrd.SelectCommand.Parameters.AddWithValue("@Prd", If(XPrd, ""))
            MyPrc.SelectCommand.Parameters.AddWithValue("@Prd", If(XPrd, ""))

            ' These table names are what the relations below and the callers look up. A missing
            ' table would make the DS.Tables lookups return Nothing.
            MyPcn.Fill(DS, "Agp")
            MyCat.Fill(DS, "Cat")
            MyCdu.Fill(DS, "Cdu")
            MyCmu.Fill(DS, "Cmu")
            MyEqu.Fill(DS, "Equ")
            MyPrd.Fill(DS, "Prd")
            MyPrc.Fill(DS, "Prc")

            ' With the default constructor each relation adds a unique constraint on Prd.Prd and a
            ' foreign key on the child column. If child rows exist while the Prd table is empty,
            ' Add throws and the catch returns Nothing.
            Dim DRelFKPrd_Cat As DataRelation = New DataRelation("FKPrd_Cat", DS.Tables("Prd").Columns("Prd"), DS.Tables("Cat").Columns("Prd"))
            DS.Relations.Add(DRelFKPrd_Cat)

            Dim DRelFKPrd_Cdu As DataRelation = New DataRelation("FKPrd_Cdu", DS.Tables("Prd").Columns("Prd"), DS.Tables("Cdu").Columns("IdEtd"))
            DS.Relations.Add(DRelFKPrd_Cdu)

            Dim DRelFKPrd_Cmu As DataRelation = New DataRelation("FKPrd_Cmu", DS.Tables("Prd").Columns("Prd"), DS.Tables("Cmu").Columns("Prd"))
            DS.Relations.Add(DRelFKPrd_Cmu)

            Dim DRelFKPrd_Prc As DataRelation = New DataRelation("FKPrd_Prc", DS.Tables("Prd").Columns("Prd"), DS.Tables("Prc").Columns("Prd"))
            DS.Relations.Add(DRelFKPrd_Prc)

            Dim DRelFKPrd_Pcn As DataRelation = New DataRelation("FKPrd_Agp", DS.Tables("Prd").Columns("Prd"), DS.Tables("Agp").Columns("Prd"))
            DS.Relations.Add(DRelFKPrd_Pcn)

            Dim DRelFKPrd_Equ As DataRelation = New DataRelation("FKPrd_Equ", DS.Tables("Prd").Columns("Prd"), DS.Tables("Equ").Columns("Prd"))
            DS.Relations.Add(DRelFKPrd_Equ)

            ' The DataSet is returned only after all six relations are in place.
            Return DS
        Catch ex As Exception
            ' Any failure in the adapters, Fill or the relations lands here; no partial DataSet is
            ' returned.
            Ierr = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the full product record for the given branch and company. It has ten tables: Prd,
    ''' Agp, Alt, Cat, Ccmp, Cdu, Cmu, Dsc, Equ and Exs. The Prd row is returned only if the product
    ''' is authorised for CiaLog, and Ccmp and Exs are restricted to Suc.
    ''' </summary>
    Public Shared Function DS_F4(ByVal Prd As String, ByVal Suc As String, ByVal CiaLog As String, ByRef Ierr As Exception) As DataSet
        Dim DS As DataSet = New DataSet
        Dim QryPrd, QryNvl, QryAlt, QryCat, QryCcmp, QryCdu, QryCmu, QryDsc, QryEqu, QryExs As String
        '-> Query que obtiene el Producto
        '=====================================
        QryPrd = "SELECT Prd.Prd, Prd.AbvPrd, Prd.DscPrd
, dbo.LUmVta_Obt(Prd.Prd, ',') LUmVta
, dbo.LUmCmp_Obt(Prd.Prd, ',') LUmCmp
, LCiaAut
, Case StPrd
  When 3 Then 'Activo'
  When 2 Then 'Bloqueado'
  When 1 Then 'Inactivo' End StPrd
  FROM GE_Prd Prd
 WHERE Prd.Prd = @Prd
" & "   AND (Prd.LCiaAut LIKE '%' + @CiaLog + '%' OR Prd.LCiaAut ='*')"

        '-> Query que obtiene la Agrupación Principal del Producto 
        '==========================================================
        QryNvl = "SELECT IdEtd Prd, NomAgp, Agp.Agp, NomSgm1 +' '+ NomSgm2 +' '+ NomSgm3 +' '+ NomSgm4 +' '+ NomSgm5 +' '+ NomSgm6 ""Nvl"", Grp
  FROM GE_Hoj Hoj
  LEFT JOIN GE_Agp Agp
    ON Agp.Agp = Hoj.Agp
   AND Agp.Cet = @Cet
 WHERE IdEtd = @Prd"

        '-> Query que obtiene los registros del producto 
        '===========================================================
        QryAlt = "SELECT PrdxAlt.Prd, Alt, UmAlt, DscPrd
               FROM GE_PrdXAlt PrdxAlt
              INNER JOIN GE_Prd Prd 
                 ON Prd.Prd = PrdxAlt.Alt
              WHERE PrdxAlt.Prd = @Prd"

        '-> Query que obtiene las Categorías maestras del Producto 
        '===========================================================
        QryCat = "SELECT Cat.IdEtd Prd, Cat.Cat, DefCat.NomCat, Cat.VlrCat, NomItmDom NomVlrCat
  FROM GE_Cat Cat
  LEFT JOIN GE_DefCat DefCat
    ON DefCat.Cat = Cat.Cat
  LEFT JOIN GE_VwDom Dom
    ON Dom.Dom = DefCat.DomCat
   AND Dom.ItmDom = Cat.VlrCat
 WHERE IdEtd = @Prd
   AND Cat.Cet = @Cet"

        '-> Query que obtiene los Componentes del Producto (GE_VwCcmp = Vista GE_PrdCcmp + GE_Ccmp)
        '===========================================================
        QryCcmp = "SELECT Ccmp.Cia, NomCia, Ccmp.Prd, Ccmp.TipCcmp, DefCcmp.NomTipCcmp, FchCcmp, Ccmp, IdFte, MonOri, MonRef, Ccmp.MonSuc, Ccmp.TipCalCcmp, TsaLiq, UmBas
             FROM GE_VwCcmp Ccmp
             LEFT JOIN GE_Cia Cia
               ON Cia.Cia = Ccmp.Cia
             LEFT JOIN GE_DefCcmp DefCcmp
               ON DefCcmp.TipCcmp = Ccmp.TipCcmp
             LEFT JOIN GE_VwEncPFA EncPFA
               ON  EncPFA.IdDoc = Ccmp.IdFte
            WHERE Ccmp.Prd = @Prd
              AND Ccmp.Suc = @Suc
            ORDER BY FchCcmp DESC, Ccmp.CnsMdf DESC"

        '-> Query que obtiene la tabla maestra de valores únicos
        '===============================================================
        QryCdu = "Select DefCdu.Cdu, NomCdu, IdEtd, VlrA
FROM GE_DefCdu DefCdu
LEFT JOIN GE_Cdu Cdu
  On Cdu.Cdu = DefCdu.Cdu
 And Cdu.Cet = DefCdu.Cet
 And Cdu.IdEtd = @Prd
WHERE DefCdu.Cet = @Cet"

        '-> Query que obtiene la tabla maestra de valores múltiples
        '===================================================================
        QryCmu = "Select DefCmu.NomCmu, DefCmu.Cmu, IdEtd Prd, VlrCmu, NomItmDom NomVlrCmu, DomCmu 
FROM GE_Cmu Itm
LEFT JOIN GE_DefCmu DefCmu
  On DefCmu.Cmu = Itm.Cmu
 And DefCmu.Cet = @Cet
LEFT JOIN GE_Dom Dom
  On Dom.Dom = DefCmu.DomCmu
 And Dom.ItmDom = Itm.VlrCmu
WHERE IdEtd = @Prd
ORDER BY IdEtd, VlrCmu"


        '-> Query que obtiene la Ficha Técnica
        '================================================
        QryDsc = "Select DscEtd.TipDsc, NomDscEtd, DscEtd.IdEtd, DscEtd.IdmDsc, Dom_IDM.NomItmDom NomIdm, TxtDsc 
FROM GE_DscEtd DscEtd 
LEFT JOIN GE_DefDscEtd Def 
  On Def.TipDsc = DscEtd.TipDsc 
LEFT JOIN GE_Dom Dom_IDM 
  On DscEtd.IdmDsc = Dom_IDM.ItmDom 
 And '$IDM' = Dom_IDM.Dom  
WHERE DscEtd.IdEtd = @Prd"

        '-> Query que obtiene la Equivalencia del producto
        '==================================================
        QryEqu = "SELECT Prd, UmPrd, 
       CASE TipOri  
          WHEN 1 THEN 'Misc'  
          WHEN 2 THEN 'Cliente' 
          WHEN 3 THEN 'Proveedor' 
          WHEN 4 THEN 'Fabricante' 
          WHEN 5 THEN 'Plu' 
       END TipOri 
, Ori, Equ  
 FROM GE_PrdXEqu 
WHERE Prd = @Prd "
        '-> Query que obtiene los Stocks del Producto
        '=============================================
        QryExs = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED
              SELECT Alm.Alm, Alm.NomAlm, Alm.IndAlmVta, IvnAlm.CntExs
                   , IvnAlm.CntPdph, IvnAlm.CntTrst, IvnAlm.CntEnkt, IvnAlm.UmPsn
                   , 0 CntDua, 0 CntTrstDua, '' UmDua, FchUent, FchUsal
                FROM GE_Alm Alm
                LEFT JOIN GE_VwIvnAlm IvnAlm
                  ON IvnAlm.Suc=Alm.Suc
                 AND IvnAlm.Alm=Alm.Alm
                 AND IvnAlm.Prd=@Prd
                LEFT JOIN GE_Um Um
                  ON Um.Um=IvnAlm.UmPsn
               WHERE Alm.Suc=@Suc
               ORDER BY Alm.Alm"

        ' All ten commands share this single connection, so the whole load uses one connection.
        ' The Using block closes it on every exit path, including the early Return in the Catch.
        Dim ConStr As String = GenSQL.CnxStr_Obt
        Using Cnx As SqlConnection = New SqlConnection(ConStr)
            Dim cmdQryPrd As SqlCommand = New SqlCommand(QryPrd, Cnx)
            cmdQryPrd.Parameters.AddWithValue("@Prd", Prd)
            ' The Prd query matches when LCiaAut contains CiaLog anywhere or equals '*'. Example:
            ' LCiaAut "01,03" with CiaLog "03" matches. A Nothing CiaLog becomes "", turning the
            ' pattern into '%%', which matches any non-null LCiaAut.
            cmdQryPrd.Parameters.AddWithValue("@CiaLog", If(CiaLog, ""))
            Dim cmdQryNvl As SqlCommand = New SqlCommand(QryNvl, Cnx)
            cmdQryNvl.Parameters.AddWithValue("@Prd", Prd)
            ' Agp, Cat, Cdu and Cmu all restrict their definitions to the same entity type,
            ' wenCet_Prd, passed as @Cet.
            cmdQryNvl.Parameters.AddWithValue("@Cet", GE_Enum.wenCet_Enum.wenCet_Prd)
            Dim cmdQryAlt As SqlCommand = New SqlCommand(QryAlt, Cnx)
            cmdQryAlt.Parameters.AddWithValue("@Prd", Prd)
            Dim cmdQryCat As SqlCommand = New SqlCommand(QryCat, Cnx)
            cmdQryCat.Parameters.AddWithValue("@Prd", Prd)
            cmdQryCat.Parameters.AddWithValue("@Cet", GE_Enum.wenCet_Enum.wenCet_Prd)
            Dim cmdQryCdu As SqlCommand = New SqlCommand(QryCdu, Cnx)
            cmdQryCdu.Parameters.AddWithValue("@Prd", Prd)
            cmdQryCdu.Parameters.AddWithValue("@Cet", GE_Enum.wenCet_Enum.wenCet_Prd)
            Dim cmdQryCcmp As SqlCommand = New SqlCommand(QryCcmp, Cnx)
            cmdQryCcmp.Parameters.AddWithValue("@Prd", Prd)
            ' The Ccmp query returns the product's components for this branch, newest FchCcmp
            ' first and then highest CnsMdf. Its three LEFT JOINs keep rows that lack a company,
            ' type or source-document match.
            cmdQryCcmp.Parameters.AddWithValue("@Suc", Suc)
            Dim cmdQryCmu As SqlCommand = New SqlCommand(QryCmu, Cnx)
            cmdQryCmu.Parameters.AddWithValue("@Prd", Prd)
            cmdQryCmu.Parameters.AddWithValue("@Cet", GE_Enum.wenCet_Enum.wenCet_Prd)
            Dim cmdQryDsc As SqlCommand = New SqlCommand(QryDsc, Cnx)
            cmdQryDsc.Parameters.AddWithValue("@Prd", Prd)
            Dim cmdQryEqu As SqlCommand = New SqlCommand(QryEqu, Cnx)
            cmdQryEqu.Parameters.AddWithValue("@Prd", Prd)
            Dim cmdQryExs As SqlCommand = New SqlCommand(QryExs, Cnx)
            cmdQryExs.Parameters.AddWithValue("@Prd", Prd)
            ' The stock query starts from the branch's warehouses and LEFT JOINs the product's
            ' stock. Each warehouse of Suc therefore appears, with NULL quantities where it holds
            ' no stock row. Its CntDua, CntTrstDua and UmDua columns are fixed values 0, 0 and ''.
            cmdQryExs.Parameters.AddWithValue("@Suc", Suc)

            Try
                ' Because the connection is already open, each Fill leaves it open instead of
                ' opening and closing it per query.
                Cnx.Open()
                Dim MyPrd As SqlDataAdapter = New SqlDataAdapter(cmdQryPrd)
                Dim MyNvl As SqlDataAdapter = New SqlDataAdapter(cmdQryNvl)
                Dim MyAlt As SqlDataAdapter = New SqlDataAdapter(cmdQryAlt)
                Dim MyCat As SqlDataAdapter = New SqlDataAdapter(cmdQryCat)
                Dim MyCcmp As SqlDataAdapter = New SqlDataAdapter(cmdQryCcmp)
                Dim MyCdu As SqlDataAdapter = New SqlDataAdapter(cmdQryCdu)
                Dim MyCmu As SqlDataAdapter = New SqlDataAdapter(cmdQryCmu)
                Dim MyDsc As SqlDataAdapter = New SqlDataAdapter(cmdQryDsc)
                Dim MyEqu As SqlDataAdapter = New SqlDataAdapter(cmdQryEqu)
                Dim MyExs As SqlDataAdapter = New SqlDataAdapter(cmdQryExs)

                ' Exs is filled last. Its SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED applies
                ' to the session, so moving it earlier would change how every later query on Cnx
                ' reads.
                MyPrd.Fill(DS, "Prd")
                MyNvl.Fill(DS, "Agp")
                MyAlt.Fill(DS, "Alt")
                MyCat.Fill(DS, "Cat")
                MyCcmp.Fill(DS, "Ccmp")
                MyCdu.Fill(DS, "Cdu")
                MyCmu.Fill(DS, "Cmu")
                MyDsc.Fill(DS, "Dsc")
                MyEqu.Fill(DS, "Equ")
                MyExs.Fill(DS, "Exs")

                ' If CiaLog filtered the product out, Prd is empty while the child tables may
                ' still have rows. Adding constraint-creating relations then would throw, so the
                ' DataSet is returned with its tables but no relations.
                If DS.Tables("Prd").Rows.Count <> 0 Then
                    Dim DRelAgp As DataRelation = New DataRelation("FKPrd_Agp", DS.Tables("Prd").Columns("Prd"), DS.Tables("Agp").Columns("Prd"))
                    DS.Relations.Add(DRelAgp)

                    Dim DRelAlt As DataRelation = New DataRelation("FKPrd_Alt", DS.Tables("Prd").Columns("Prd"), DS.Tables("Alt").Columns("Prd"))
                    DS.Relations.Add(DRelAlt)

                    Dim DRelCat As DataRelation = New DataRelation("FKPrd_Cat", DS.Tables("Prd").Columns("Prd"), DS.Tables("Cat").Columns("Prd"))
                    DS.Relations.Add(DRelCat)

                    Dim DRelCcmp As DataRelation = New DataRelation("FKPrd_Ccmp", DS.Tables("Prd").Columns("Prd"), DS.Tables("Ccmp").Columns("Prd"))
                    DS.Relations.Add(DRelCcmp)

                    Dim DRelCdu As DataRelation = New DataRelation("FKPrd_Cdu", DS.Tables("Prd").Columns("Prd"), DS.Tables("Cdu").Columns("IdEtd"))
                    DS.Relations.Add(DRelCdu)

                    Dim DRelCmu As DataRelation = New DataRelation("FKPrd_Cmu", DS.Tables("Prd").Columns("Prd"), DS.Tables("Cmu").Columns("Prd"))
                    DS.Relations.Add(DRelCmu)

                    ' The Dsc relation is built with createConstraints False. Dsc rows therefore
                    ' get no foreign-key check against Prd, unlike the other seven relations.
                    Dim DRelDsc As DataRelation = New DataRelation("FKPrd_Dsc", DS.Tables("Prd").Columns("Prd"), DS.Tables("Dsc").Columns("IdEtd"), False)
                    DS.Relations.Add(DRelDsc)

                    Dim DRelEqu As DataRelation = New DataRelation("FKPrd_Equ", DS.Tables("Prd").Columns("Prd"), DS.Tables("Equ").Columns("Prd"))
                    DS.Relations.Add(DRelEqu)
                End If

            Catch ex As Exception
                Ierr = ex
                ' Returning Nothing here still disposes the connection through the enclosing
                ' Using.
                Return Nothing
            End Try
        End Using

        ' Reached only on success; the Catch path has already returned Nothing.
        Return DS
    End Function

    ''' <summary>
    ''' Retorna DataSet de existencias por Almacén
    ''' </summary>
    Public Shared Function DS_IvnAlm(Suc As String, Prd As String, ByRef Ierr As Exception, Optional LAlm As String() = Nothing, Optional NoUsarEqu As Boolean = False) As DataSet
        ' QryEqu holds the stock query, and LAlmSTR holds the list of warehouse parameter names
        ' for the optional IN filter.
        Dim QryEqu As String
        Dim LAlmSTR As String = ""
        Dim Daptr As New SqlClient.SqlDataAdapter
        Dim Dset As New DataSet
        '
        Dim Err As Exception = Nothing
        Dim XPrd As String
        '
        If NoUsarEqu Then               ' Si se ha especificado que no debe calcular la equivalencia ...
            XPrd = Prd.Trim             ' entonces usar el producto de entrada sin más averiguaciones
        Else
            XPrd = ""
            PrdxEqu_Bsc(Prd.Trim, XPrd, Err)            ' Llamado el procedimiento que determina la equivalencia
        End If
        '
        If Err IsNot Nothing Then
            Ierr = Err
            Return Nothing
        End If
        '
        If LAlm IsNot Nothing Then
            ' Builds one placeholder per non-blank warehouse code and keeps the array index in
            ' each name. Example: LAlm = {"A1", " ", "B2"} gives " @Alm0, @Alm2", and the
            ' parameter loop further down skips the same blank entry so names and values line up.
            Dim SB_Alm As New StringBuilder
            Dim Ss As String = ""
            For I As Integer = 0 To LAlm.Length - 1
                If LAlm(I).Trim <> "" Then
                    SB_Alm.AppendFormat("{0} @Alm{1}", Ss, I)
                    Ss = ", "
                End If
            Next
            ' If every entry is blank, LAlmSTR stays empty and no warehouse filter is added.
            LAlmSTR = SB_Alm.ToString
        End If
        '
        QryEqu = String.Format("SELECT Prd.Prd 
     , Prd.UmPsn   
     , DscPrd
     , IvnAlm.Suc, Alm.Alm, Alm.NomAlm
     , IvnAlm.CntExs, IvnAlm.CntPdph, IvnAlm.CntTrst, IvnAlm.CntEnkt
     , IvnAlm.CntExs CntDua, IvnAlm.CntTrst CntTrstDua, IvnAlm.UmPsn UmPsnDua
     , PrdxUbi.Ubi
 FROM GE_VwPrdUm Prd
 LEFT JOIN GE_VwIvnAlm IvnAlm
   ON IvnAlm.Suc = @Suc 
  AND IvnAlm.Prd = Prd.Prd
 LEFT JOIN GE_VwIvnAlmDua IvnAlmDua
   ON IvnAlmDua.Suc=IvnAlm.Suc
  AND IvnAlmDua.Alm=IvnAlm.Alm
  AND IvnAlmDua.Prd=IvnAlm.Prd
  AND IvnAlmDua.UmPsn=IvnAlm.UmPsn
 LEFT JOIN GE_Alm Alm 
   ON Alm.Suc = IvnAlm.Suc
  AND Alm.Alm = IvnAlm.Alm
 LEFT JOIN GE_PrdxUbi PrdxUbi 
   ON PrdxUbi.Suc = IvnAlm.Suc
  AND PrdxUbi.Alm = IvnAlm.Alm
  AND PrdxUbi.Prd = IvnAlm.Prd
WHERE Prd.Prd = @Prd
" & IIf(LAlmSTR <> "", "AND IvnAlm.Alm IN ({0})" & vbNewLine, ""), LAlmSTR)

        Try
            Using Sqlcnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                Dim Sqlcmd As New SqlClient.SqlCommand(QryEqu, Sqlcnx)
                '
                Sqlcnx.Open()
                ' Opening Sqlcnx before Fill keeps the adapter on the connection the Using block
                ' owns and closes.
                Dim Sdapt As New SqlClient.SqlDataAdapter(QryEqu, Sqlcnx)
                ' Nothing for Suc or XPrd is sent as an empty string.
                Sdapt.SelectCommand.Parameters.AddWithValue("@Suc", If(Suc, ""))
                Sdapt.SelectCommand.Parameters.AddWithValue("@Prd", If(XPrd, ""))
                If LAlm IsNot Nothing Then
                    For I As Integer = 0 To LAlm.Length - 1
                        If LAlm(I).Trim <> "" Then
                            Sdapt.SelectCommand.Parameters.AddWithValue("@Alm" & I, LAlm(I).Trim)
                        End If
                    Next
                End If
                ' The single result table is named "IvnAlm".
                Sdapt.Fill(Dset, "IvnAlm")
            End Using
        Catch ex As Exception
            ' Unlike the other functions, the error is only stored in Ierr and Dset is still
            ' returned, possibly without an IvnAlm table. Callers must check Ierr rather than test
            ' for Nothing.
            Ierr = ex
        End Try
        '
        Return Dset
    End Function

End Class
