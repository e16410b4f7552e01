' Converts PCL input to PDF or LZW-compressed TIFF with the GhostPCL executable, whose path comes
' from the loading settings rather than the registry. FillHelperInfo advertises the
' PCL-to-PDF/TIFF capability and optionally checks that GhostPCL is usable. ConvertFile validates
' the executable, builds the command line, generates the output path, picks the output device from
' the save-settings type, runs the process and waits for the output file.
Imports CaldaZa.CCommon
Imports CaldaZa.CFileTools, CaldaZa.CLogging
Imports ITaskProc
Public Class CGhostPCLHelper
    Implements IDisposable

    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Limits both the GhostPCL process and the wait for its output file.
    ''' </summary>
    Private m_nTimeoutInMilliseconds As Integer = 0

    '############################################################################
    Public Sub New(ByVal sLogFilePath As String, ByVal gs As CGlobalSettings)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
        m_sLogFilePath = sLogFilePath
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, _
                     ByVal dataExchange As CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case EProcID.ConvertFile
                dataExchange.externalAppsIDs = New List(Of EAppID) From _
                {EAppID.GhostPCL}

                If dataExchange.checkInstalledApps Then
                    Dim aii As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.GhostPCL)
                    If IsNothing(aii) OrElse aii.status <> Utils.AppStatus.CanUsed Then
                        Return ERetCode.rc_ApplicationIsNotInstalled
                    End If
                End If

                dataExchange.srcFilesList = New List(Of EFileType) From _
                {EFileType.Pcl}
                dataExchange.dstFilesList = New List(Of EFileType) From _
                {EFileType.Pdf, EFileType.Tiff}


            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
        Return ERetCode.rc_Ok
    End Function

    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        SpannedMsgToLog(m_sLogFilePath, "CGhostPCLHelper::ConvertFile() entry point")

        ' The executable path is configured by the caller; an empty value or a missing file both
        ' report the application as not installed.
        Dim sGhostPCLPath As String = ls.GetValue("PCL.GhostPCLPath")
        If String.IsNullOrEmpty(sGhostPCLPath) Then
            Return ERetCode.rc_ApplicationIsNotInstalled
        End If
        If Not IsFileExists(sGhostPCLPath) Then
            Return ERetCode.rc_ApplicationIsNotInstalled
        End If
        SpannedMsgToLog(m_sLogFilePath, "sGhostPCLPath = '" + sGhostPCLPath + "'")

        Dim cmdLine As String = "-dNOPAUSE -dBATCH"

        ' Held as Object, so the comparison with zero is late-bound; a value of zero or less adds
        ' no PJL option.
        Dim nLinesPerPage As Object = ls.GetValue("PCL.LinesPerPage")
        If nLinesPerPage > 0 Then
            ' Passes a PJL command through -J to set the lines per page, e.g. 60 gives -J"@PJL SET
            ' FORMLINES=60".
            cmdLine += " -J""@PJL SET FORMLINES=" & nLinesPerPage.ToString & """"
        End If

        Dim sExt = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sExt) Then
            Return ERetCode.rc_UnsupportedFileType
        End If

        Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sOutName As String = Nothing


        ' This check runs before the device is chosen, so a skipped file returns rc_Ok without the
        ' save-settings type being checked.
        If Not GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutName) Then
            ' overwrite file was not set, skip this file
            dataExchange.saOutFilesList.Add(New CFileData(sOutName, 0, Date.MinValue, dataExchange.mw.Clone, 0, Date.MinValue))
            Return ERetCode.rc_Ok
        End If
        ' PDF settings select the pdfwrite device and TIFF settings select tifflzw; any other type
        ' is rejected.
        Select Case dataExchange.SaveSettings.GetType
            Case GetType(CPDFSaveSettings)
                cmdLine += " -sDEVICE=pdfwrite"
            Case GetType(CTIFFSaveSettings)
                cmdLine += " -sDEVICE=tifflzw"
            Case Else
                Return ERetCode.rc_UnsupportedFileType
        End Select

        cmdLine += " -sOutputFile=""" + sOutName + """ """ + dataExchange.sFile + """"
        Dim nError As Integer = CallExecutable(sGhostPCLPath, cmdLine, True, m_nTimeoutInMilliseconds)

        If nError <> 0 Then
            SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " + nError.ToString)
            Return ERetCode.rc_FileConvertingFailed
        End If

        ' Success requires both a zero exit code and the output file appearing within the timeout.
        If WaitForOutputFileCreation(sOutName, m_nTimeoutInMilliseconds) Then

            dataExchange.saOutFilesList.Add(New CFileData(sOutName, GetFileLength(sOutName), Date.MinValue, dataExchange.mw.Clone, 0, Date.MinValue))
            Return ERetCode.rc_Ok
        End If

        Return ERetCode.rc_FileConvertingFailed

    End Function
End Class
