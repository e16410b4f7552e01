' Drives CorelDRAW through late-bound COM automation to count a document's pages or publish it to
' PDF. Both public operations go through ProcessFile. It pings the cached server, recreates it
' hidden in automated mode when the ping fails, opens the source document, passes it to an
' operation-specific delegate, then closes and releases it. The application object stays in
' m_COMSrv between calls and is quit and released only in Dispose, so one instance can process
' many files. FillHelperInfo reports which source and target file types the conversion path
' accepts.
Imports System.Runtime.InteropServices
Class CCorelDrawHelper : Implements IDisposable


    ''' <summary>
    ''' ProgID handed to CreateObject when a new application instance is needed.
    ''' </summary>
    Private Const m_sCOMServerID As String = "CorelDRAW.Application"

    ''' <summary>
    ''' Late-bound application instance shared by every ProcessFile call; Nothing until the first
    ''' call, and replaced whenever Ping reports it unreachable.
    ''' </summary>
    Private m_COMSrv As Object = Nothing

    Private m_sLogFilePath As String = Nothing


    ''' <summary>
    ''' Passed to CCommon.GetPaperSheetsQuantity so sheet counts depend on the target printer's
    ''' capabilities.
    ''' </summary>
    Public m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' Quit and release are attempted separately, so a Quit that throws still lets the reference be
    ''' released; all exceptions are swallowed, so Dispose does not throw.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(m_COMSrv) Then
            Try
                m_COMSrv.Quit()
            Catch ex As Exception
            End Try
            Try
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Sub New(sLogFilePath As String, pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub


    ''' <summary>
    ''' Reading Visible is a cheap round trip to the server; any exception is taken to mean the
    ''' instance is gone, and ProcessFile then creates a fresh one.
    ''' </summary>
    Private Function Ping(appServer As Object) As Boolean
        If IsNothing(appServer) Then
            Return False
        End If
        Try
            Dim bVisible As Object = appServer.Visible
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' If creation succeeds but setting Visible or StartupMode throws, appServer still holds the
    ''' created object while rc_COMServerConfigurationFailed is returned.
    ''' </summary>
    Private Function CreateCOMServer(sCOMServerID As String, ByRef appServer As Object) As ERetCode
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try
        Try
            appServer.Visible = False
            appServer.StartupMode = 6 'cdrAutomatedMode
        Catch ex As Exception
            Return ERetCode.rc_COMServerConfigurationFailed
        End Try

        Return ERetCode.rc_Ok
    End Function


    ''' <summary>
    ''' A COM exception is logged with its message; a returned object that fails ValidateObject
    ''' gives the same rc_FileLoadingFailed code without a log entry.
    ''' </summary>
    Private Function OpenFile(sFile As String, ByRef corelDoc As Object) As ERetCode
        corelDoc = Nothing
        Try
            corelDoc = m_COMSrv.OpenDocument(sFile, 1)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CCorelHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
        If Not CCOMHelper.ValidateObject(corelDoc) Then
            Return ERetCode.rc_FileLoadingFailed
        End If
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' FinalReleaseComObject drops all runtime-callable-wrapper references, and the forced
    ''' collection plus finalizer wait let pending COM releases finish before the next file.
    ''' corelDoc is reset to Nothing only when every step succeeds; errors are swallowed.
    ''' </summary>
    Private Sub CloseDoc(ByRef corelDoc As Object)
        If CCOMHelper.ValidateObject(corelDoc) Then
            Try
                corelDoc.Close()
                Marshal.FinalReleaseComObject(corelDoc)
                GC.Collect()
                GC.WaitForPendingFinalizers()

                corelDoc = Nothing
            Catch ex As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' Returns 0 both for a Nothing document and after a logged exception, so callers cannot tell
    ''' an empty document from a failed count.
    ''' </summary>
    Private Function GetPagesCount(corelDoc As Object) As Integer
        If IsNothing(corelDoc) Then
            Return 0
        End If
        Try
            Return corelDoc.Pages.Count
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CCorelHelper::GetPagesCount() throws an exception: '" & ex.Message & "'")
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Always returns rc_Ok; a failed page count flows on as 0. For a 5-page document, 5 and the
    ''' requested page range give nPages, which then yields nPaperSheets together with the duplex
    ''' mode and printer.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByRef corelDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        Dim nTotalPagesQty As Integer = GetPagesCount(corelDoc) 'some simplification - each sheet of corel document we count as 1 page, otherwise we should write a code for convert each corel page to integer count of sheets

        dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(nTotalPagesQty, dataExchange.sPageRange, 1)
        dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' A Nothing extension from GetFileExt is rejected as rc_UnsupportedFileType before the
    ''' settings type is examined; only CPDFSaveSettings leads to output.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef corelDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        Dim sExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sExt) Then
            Return ERetCode.rc_UnsupportedFileType
        Else
            Try
                Select Case dataExchange.SaveSettings.GetType()
                    Case GetType(ITaskProc.CPDFSaveSettings)
                        Dim fileGenInfo As CPathGeneratorInfo = New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                        'create output file path and remember that
                        Dim sOutPath As String = Nothing
                        ' The file length is read after PublishToPDF so it reflects the written
                        ' file; when no path can be generated, an entry with length 0 is still
                        ' added and rc_Ok returned.
                        If CCommon.GenerateFilePath(fileGenInfo, m_sLogFilePath, dataExchange.mw, sOutPath) Then
                            corelDoc.PublishToPDF(sOutPath)
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutPath, CFileTools.GetFileLength(sOutPath), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        Else
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutPath, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        End If
                        Return ERetCode.rc_Ok
                    Case Else
                        Return ERetCode.rc_FileFormatNotSupported
                End Select

            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CCorelHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
                Return ERetCode.rc_FileConvertingFailed
            End Try
        End If
    End Function

    ''' <summary>
    ''' Shared by both public operations so server startup and document lifetime are handled in one
    ''' place; when OpenFile fails there is no document, and its code is returned without calling
    ''' fpf.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        If Not Ping(m_COMSrv) Then
            Dim ret As ERetCode = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If ret <> ERetCode.rc_Ok Then
                Return ret
            End If
        End If

        Dim corelDoc As Object = Nothing

        Dim ret2 As ERetCode = OpenFile(dataExchange.sFile, corelDoc)
        If ret2 <> ERetCode.rc_Ok Then
            Return ret2
        End If
        Dim ret3 As ERetCode = fpf(corelDoc, dataExchange)

        CloseDoc(corelDoc)
        Return ret3
    End Function

    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        ' AddressOf picks the private overload whose parameters match
        ' CCOMHelper.FileProcessingFunc.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    ''' <summary>
    ''' Only the ConvertFile procedure is supported. externalAppsIDs is set before the installation
    ''' check, so it is filled even when rc_ApplicationIsNotInstalled is returned; the check runs
    ''' only when checkInstalledApps is set and requires AppsInfo to report CorelDRAW as CanUsed.
    ''' </summary>
    Public Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ConvertFile
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.CorelDRAW}
                If dataExchange.checkInstalledApps Then
                    Dim aii = appInfo.GetAppInfo(Utils.AppId.CorelDRAW)
                    If IsNothing(aii) OrElse aii.status <> Utils.AppStatus.CanUsed Then
                        Return ERetCode.rc_ApplicationIsNotInstalled
                    End If
                End If
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Svg, ITaskProc.EFileType.Svgz, ITaskProc.EFileType.Cdr, ITaskProc.EFileType.Cgm}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                Return ERetCode.rc_Ok
            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
    End Function

End Class
