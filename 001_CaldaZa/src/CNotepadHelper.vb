''' <summary>
''' Prints text files through notepad.exe, starting it once for each requested copy.
''' </summary>
Public Class CNotepadHelper
  Implements IDisposable

  Dim m_sLogFilePath As String = Nothing
  Dim m_nTimeoutInMilliseconds As Integer = Nothing

  Sub Dispose() Implements IDisposable.Dispose
  End Sub ' Dispose()

  Public Sub New(ByVal sLogFilePath As String, ByVal gs As ITaskProc.CGlobalSettings)
    m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
    m_sLogFilePath = sLogFilePath
  End Sub ' New

  Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, _
                                  ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CNotepadHelper::PrintFile() entry point")

    Dim sParameters As String = "/pt """ & dataExchange.sFile & """ """ & dataExchange.PrintSettings.sPrinterName & """"
    For i As Integer = 1 To dataExchange.PrintSettings.nCopies
      Dim nRes As Integer = CCommon.CallExecutable("notepad.exe", sParameters, False, m_nTimeoutInMilliseconds)
      If nRes <> 0 Then
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " & nRes.ToString())
      End If
    Next ' i

    dataExchange.nPrintedPages = dataExchange.PrintSettings.nCopies

    Return (ERetCode.rc_Ok)
  End Function

  Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
    Select Case (dataExchange.procedureID)
      Case ITaskProc.EProcID.Print
        dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)(New ITaskProc.EFileType() {ITaskProc.EFileType.Text})
        Return (ERetCode.rc_Ok)
    End Select
    Return (ERetCode.rc_UnsupportedFeature)
  End Function ' FillHelperInfo

End Class
