' Converts an HTML file to PDF by running Chrome in headless mode with --print-to-pdf, and reports
' which source type, target type and external application that conversion involves. The
' constructor stores the log path and the timeout from global settings. ConvertFile uses both for
' its logging, for the Chrome process call and for the wait for the output file. FillHelperInfo
' describes the conversion without running Chrome and, on request, checks through the supplied app
' info that Chrome is usable.
Imports System.Drawing
Imports FWBase, FCUtils.FileFuncs

''' <summary>
''' Headless mode is available on Google Chrome 59. 
''' https://developers.google.com/web/updates/2017/04/headless-chrome
''' </summary>
Public Class CChromeHelper
    Implements IDisposable

    ''' <summary>Loading settings</summary>    
    Dim m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing

    ''' <summary>
    ''' Path to the log file
    ''' </summary>
    Dim m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Passed both to CallExecutable and to WaitForOutputFileCreation, so one conversion can wait
    ''' twice for this long.
    ''' </summary>
    Dim m_nTimeoutInMilliseconds As Integer = 0

    Public Sub Dispose() Implements IDisposable.Dispose
        ' empty method
    End Sub

    Public Sub New(sLogFilePath As String, gs As ITaskProc.CGlobalSettings)
        m_sLogFilePath = sLogFilePath
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
    End Sub

    ''' <summary>
    ''' Both lookups always run; the path from the True lookup wins. If neither finds chrome.exe the
    ''' result is Nothing, which ConvertFile turns into rc_ApplicationIsNotInstalled.
    ''' </summary>
    Private Function GetChromeExePath() As String
        Dim sAppPathWOx86Mark = CCommon.GetAppPath("chrome.exe", True)
        Dim sAppPathSimple = CCommon.GetAppPath("chrome.exe", False)
        If Not IsNothing(sAppPathWOx86Mark) Then
            Return sAppPathWOx86Mark
        Else
            Return sAppPathSimple
        End If
    End Function

    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CChromeHelper::ConvertFile() entry point")
        m_LoadingSettings = ls
        ' Exact type match, so a subclass of CPDFSaveSettings falls through to
        ' rc_UnsupportedFileType.
        If dataExchange.SaveSettings.GetType() = GetType(ITaskProc.CPDFSaveSettings) Then

            Dim sChromeExePath = GetChromeExePath()
            If IsNothing(sChromeExePath) Then
                Return ERetCode.rc_ApplicationIsNotInstalled
            End If
            CLogging.SpannedMsgToLog(m_sLogFilePath, $"sChromeExePath = '{sChromeExePath}'")

            Dim sArgs = "--headless --disable-gpu --run-all-compositor-stages-before-draw --silent-launch --noerrdialogs --no-default-browser-check --no-managed-user-acknowledgment-check"
            Dim sDstFileExt = CCommon.GetFileExt(dataExchange.SaveSettings)
            If IsNothing(sDstFileExt) Then Return ERetCode.rc_UnsupportedFileType
            Dim pgi = New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sDstFileExt, 0, dataExchange.SaveSettings.sOutFolder)

            Dim sOutFile As String = Nothing
            ' On False no conversion runs: the generated path is still recorded with length 0 and
            ' the call reports rc_Ok.
            If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile) Then
                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0L, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                Return ERetCode.rc_Ok
            End If

            Dim oUrl As New Uri(dataExchange.sFile)
            sArgs = $"{sArgs} --print-to-pdf=""{sOutFile}"" ""{oUrl.AbsoluteUri}"""
            Dim nRetCode = CCommon.CallExecutable(sChromeExePath, sArgs, True, m_nTimeoutInMilliseconds)
            ' Any nonzero exit code fails the conversion, even if a PDF was written.
            If nRetCode <> 0 Then
                CLogging.SpannedMsgToLog(m_sLogFilePath, $"CallExecutable() exit code value is: {nRetCode.ToString}")
                Return ERetCode.rc_FileConvertingFailed
            End If
            ' Chrome can exit before the PDF is on disk, so the file is waited for. Only then is
            ' it listed with its real length.
            If CCommon.WaitForOutputFileCreation(sOutFile, m_nTimeoutInMilliseconds) Then
                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                Return ERetCode.rc_Ok
            End If

            Return ERetCode.rc_FileConvertingFailed

        End If
        Return ERetCode.rc_UnsupportedFileType
    End Function

    Public Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ConvertFile
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.Chrome}
                ' When the check is requested and Chrome is missing or unusable, the method
                ' returns before the source and target lists are set, though externalAppsIDs is
                ' already filled.
                If dataExchange.checkInstalledApps Then
                    Dim appInfoItem = appInfo.GetAppInfo(Utils.AppId.Chrome)
                    If IsNothing(appInfoItem) OrElse appInfoItem.status <> Utils.AppStatus.CanUsed Then
                        Return ERetCode.rc_ApplicationIsNotInstalled
                    End If
                End If
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Html}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                Return ERetCode.rc_Ok
            Case Else : Return ERetCode.rc_UnsupportedFeature
        End Select
    End Function

End Class
