' Drives a late-bound Publisher COM server to count pages in .pub documents, convert or print
' them, and report which procedures and file types it supports. Each public entry point stores the
' loading settings and passes a worker delegate to ProcessFile. ProcessFile starts the server
' again if a version probe fails, opens the file, runs the worker on the open document and then
' closes it. The server in m_COMSrv stays alive between calls and is quit and released only in
' Dispose, so one instance serves many files. Results come back as ERetCode values. When the
' server cannot be started or the file cannot be opened, bCanTryAnotherHelper is also set so the
' caller can fall back to another helper.
Imports FCUtils
Partial Friend                   Class CPublisherHelper : Implements IDisposable

    Const                           m_sCOMServerID As String = "Publisher.Application"
    ''' <summary>
    ''' Shared server instance, created on demand by ProcessFile and reused for every file until
    ''' Dispose.
    ''' </summary>
    Dim                             m_COMSrv As Object = Nothing
    Dim                             m_sLogFilePath As String = Nothing
    Dim                             m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Public                          m_PrintersAbilities As CPrintersAbilities = Nothing

    Public Sub                      Dispose() Implements IDisposable.Dispose
        ' Quit and release each have their own Try, so a server that fails to quit is still
        ' released.
        If (IsNothing(m_COMSrv) = False) Then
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

    Public Sub                      New(ByVal sLogFilePath As String, pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' Reading the Version property is the liveness probe: any exception, such as from a server
    ''' process that has gone away, counts as not alive, and ProcessFile then creates a new server.
    ''' </summary>
    Private Function                Ping(appServer As Object) As Boolean

        If IsNothing(appServer) Then
            Return False
        End If

        Try
            Dim sA = appServer.Version
        Catch ex As Exception
            Ping = False
            Exit Function
        End Try
        Return True
    End Function
    Private Function                CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode

        appServer = Nothing
        Try
            ' The server is created by ProgID through late binding, so all later member calls are
            ' resolved at run time.
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try

        'I want Publisher to run in background
        Try
            ' If hiding the window fails, the configuration-failure code is returned, but
            ' appServer still holds the created object.
            appServer.ActiveWindow.Visible = False
        Catch ex As Exception
            Return ERetCode.rc_COMServerConfigurationFailed
        End Try
        Return                          ERetCode.rc_Ok
    End Function


    Private Function                OpenFile(ByVal sFile As String, ByRef pubDoc As Object) As ERetCode
        pubDoc = Nothing

        Try
            ' After opening through the server, ActiveDocument is taken as the handle to the file
            ' just opened.
            m_COMSrv.Open(sFile, True, False, 3)
            pubDoc = m_COMSrv.ActiveDocument
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPublisherHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return                      ERetCode.rc_FileLoadingFailed
        End Try

        ' A document reference that fails validation is treated the same as a failed open.
        If CCOMHelper.ValidateObject(pubDoc) = False Then
            Return                      ERetCode.rc_FileLoadingFailed
        End If

        Return                          ERetCode.rc_Ok
    End Function
    ''' <summary>
    ''' ByRef lets the caller's reference be cleared after the COM object has been released.
    ''' </summary>
    Private Sub                     CloseDoc(ByRef pubDoc As Object)
        If CCOMHelper.ValidateObject(pubDoc) Then
            Try
                pubDoc.Close()
                ' After the document is closed, the runtime wrapper is fully released and the
                ' garbage collector is forced so no stray COM references keep the document alive
                ' inside the server. If any step throws, the error is logged and pubDoc keeps its
                ' reference.
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pubDoc)
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                pubDoc = Nothing
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CPublisherHelper::CloseDoc() throws an exception: '" & ex.Message & "'")
            End Try
        End If
    End Sub

    Private Function                CalculateTotalPagesQuantity(ByRef pubDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        CalculateTotalPagesQuantity = ERetCode.rc_UndefinedError
        Try
            ' The document's raw page count and the requested page range go to CCommon, and the
            ' result is stored as nPages.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(pubDoc.Pages.Count, dataExchange.sPageRange, 1)
            ' The sheet count is derived from nPages together with the duplex mode, printer name
            ' and the printer abilities passed to the constructor.
            dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
            CalculateTotalPagesQuantity = ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPublisherHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            CalculateTotalPagesQuantity = ERetCode.rc_UndefinedError
        End Try

    End Function
    Private Function                ConvertFileInternal(ByRef pubDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        Dim                         nRetVal As ERetCode = ERetCode.rc_UndefinedError
        ' A Nothing extension means the save-settings type has no known output extension.
        Dim                         sExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sExt) Then
            Return ERetCode.rc_UnsupportedFileType              'unsupported output format
        End If

        Dim pfg As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim                         sOutputFilePath As String = Nothing

        ' When GenerateFilePath returns False, nothing is exported: the planned path is recorded
        ' with length 0 and the call still reports rc_Ok.
        If Not CCommon.GenerateFilePath(pfg, m_sLogFilePath, dataExchange.mw, sOutputFilePath) Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutputFilePath, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
            Return ERetCode.rc_Ok
        End If

        Try
            ' The match is on the exact runtime type, so a subclass of one of these settings types
            ' falls through to Case Else.
            Select Case dataExchange.SaveSettings.GetType()
                Case GetType(ITaskProc.CPDFSaveSettings)
                    ' The PDF and XPS branches pass the same arguments except the first one (2
                    ' here, 1 for XPS) and the last one, a PDF/A flag that is True only when the
                    ' settings ask for PDF/A.
                    Dim nPDFA = (ITaskProc.PDFType.pdfa = dataExchange.SaveSettings.nPDFType)
                    pubDoc.ExportAsFixedFormat(2, sOutputFilePath, 3, True, , , , , , , , , 0, True, True, nPDFA)
                    ' Each output entry records the actual file length on disk and gets its own
                    ' clone of mw.
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutputFilePath, CFileTools.GetFileLength(sOutputFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                    nRetVal = ERetCode.rc_Ok

                Case GetType(ITaskProc.CXPSSaveSettings)
                    pubDoc.ExportAsFixedFormat(1, sOutputFilePath, 3, True, , , , , , , , , 0, True, True, False)
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutputFilePath, CFileTools.GetFileLength(sOutputFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                    nRetVal = ERetCode.rc_Ok

                Case GetType(ITaskProc.CRTFSaveSettings)
                    ' RTF and plain-text output use SaveAs with different format numbers instead
                    ' of the fixed-format export.
                    pubDoc.SaveAs(sOutputFilePath, 6)
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutputFilePath, CFileTools.GetFileLength(sOutputFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                    nRetVal = ERetCode.rc_Ok

                Case GetType(ITaskProc.CTEXTSaveSettings)
                    pubDoc.SaveAs(sOutputFilePath, 9)
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutputFilePath, CFileTools.GetFileLength(sOutputFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                    nRetVal = ERetCode.rc_Ok

                Case Else
                    nRetVal = ERetCode.rc_UnsupportedFileType

            End Select
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPublisherHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            nRetVal = ERetCode.rc_FileConvertingFailed
        End Try
        Return nRetVal

    End Function

    ''' <summary>
    ''' Shared pipeline for all public operations: ensure the server, open the file, run fpf, close
    ''' the document. The document is closed after fpf returns, whatever code it returns.
    ''' </summary>
    Private Function                ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        ProcessFile = ERetCode.rc_UndefinedError
        m_sLogFilePath = m_sLogFilePath

        If Ping(m_COMSrv) = False Then
            ProcessFile = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If ProcessFile <> ERetCode.rc_Ok Then
                dataExchange.bCanTryAnotherHelper = True
                Exit Function
            End If
        End If

        Dim                         pubDoc As Object = Nothing
        ProcessFile = OpenFile(dataExchange.sFile, pubDoc)
        If ProcessFile <> ERetCode.rc_Ok Then
            dataExchange.bCanTryAnotherHelper = True
            Exit Function
        End If

        ProcessFile = fpf(pubDoc, dataExchange)
        CloseDoc(pubDoc)

    End Function
    ''' <summary>
    ''' The public wrappers only record the loading settings and pick the worker passed to
    ''' ProcessFile.
    ''' </summary>
    Public Function                 CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function
    Public Function                 ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function
    Public Function                 PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function
    Public Function                 FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ConvertFile,
                 ITaskProc.EProcID.Print
                ' ConvertFile and Print both depend on Publisher as the one external application.
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.Publisher}

                If dataExchange.checkInstalledApps Then
                    Dim appInfoItem = appInfo.GetAppInfo(Utils.AppId.Publisher)

                    If IsNothing(appInfoItem) OrElse appInfoItem.status <> Utils.AppStatus.CanUsed Then
                        Return ERetCode.rc_ApplicationIsNotInstalled
                    End If

                    ' Requires at least version 12.0 with service pack 2: for example, 12.0 SP1 is
                    ' rejected, while 12.0 SP2 and 14.0 are accepted.
                    If New Version(12, 0) > appInfoItem.version Or (New Version(12, 0) = appInfoItem.version AndAlso appInfoItem.servicePack < 2) Then
                        Return ERetCode.rc_UnsupportedAppVersion
                    End If

                End If
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pub}
                ' The destination types listed here match the PDF, XPS, RTF and text branches in
                ' ConvertFileInternal.
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps, ITaskProc.EFileType.Rtf, ITaskProc.EFileType.Text}
                Return ERetCode.rc_Ok
            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
    End Function

End Class
