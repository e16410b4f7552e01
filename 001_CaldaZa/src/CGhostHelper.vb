' Converts PostScript input to PDF by running the Ghostscript console executable found through its
' uninstall entry. FillHelperInfo advertises the PostScript-to-PDF capability and optionally
' checks that Ghostscript is usable. ConvertFile locates the executable, builds the output path,
' runs the process and then waits for the output file. The log path and timeout are fixed at
' construction and shared by every conversion.
Imports System.IO
Imports ABCpdf
Imports CaldaZa.CCommon
Imports CaldaZa.CFileTools, CaldaZa.CLogging
Imports ITaskProc
Imports Microsoft.Win32
Public Class CGhostHelper
    Implements IDisposable

    Private m_LoadingSettings As CLoadingSettings = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Used twice per conversion: as the limit for the Ghostscript process and as the limit for
    ''' waiting on the output file.
    ''' </summary>
    Private m_nTimeoutInMilliseconds As Integer = 0


    '############################################################################
    Public Sub New(ByVal sLogFilePath As String, ByVal gs As CGlobalSettings)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
        m_sLogFilePath = sLogFilePath
    End Sub

    '############################################################################
    Private Function UninstallString2GSPrintPath(ByVal sUninstallString As String, ByVal sExecFileNmae As String) As String
        If IsNothing(sUninstallString) OrElse Not sUninstallString.Any Then
            Return Nothing
        End If

        ' The uninstall string may be quoted, and the quotes must go before path parts are cut
        ' from it.
        sUninstallString = sUninstallString.Trim(""""c)
        Dim nEndPos As Integer = sUninstallString.IndexOf(".exe") + ".exe".Length

        Dim sGSRoot As String = sUninstallString.Substring(0, nEndPos)
        Dim sGSPrintPath As String = sUninstallString.Substring(0, sUninstallString.LastIndexOf("\")) + "\" + sExecFileNmae

        ' A registry entry alone is not enough; the executable has to exist on disk for the path
        ' to be returned.
        If IsFileExists(sGSPrintPath) Then
            Return sGSPrintPath
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Returns Nothing when neither lookup yields an existing executable.
    ''' </summary>
    Private Function GetGhostScriptExePath() As String
        Dim sGSPrintPath As String
        ' The lookup with True is paired with the 64-bit console build and tried first; the lookup
        ' with False and the 32-bit build is only a fallback.
        sGSPrintPath = UninstallString2GSPrintPath(GetAppUninstallString("GPL Ghostscript", True), _
                                                      "bin\gswin64c.exe")
        If IsNothing(sGSPrintPath) Then
            sGSPrintPath = UninstallString2GSPrintPath(GetAppUninstallString("GPL Ghostscript", False), _
                                                          "bin\gswin32c.exe")
        End If
        If IsNothing(sGSPrintPath) OrElse Not sGSPrintPath.Any Then
            Return Nothing
        End If
        Return sGSPrintPath
    End Function

    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        SpannedMsgToLog(m_sLogFilePath, "CGhostHelper::ConvertFile() entry point")
        m_LoadingSettings = ls

        ' Only PDF output is produced here; any other save-settings type falls through to
        ' rc_UnsupportedFileType.
        If dataExchange.SaveSettings.GetType = GetType(CPDFSaveSettings) Then
            Dim sGhostScriptExePath As String = GetGhostScriptExePath()
            If IsNothing(sGhostScriptExePath) Then
                Return ERetCode.rc_ApplicationIsNotInstalled
            End If
            SpannedMsgToLog(m_sLogFilePath, "sGhostScriptExePath = '" + sGhostScriptExePath + "'")
            ' NOPAUSE and BATCH let the process run to completion and exit without user
            ' interaction; fonts are embedded in the PDF.
            Dim cmdLine As String = "-dNOPAUSE -dBATCH -sDEVICE=pdfwrite -dEmbedAllFonts=true"
            Dim pdfSaveSettings As CPDFSaveSettings = dataExchange.SaveSettings
            If PDFType.pdfa = pdfSaveSettings.nPDFType Then
                cmdLine += " -dPDFA"
            End If
            Dim sExt = CCommon.GetFileExt(dataExchange.SaveSettings)

            If IsNothing(sExt) Then
                Return ERetCode.rc_UnsupportedFileType
            End If
            Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
            Dim sOutName As String = Nothing


            ' When GenerateFilePath declines, e.g. because overwriting is off and the target
            ' exists, the file is still listed with length 0 and the call counts as success.
            If Not GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutName) Then
                ' overwrite file was not set, skip this file
                dataExchange.saOutFilesList.Add(New CFileData(sOutName, 0, Date.MinValue, dataExchange.mw.Clone, 0, Date.MinValue))
                Return ERetCode.rc_Ok
            End If
            ' Output and input paths are quoted so that paths with spaces reach Ghostscript as
            ' single arguments.
            cmdLine += " -sOutputFile=""" + sOutName + """ """ + dataExchange.sFile + """"

            Dim nError As Integer = CallExecutable(sGhostScriptExePath, cmdLine, True, m_nTimeoutInMilliseconds)
            If nError <> 0 Then
                SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " + nError.ToString)
                Return ERetCode.rc_FileConvertingFailed
            End If

            ' A zero exit code is not trusted alone; success requires the output file to appear
            ' within the timeout, and its length is recorded.
            If WaitForOutputFileCreation(sOutName, m_nTimeoutInMilliseconds) Then

                dataExchange.saOutFilesList.Add(New CFileData(sOutName, GetFileLength(sOutName), Date.MinValue, dataExchange.mw.Clone, 0, Date.MinValue))
                Return ERetCode.rc_Ok
            End If
            Return ERetCode.rc_FileConvertingFailed
        End If

        Return ERetCode.rc_UnsupportedFileType
    End Function

    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, _
                     ByVal dataExchange As CHelperInfo) As ERetCode
        ' Only file conversion is supported; any other procedure returns rc_UnsupportedFeature
        ' without filling the lists.
        Select Case dataExchange.procedureID
            Case EProcID.ConvertFile
                dataExchange.externalAppsIDs = New List(Of EAppID) From _
                {EAppID.GhostScript}

                ' The source and destination type lists are filled only after the optional
                ' installation check passes.
                If dataExchange.checkInstalledApps Then
                    Dim aii As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.GhostScript)
                    If IsNothing(aii) OrElse aii.status <> Utils.AppStatus.CanUsed Then
                        Return ERetCode.rc_ApplicationIsNotInstalled
                    End If
                End If

                dataExchange.srcFilesList = New List(Of EFileType) From _
                {EFileType.Ps}
                dataExchange.dstFilesList = New List(Of EFileType) From _
                {EFileType.Pdf}


            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
        Return ERetCode.rc_Ok
    End Function

#Region "IDisposable Support"

    ''' <summary>
    ''' Nothing to release; the helper holds only strings, an integer and a settings reference.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

#End Region

End Class
