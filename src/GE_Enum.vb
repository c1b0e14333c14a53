''' <summary>
''' Declares integer-backed enumerations whose members all carry explicit values, so a member's
''' number, not its position or name, is what gets stored, passed into queries and compared. The
''' report routes pass wenCet_Enum.wenCet_Prd as a numeric filter value when they list product
''' categories.
''' </summary>
Public Module GE_Enum
#Region "Genéricas"
  ''' <summary>
  ''' Values rise in uneven steps, so a new member needs a number checked against every existing
  ''' one. No member is 0, so a variable of this type left at its default matches none of them.
  ''' </summary>
  Public Enum wenCet_Enum As Integer
    wenCet_Agnb = 5
    Warehouse = 10
    Bank = 15
    Company = 20
    Client = 30
    Concept = 40
    Account = 50
    wenCet_Ctab = 52
    wenCet_Doc = 60
    wenCet_NumDoc = 62
    ''' <summary>
    ''' Has the same value, 62, as wenCet_NumDoc, so a stored 62 cannot tell the two apart and
    ''' converting 62 back to a name yields only one of them.
    ''' </summary>
    wenCet_NumLtc = 62
    wenCet_NumMbc = 64
    wenCet_Prd = 70
    Supplier = 80
    Branch = 90
    Seller = 100
    User = 120
    PayableBill = 130
    ExtendedUser = 140
    Limit = 150
    ReceivableBill = 160
    wenCet_Sis = 200
    ExtendedBranch = 210
    Personnel = 220
    ProviderCard = 300
    Worker = 400
    Transport = 430
    Vehicle = 440
    CashBox = 450
    BankMovement = 460
    Coupon = 480
    FinancialInfo = 490
    Other = 500
    PromotionProgram = 600
    Formula = 700
    wenCet_Frmo = 800
    Affiliate = 900
    ServiceCatalog = 1000
    Snapshot = 1100
    SaleBill = 1200
    SmfCso = 1300
    wenCet_Dpto = 1400
    UsageBill = 1500
    FinancialCard = 1600
    wenCet_FmtiGen = 1800
    EventGroup = 1900
    UnitOfMeasure = 2000
    wenCet_Ptum = 2100
    wenCet_NpoNum = 2200
    wenCet_Imprf = 2300
    ProductLocation = 2400
  End Enum

#End Region

#Region "NpoDefDoc"
  ''' <summary>
  ''' Numbered 1 to 4 with no 0 member, so an unset variable holds none of these classes.
  ''' </summary>
  Public Enum wenClsDoc_Enum As Integer
    wenClsDoc_Ivn = 1
    wenClsDoc_Clt = 2
    wenClsDoc_Pvd = 3
    wenClsDoc_Adm = 4
  End Enum

  ''' <summary>
  ''' Status codes run 1 to 3, and wenStLprc_Enum below reuses the same numbers in the same order.
  ''' </summary>
  Public Enum wenStDefDoc_Enum As Integer
    wenStDefDoc_Inactv = 1
    wenStDefDoc_Blqd = 2
    wenStDefDoc_Actv = 3
  End Enum
#End Region

#Region "NpoPrlgLprc"
  Public Enum wenStLprc_Enum As Integer
    wenStLprc_Inactv = 1
    PriceListBlocked = 2
    wenStLprc_Actv = 3
  End Enum

#End Region

#Region "TipoImpresion"
  ''' <summary>
  ''' Members are in ascending order and grouped by the three-letter block after the prefix. Where a
  ''' block has a _Gen member, it takes the block's lowest value, as CNC_Gen at 500 precedes the CNC
  ''' variants from 510 to 590.
  ''' </summary>
  Public Enum wenStipDoc_Enum As Integer
    wenStipDoc_ACD_Gen = 100
    wenStipDoc_ACG_Gen = 110
    wenStipDoc_ACG_EgrCja = 112
    wenStipDoc_ACG_AjsCja = 114
    wenStipDoc_ACG_LiqLtv = 116
    wenStipDoc_ACG_LiqLtu = 118
    wenStipDoc_ATV_Gen = 140
    wenStipDoc_ATV_RetCja = 142
    wenStipDoc_CBN_Gen = 190
    wenStipDoc_CBN_Cnj = 192
    wenStipDoc_CDM_Gen = 196
    wenStipDoc_CDM_Tkt = 197
    wenStipDoc_CDV_Gen = 200
    wenStipDoc_CFA_Gen = 300
    wenStipDoc_CFM_Gen = 400
    wenStipDoc_CFM_Tkt = 410
    wenStipDoc_CNC_Gen = 500
    wenStipDoc_CNC_Ppo = 510
    wenStipDoc_CNC_InterCo = 520
    wenStipDoc_CNC_ChtCnfd = 530
    wenStipDoc_CNC_ChtRcud = 550
    wenStipDoc_CNC_Lspq = 580
    wenStipDoc_CNC_Rimt = 590
    wenStipDoc_CND_Gen = 600
    wenStipDoc_CND_InterCo = 610
    wenStipDoc_CND_ChtFut = 620
    wenStipDoc_CND_ChtAcnf = 630
    wenStipDoc_CND_ChtRczd = 640
    wenStipDoc_CND_Lspq = 680
    wenStipDoc_CND_Rimt = 690
    wenStipDoc_CNE_Gen = 700
    wenStipDoc_CNV_Gen = 750
    wenStipDoc_CPD_Gen = 800
    wenStipDoc_CRC_Gen = 900
    wenStipDoc_CRL_Gen = 950
    wenStipDoc_CSP_Gen = 970
    wenStipDoc_IAC_Gen = 1000
    wenStipDoc_IAP_Gen = 1050
    wenStipDoc_IAP_RgFs = 1052
    wenStipDoc_IEP_Gen = 1100
    wenStipDoc_ILR_Gen = 1200
    wenStipDoc_ITP_Gen = 1350
    wenStipDoc_ISP_Gen = 1400
    wenStipDoc_IKT_Arm = 1500
    wenStipDoc_IKT_Dsarm = 1502
    wenStipDoc_IGD_Gen = 1530
    wenStipDoc_IGD_NtaRcta = 1532
    wenStipDoc_PCZ_Gen = 1580
    wenStipDoc_PDV_Gen = 1600
    wenStipDoc_PFA_Gen = 1700
    wenStipDoc_PFC_Gen = 1800
    wenStipDoc_PNC_Gen = 1900
    wenStipDoc_PNC_Lspq = 1980
    wenStipDoc_PNC_Rimt = 1990
    wenStipDoc_PND_Gen = 2000
    wenStipDoc_PND_Lspq = 2080
    wenStipDoc_PND_Rimt = 2084
    wenStipDoc_PNE_Gen = 2090
    wenStipDoc_POC_Gen = 2100
    wenStipDoc_PPG_Gen = 2200
    wenStipDoc_PRL_Gen = 2300
    wenStipDoc_PSZ_Gen = 2400
  End Enum
#End Region

End Module
