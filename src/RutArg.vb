Public Class RutArg
  Public Property CFG As Cfg
  Public Property FchExp As Date
  Public Property ParamDictionary As Dictionary(Of String, String)
  Public Property Session As Dictionary(Of String, Object)
  Public Property SessionId As String

  Public Sub New()

  End Sub

  Public Sub New(pCFG As Cfg,
                 pPmtDic As Dictionary(Of String, String),
                 pSsn As Dictionary(Of String, Object),
                 pIDSsn As String)

    CFG = pCFG
    ParamDictionary = pPmtDic
    Session = pSsn
    SessionId = pIDSsn
  End Sub

  Public Sub New(pCFG As Cfg,
                 pFchExp As Date,
                 pPmtDic As Dictionary(Of String, String),
                 pSsn As Dictionary(Of String, Object),
                 pIDSsn As String)

    CFG = pCFG
    FchExp = pFchExp
    ParamDictionary = pPmtDic
    Session = pSsn
    SessionId = pIDSsn
  End Sub

End Class
