' Converts XML files either to UTF-16 XML or to Unicode plain text by delegating to
' Utils.XmlHelpers, and reports Xml in, Text or Xml out as its conversion capabilities.
' ConvertFile takes the output extension from the save settings, builds the destination path
' through CCommon.GenerateFilePath, then picks the conversion by the exact type of the save
' settings and records the result in saOutFilesList. ConvertToPlainText runs the plain-text
' conversion directly for a given source and destination path. Failures are written to the log
' file passed to the constructor.
Imports FCUtils
Imports FC.Tracking.Utils
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Xml

Public Class CXMLHelper
  Implements IDisposable

  Dim m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
  Dim m_sHelperFolder As String = Nothing
  Dim m_sLogFilePath As String = Nothing


  Public Sub New(ByVal sHelperFolder As String, ByVal sLogFilePath As String)
    m_sHelperFolder = sHelperFolder
    m_sLogFilePath = sLogFilePath
  End Sub ' New

  Sub Dispose() Implements IDisposable.Dispose
  End Sub ' Dispose()

  Public Function ConvertToPlainText(ByVal sSrcFile As String, ByVal sDstFile As String) As Boolean
    Dim sError As String = ""
    ' Encoding.Unicode is UTF-16 little-endian; sError is logged only when the call returns False.
    If (Utils.XmlHelpers.ConvertToPlainText(sSrcFile, sDstFile, sError, System.Text.Encoding.Unicode)) Then
      Return (True)
    End If

    CLogging.ErrorMsgToLog(m_sLogFilePath, "ConvertToPlainText() failed: " & sError)
    Return (False)
  End Function ' ConvertToPlainText()

  Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, _
                                   ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CXMLHelper::ConvertFile() entry point")

    m_LoadingSettings = ls
    Dim sError As String = ""

    Dim sOutExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
    ' GetFileExt returning Nothing ends the call with rc_UnsupportedFileType before any
    ' destination path is generated.
    If (IsNothing(sOutExt)) Then
      Return (ERetCode.rc_UnsupportedFileType)
    End If

    Dim fpi As New CPathGeneratorInfo( _
      dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
    Dim sDstFile As String = Nothing
    ' When GenerateFilePath returns False, no conversion runs: the destination is still listed
    ' with length 0 and the call returns rc_Ok.
    If (Not CCommon.GenerateFilePath(fpi, m_sLogFilePath, dataExchange.mw, sDstFile)) Then
      dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sDstFile, 0, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

      Return (ERetCode.rc_Ok)
    End If
    ' Select Case compares Type objects for equality, so only the exact classes match; a subclass
    ' of either settings type falls through to Case Else.
    Select Case (dataExchange.SaveSettings.GetType())
      Case GetType(ITaskProc.CXMLSaveSettings)
        If (Utils.XmlHelpers.ConvertToUtf16(dataExchange.sFile, sDstFile, sError)) Then
          dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sDstFile, CFileTools.GetFileLength(sDstFile), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
          Return (ERetCode.rc_Ok)
        End If
        CLogging.ErrorMsgToLog(m_sLogFilePath, "Utils.XmlHelpers.ConvertToUtf16() failed: " & sError)
        Return (ERetCode.rc_FileConvertingFailed)

      Case GetType(ITaskProc.CTEXTSaveSettings)
        If (Utils.XmlHelpers.ConvertToPlainText(dataExchange.sFile, sDstFile, sError, System.Text.Encoding.Unicode)) Then
          dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sDstFile, CFileTools.GetFileLength(sDstFile), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
          Return (ERetCode.rc_Ok)
        End If
        CLogging.ErrorMsgToLog(m_sLogFilePath, "Utils.XmlHelpers.ConvertToPlainText() failed: " & sError)
        Return (ERetCode.rc_FileConvertingFailed)

      Case Else
        Return (ERetCode.rc_UnsupportedFileType)
    End Select
  End Function ' ConvertFile


  Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
    Dim eRes As ERetCode

    Select Case (dataExchange.procedureID)
      Case ITaskProc.EProcID.ConvertFile
        dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)(New ITaskProc.EFileType() {ITaskProc.EFileType.Xml})
        dataExchange.dstFilesList = New List(Of ITaskProc.EFileType)(New ITaskProc.EFileType() {ITaskProc.EFileType.Text, ITaskProc.EFileType.Xml})
        eRes = ERetCode.rc_Ok

      Case Else
        eRes = ERetCode.rc_UnsupportedFeature

    End Select

    Return (eRes)
  End Function ' FillHelperInfo


End Class
