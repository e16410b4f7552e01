' Drives Solid Edge over COM to open drawing files read-only and save them as PDF, either as a
' conversion result or to count pages. The public CalculateTotalPagesQuantity and ConvertFile
' store the loading settings, then hand a worker function to ProcessFile. ProcessFile connects to
' or starts the application, opens the document, runs the worker and closes the document. The
' application object stays alive between calls and is reused while it still answers. Dispose quits
' it only when this class launched it.
Imports System.Runtime.InteropServices
Imports Utils
Imports FCUtils
Imports ITaskProc

''' <summary>
''' Callers should dispose the helper when finished so the COM server is quit or released.
''' </summary>
Class CSolidEdgeHelper : Implements IDisposable
    '---------------------------------------------------------------------------'
    Public Const m_sCOMServerID As String = "SolidEdge.Application"
    Private m_sHelperFolder As String = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Late-bound application object. It is Nothing until the first ProcessFile and is replaced
    ''' whenever Ping finds it unresponsive.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    ''' <summary>
    ''' Used only to count pages in the PDF exported by the page-counting worker.
    ''' </summary>
    Private m_PDFHelper As CHelperBase = Nothing
    '---------------------------------------------------------------------------'
    Private m_bAutoCloseApp = True
    ''' <summary>
    ''' Set by each public entry point just before ProcessFile, because the worker signature has no
    ''' slot for it. The last call's settings win.
    ''' </summary>
    Private m_LoadingSettings As CLoadingSettings = Nothing
    '---------------------------------------------------------------------------'
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nothing was ever created or attached, so there is nothing to quit or release.
        If IsNothing(m_COMSrv) Then Return
        Try
            ' Quit failures are swallowed so the release below still runs.
            If m_bAutoCloseApp Then m_COMSrv.Quit()
        Catch ex As Exception
        End Try
        Try
            CCOMHelper.ReleaseCOMServer(m_COMSrv)
        Catch ex As Exception
        End Try
    End Sub
    '---------------------------------------------------------------------------'
    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then Return False
        Try
            ' Reading Version is a cheap round-trip. A crashed or disconnected server throws here,
            ' which makes ProcessFile create a new one.
            Dim nVersion As Object = appServer.Version
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    '---------------------------------------------------------------------------'
    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode
        appServer = Nothing
        Try
            ' Attaching to an already running instance is tried first; only if that throws is a
            ' new one launched.
            appServer = Marshal.GetActiveObject(sCOMServerID)
            m_bAutoCloseApp = False
        Catch ex As Exception
            '"OK", launch new instance
            Try
                ' An unregistered ProgID gives Nothing here, so CreateInstance throws and the
                ' creation-failed code is returned.
                Dim serverType As Type = Type.GetTypeFromProgID(sCOMServerID)
                appServer = Activator.CreateInstance(serverType)
                m_bAutoCloseApp = True
            Catch ex1 As Exception
                Return ERetCode.rc_COMServerCreationFailed
            End Try
        End Try
        Try
            ' Brings the application forward and turns off its alert dialogs before any document
            ' is opened.
            appServer.Activate()
            appServer.DisplayAlerts = False
        Catch ex As Exception
            ' Quits (if launched here) and releases the half-configured server, so the next
            ' ProcessFile starts fresh.
            Dispose()
            Return ERetCode.rc_COMServerConfigurationFailed
        End Try
        Return ERetCode.rc_Ok
    End Function
    '---------------------------------------------------------------------------'
    Public Sub New(ByVal sHelperFolder As String, ByVal pdfHelper As CHelperBase, ByVal sLogFilePath As String)
        m_COMSrv = Nothing
        m_sLogFilePath = sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_PDFHelper = pdfHelper
    End Sub
    '---------------------------------------------------------------------------'
    Private Function OpenFile(ByVal sFile As String, ByRef seDoc As Object) As ERetCode
        seDoc = Nothing

        Dim sDocTemplate As String = ""
        Dim sLinkFolder As String = ""
        Dim bReadOnly As Boolean = True
        Dim ImportOptions As Integer = 0
        Dim bUpdateLinks As Boolean = True
        Try
            ' Opened read-only with links updated, so the source drawing is never written back.
            seDoc = m_COMSrv.Documents.Open(sFile, sDocTemplate, sLinkFolder, bReadOnly, ImportOptions, bUpdateLinks)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
        ' Open can return without throwing yet yield an unusable object; that is treated as a load
        ' failure.
        If Not CCOMHelper.ValidateObject(seDoc) Then Return ERetCode.rc_FileLoadingFailed
        Return ERetCode.rc_Ok
    End Function
    '---------------------------------------------------------------------------'
    Private Function Export(ByVal seDoc As Object, ByVal sOutFile As String) As ERetCode
        Try
            ' Both callers reach this only with a PDF target path.
            seDoc.SaveAs(sOutFile)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper::Export() throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileConvertingFailed
        End Try

        Return ERetCode.rc_Ok
    End Function

    '---------------------------------------------------------------------------'
    'NOTE: seems Solid Edge doc has "leak". It "leaks" if Close method is not called. Does not matter file extension
    Private Sub CloseDoc(ByRef seDoc As Object)
        ' Returns quietly for an invalid or already released document.
        If Not CCOMHelper.ValidateObject(seDoc) Then Return
        Try
            ' Closes without saving, then fully releases the wrapper and forces collection so no
            ' reference to the document lingers. seDoc is cleared only if every step succeeded.
            seDoc.Close(False)
            Marshal.FinalReleaseComObject(seDoc)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            seDoc = Nothing
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper::CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
    End Sub

    '---------------------------------------------------------------------------'
    Private Function CalculateTotalPagesQuantity(ByRef seDoc As Object, ByRef dataExchange As GetInfo_DataExchange) As ERetCode
        Dim nRetCode As ERetCode = ERetCode.rc_UndefinedError
        Try

            'Create pdf
            Dim sOutFile As String = CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(dataExchange.sFile) & ".pdf")
            ' Makes the temporary PDF name unique in the helper folder, so same-named sources or
            ' repeated runs do not overwrite each other's export.
            sOutFile = CFileTools.CreateUnicueFileName(sOutFile, False)
            nRetCode = Export(seDoc, sOutFile)
            If nRetCode <> ERetCode.rc_Ok Then Return nRetCode
            'Get pages quantity
            Dim dataExchangePDF As New GetInfo_DataExchange(dataExchange)
            dataExchangePDF.sFile = sOutFile
            nRetCode = m_PDFHelper.CalculateTotalPagesQuantity(dataExchangePDF, m_LoadingSettings)
            ' On failure nPages is left untouched and the PDF helper's code is returned.
            If nRetCode = ERetCode.rc_Ok Then dataExchange.nPages = dataExchangePDF.nPages 'copy total pages quantity
            '----------------
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            nRetCode = ERetCode.rc_UndefinedError
        End Try
        Return nRetCode
    End Function
    '---------------------------------------------------------------------------'
    Private Function ConvertFileInternal(ByRef seDoc As Object, ByRef dataExchange As Convert_DataExchange) As ERetCode
        Dim nRetCode As ERetCode = ERetCode.rc_UndefinedError
        Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        ' A save-settings type with no known extension cannot be exported.
        If IsNothing(sFileExt) Then Return ERetCode.rc_UnsupportedFileType
        Dim cpgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sExpFilePath As String = Nothing
        If CCommon.GenerateFilePath(cpgi, m_sLogFilePath, dataExchange.mw, sExpFilePath) = False Then
            'well ... file path return is OK, but no output file specified
            Dim fdOut As New CFileData(sExpFilePath, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing)
            dataExchange.saOutFilesList.Add(fdOut)
            Return ERetCode.rc_Ok
        End If
        '------------------
        Try
            ' This is an exact type match, so a class derived from CPDFSaveSettings falls to the
            ' unsupported branch.
            If dataExchange.SaveSettings.GetType() Is GetType(CPDFSaveSettings) Then
                nRetCode = Export(seDoc, sExpFilePath)
            Else
                nRetCode = ERetCode.rc_UnsupportedFileType
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            nRetCode = ERetCode.rc_FileConvertingFailed
        End Try
        If nRetCode = ERetCode.rc_Ok Then
            'add output file to dataexchange
            Dim fdOut As New CFileData(sExpFilePath, CFileTools.GetFileLength(sExpFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing)
            dataExchange.saOutFilesList.Add(fdOut)
            '-----------------------------
        End If

        Return nRetCode
    End Function
    '---------------------------------------------------------------------------'
    Private Function ProcessFile(ByRef dataExchange As CDataExchange, _
                                 ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim nRetCode As ERetCode = ERetCode.rc_UndefinedError
        ' Creates the server lazily on first use, or again after it stopped responding.
        If Ping(m_COMSrv) = False Then
            nRetCode = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If nRetCode <> ERetCode.rc_Ok Then
                dataExchange.bCanTryAnotherHelper = True 'allow to try another helper in case of error
                Return nRetCode
            End If
        End If

        Dim seDoc As Object = Nothing
        nRetCode = OpenFile(dataExchange.sFile, seDoc)
        If nRetCode <> ERetCode.rc_Ok Then
            dataExchange.bCanTryAnotherHelper = True 'allow to try another helper in case of error
            Return nRetCode
        End If
        ' The worker's return code is passed back unchanged. CloseDoc runs after the worker
        ' returns, whatever code it gave.
        nRetCode = fpf.Invoke(seDoc, dataExchange)
        CloseDoc(seDoc) 'Close and release seDoc doc. It "leaks" if to omit this operation
        Return nRetCode
    End Function

    '---------------------------------------------------------------------------'
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        ' Stored before ProcessFile because the worker reads it from the field.
        m_LoadingSettings = ls
        ' AddressOf binds to the private overload whose (Object, data) signature matches
        ' FileProcessingFunc, not to this public method.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function
    '---------------------------------------------------------------------------'
    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function
    '---------------------------------------------------------------------------'
    Public Function FillHelperInfo(ByVal appInfo As AppsInfo, ByVal dataExchange As CHelperInfo) As ERetCode
        ' Only the ConvertFile procedure is described; every other procedure ID is reported
        ' unsupported.
        Select Case dataExchange.procedureID
            Case EProcID.ConvertFile
                dataExchange.externalAppsIDs = New List(Of EAppID) From {EAppID.SolidEdge}
                ' The installation check is optional. When requested, Solid Edge must be listed
                ' and usable, or the not-installed code is returned before the file type lists are
                ' filled.
                If dataExchange.checkInstalledApps = True Then
                    'check if requared app installed
                    Dim appII As AppsInfo.AppItemInfo = appInfo.GetAppInfo(AppId.SolidEdge)
                    If IsNothing(appII) OrElse appII.status <> AppStatus.CanUsed Then Return ERetCode.rc_ApplicationIsNotInstalled
                End If

                ' The only conversion advertised is a Solid Edge drawing (Dft) to PDF.
                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Dft}
                dataExchange.dstFilesList = New List(Of EFileType) From {EFileType.Pdf}
            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
        Return ERetCode.rc_Ok
    End Function
End Class
