''' <summary>
''' Bundles one request's configuration, parameter dictionary, session dictionary and session id,
''' plus an optional expiry date, for the route handlers. The constructors only assign their
''' arguments, so the four-argument one leaves FchExp at Date's default.
''' </summary>
Public Class RutArg
  Public Property CFG As Cfg
  Public Property FchExp As Date
  Public Property PmtDic As Dictionary(Of String, String)
  Public Property Ssn As Dictionary(Of String, Object)
  Public Property IDSsn As String

  Public Sub New()

  End Sub

  Public Sub New(pCFG As Cfg,
                 pPmtDic As Dictionary(Of String, String),
                 pSsn As Dictionary(Of String, Object),
                 pIDSsn As String)

    CFG = pCFG
    PmtDic = pPmtDic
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
    PmtDic = pPmtDic
    Ssn = pSsn
    IDSsn = pIDSsn
  End Sub

End Class
