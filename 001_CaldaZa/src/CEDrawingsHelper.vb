' Prints CAD drawings and models by running an external eDrawings helper executable whose path
' comes from the loading settings. FillHelperInfo declares the Print and PrintInGrayscale
' procedures, the EDrawings application they need and the accepted source types, and can refuse
' when that application is not usable. PrintFile checks the helper path and print settings,
' encodes orientation, scale and color as numbers in a single command line, and treats exit code 0
' from the helper as success. The timeout and log path are both fixed at construction and handed
' to the helper run.
Imports CaldaZa.CLogging
Imports CaldaZa.CFileTools
Imports System.Drawing

Public Class CEDrawingsHelper
    Implements IDisposable
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Copied from the global settings and passed to CCommon.CallExecutable as the time limit for
    ''' the helper run.
    ''' </summary>
    Private m_nTimeoutInMilliseconds As Integer = 0

    Public Sub New(ByVal sLogFilePath As String, ByVal gs As ITaskProc.CGlobalSettings)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
        m_sLogFilePath = sLogFilePath
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

#Region "PrintFile()"
    ''' <summary>
    ''' Send a file to printer using eDrawings (3.0) application
    ''' </summary>
    ''' <param name="dataExchange">Contains all needed for current task information</param>
    ''' <param name="ls">Shows current loading settings for the queue</param>
    ''' <returns>Return code - rc_Ok if the file is successfully sent to the printer</returns>
    ''' <remarks></remarks>
    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CEDrawingsHelper::PrintFile() entry point")

        'Check valid value of related loading settings
        Dim sEDrawingsHelperPath As String = ls.GetValue("CAD.eDrawingsHelperPath")
        ' A missing setting and a path to a nonexistent file both yield
        ' rc_ApplicationIsNotInstalled, and these helper checks come before any print-setting
        ' check.
        If String.IsNullOrEmpty(sEDrawingsHelperPath) Then
            Return ERetCode.rc_ApplicationIsNotInstalled
        End If

        If Not IsFileExists(sEDrawingsHelperPath) Then
            Return ERetCode.rc_ApplicationIsNotInstalled
        End If
        CLogging.SpannedMsgToLog(m_sLogFilePath, "sEDrawingsHelperPath = '" & sEDrawingsHelperPath & "'")

        If dataExchange.PrintSettings.nCopies < 1 Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
            Return ERetCode.rc_InvalidParameter
        End If

        If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: Invalid printer name")
            Return ERetCode.rc_InvalidParameter
        End If

        ' An empty page range returns rc_EmptyRange without logging; a non-empty range is
        ' forwarded verbatim to the helper.
        If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then
            Return ERetCode.rc_EmptyRange
        End If

        'Create parameter line for eDrawings helper
        Dim nPageOrientation As Integer = -1 'unknown
        Select Case dataExchange.PrintSettings.nPageOrientation
            Case ITaskProc.EPageOrientation.Portrait
                nPageOrientation = 1
            Case ITaskProc.EPageOrientation.Landscape
                nPageOrientation = 2
        End Select

        Dim nScaleMode As Integer = 0 'not defined
        Select Case dataExchange.PrintSettings.nScaleMode
            Case ITaskProc.EScaleMode.Fit
                nScaleMode = 1
            Case ITaskProc.EScaleMode.AsIs
                nScaleMode = 2
        End Select

        ' Arguments are positional: verb, quoted file, quoted printer, copies, grayscale flag (1
        ' only for Grayscale), quoted range, quoted log path, orientation, scale. For example, 2
        ' color copies of a.dwg on P1 with range 1-3, Landscape and Fit give: print "a.dwg" "P1" 2
        ' 0 "1-3" "log.txt" 2 1.
        Dim sArgs As String = "print """ &
                               dataExchange.sFile & """ """ &
                               dataExchange.PrintSettings.sPrinterName & """ " &
                               dataExchange.PrintSettings.nCopies.ToString() & " " &
                               (If(dataExchange.PrintSettings.nColorMode = ITaskProc.EPrinterColorMode.Grayscale, 1, 0)).ToString() & " """ &
                               dataExchange.PrintSettings.sPageRange & """ """ &
                               m_sLogFilePath & """ " &
                               nPageOrientation.ToString() & " " &
                               nScaleMode.ToString()

        ' Only exit code 0 counts as success; any other code is logged and reported as
        ' rc_FileConvertingFailed.
        Dim nExitCode As Integer = CCommon.CallExecutable(sEDrawingsHelperPath, sArgs, True, m_nTimeoutInMilliseconds)
        If nExitCode = 0 Then
            ' nPrintedPages is set to the copy count rather than a page count, since only the exit
            ' code comes back from the helper.
            dataExchange.nPrintedPages = dataExchange.PrintSettings.nCopies
            Return ERetCode.rc_Ok
        End If

        'Error case
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " & nExitCode.ToString())
        Return ERetCode.rc_FileConvertingFailed
    End Function
#End Region

#Region "IRemoteControlManagerHandler"
    ''' <summary>
    ''' The required-app list is set before the installation check. So on
    ''' rc_ApplicationIsNotInstalled, externalAppsIDs is already filled but srcFilesList is not.
    ''' appInfo is consulted only when checkInstalledApps is set.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID

            Case ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintInGrayscale
                'list of applications that should be run for the procedure
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID)({ITaskProc.EAppID.EDrawings})

                'avoid unexpected system errors caused by making sure that we are working with a valid version of .exe file
                If dataExchange.checkInstalledApps Then
                    Dim ai As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.EDrawings)
                    ' A missing entry and any status other than CanUsed are treated alike.
                    If IsNothing(ai) OrElse ai.status <> Utils.AppStatus.CanUsed Then
                        Return ERetCode.rc_ApplicationIsNotInstalled
                    End If
                End If

                'processing files of such types
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)({ITaskProc.EFileType.Dwg,
                                                                              ITaskProc.EFileType.Dxf,
                                                                              ITaskProc.EFileType.Slddrw,
                                                                              ITaskProc.EFileType.Sldasm,
                                                                              ITaskProc.EFileType.Sldprt,
                                                                              ITaskProc.EFileType.Eprt,
                                                                              ITaskProc.EFileType.Eprtx,
                                                                              ITaskProc.EFileType.Easm,
                                                                              ITaskProc.EFileType.Easmx,
                                                                              ITaskProc.EFileType.Edrw,
                                                                              ITaskProc.EFileType.Edrwx,
                                                                              ITaskProc.EFileType.Prtdot,
                                                                              ITaskProc.EFileType.Asmdot,
                                                                              ITaskProc.EFileType.Drwdot,
                                                                              ITaskProc.EFileType.threeDxml,
                                                                              ITaskProc.EFileType.Stl,
                                                                              ITaskProc.EFileType.Cals,
                                                                              ITaskProc.EFileType.Prt,
                                                                              ITaskProc.EFileType.Xpr,
                                                                              ITaskProc.EFileType.Asm,
                                                                              ITaskProc.EFileType.Xas})

                Return ERetCode.rc_Ok

            Case Else
                Return ERetCode.rc_UnsupportedFeature

        End Select
    End Function
#End Region
End Class
