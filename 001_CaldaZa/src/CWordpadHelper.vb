' Prints a document by launching wordpad.exe with its /pt switch once per requested copy, and
' tells the caller which source types it can print. PrintFile takes the file and printer from the
' exchange object, waits on each run up to the timeout captured in the constructor, logs nonzero
' exit codes and returns rc_Ok on every path. FillHelperInfo answers only the Print procedure,
' offering Text and DocX sources.
Imports FCUtils
Imports FC.Tracking.Utils
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Printing

Public Class CWordpadHelper
  Implements IDisposable

  Dim m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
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
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CWordpadHelper::PrintFile() entry point")

    m_LoadingSettings = ls

    Dim sExecPath As String = "wordpad.exe"
    ' Both the file path and the printer name are wrapped in double quotes so that paths with
    ' spaces stay one argument each; the same argument string is reused for every copy.
    Dim sParameters As String = "/pt """ & dataExchange.sFile & """ """ & dataExchange.PrintSettings.sPrinterName & """"
    ' With nCopies of 0 or less the loop body never runs, yet nPrintedPages is still set to that
    ' value below.
    For i As Integer = 1 To dataExchange.PrintSettings.nCopies
      Dim nRes As Integer = CCommon.CallExecutable(sExecPath, sParameters, False, m_nTimeoutInMilliseconds)
      If nRes <> 0 Then
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " & nRes.ToString())
      End If
    Next ' i

    dataExchange.nPrintedPages = dataExchange.PrintSettings.nCopies

    Return (ERetCode.rc_Ok)
  End Function

  Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
    Dim eRes As ERetCode

    Select Case (dataExchange.procedureID)
      Case ITaskProc.EProcID.Print
        dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)(New ITaskProc.EFileType() {ITaskProc.EFileType.Text, ITaskProc.EFileType.DocX})
        eRes = ERetCode.rc_Ok

      Case Else
        eRes = ERetCode.rc_UnsupportedFeature

    End Select

    Return (eRes)
  End Function ' FillHelperInfo


End Class
