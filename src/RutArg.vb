Public Class RutArg
  Public Property CFG As Cfg
  Public Property FchExp As Date
  Public Property ParamDictionary As Dictionary(Of String, String)
  Public Property Ssn As Dictionary(Of String, Object)
  Public Property IDSsn As String
  Public Property PmtDic As Dictionary(Of String, String)
    Get
      Return ParamDictionary
    End Get
    Set(value As Dictionary(Of String, String))
      ParamDictionary = value
    End Set
  End Property

  Public Sub New()

  End Sub

  Public Sub New(pCFG As Cfg,
                 pPmtDic As Dictionary(Of String, String),
                 pSsn As Dictionary(Of String, Object),
                 pIDSsn As String)

    CFG = pCFG
    ParamDictionary = pPmtDic
    Ssn = pSsn
    IDSsn = pIDSsn
  End Sub

  Public Sub New(pCFG As Cfg,
                 pFchExp As Date,
                 pPmtDic As Dictionary(Of String, String),
                 pSsn As Dictionary(Of String, Object),
                 pIDSsn As String)

    CFG = pCFG
    FchExp = pFchExp
    ParamDictionary = pPmtDic
    Ssn = pSsn
    IDSsn = pIDSsn
  End Sub

End Class
