' Drives PowerPoint through late-bound COM automation to count a presentation's pages and paper
' sheets, to convert it to PPTX, PDF or XPS, and to report which file types it can handle. Each
' public operation stores the loading settings and passes its worker to ProcessFile. ProcessFile
' reuses the one PowerPoint server kept in m_COMSrv while it still answers a property read, and
' otherwise creates and configures a new one. It then opens the document, runs the worker and
' closes the document again. Dispose quits and releases that shared server, so it belongs after
' the last operation on the instance.
Imports ITaskProc

Partial Class CPowerPointHelper
  Implements IDisposable

#Region "Public interface"

  ''' <summary>
  ''' Quit and release sit in separate Try blocks so that a server that fails to quit, for example
  ''' one that has crashed, is still released; errors are swallowed because there is nothing further
  ''' to clean up.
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

  Public Sub New(ByVal sLogFilePath As String, pa As CPrintersAbilities)
    m_sLogFilePath = sLogFilePath
    m_PrintersAbilities = pa
  End Sub

  ''' <summary>
  ''' A fresh GUID caption makes the window title unique to this instance, so FindWindow by title
  ''' finds this server's window rather than another PowerPoint window. The 300 ms sleep gives the
  ''' caption time to reach the window. Every error is swallowed, so a failure here leaves the
  ''' window as it was.
  ''' </summary>
  Public Sub HideMainWindow(ByVal appServer As Object)
    Try
      appServer.Caption = Guid.NewGuid().ToString()
      System.Threading.Thread.Sleep(300)

      Dim hWnd As IntPtr = CWINAPI.FindWindow(Nothing, CStr(appServer.Caption))

      Try
        ' The application is made visible (-1 is msoTrue), and its top-level window is then passed
        ' to ShowWindow with command 0 to take it off screen.
        appServer.Visible = -1
      Catch ex As Exception
      End Try

      CWINAPI.ShowWindow(hWnd, 0)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' AddressOf resolves to the private overload whose signature matches FileProcessingFunc, not to
  ''' this public method.
  ''' </summary>
  Public Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
    m_LoadingSettings = ls

    Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
  End Function

  Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
    m_LoadingSettings = ls

    Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
  End Function

  Public Function PrintFile(ByRef dataExchange As Print_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
    m_LoadingSettings = ls

    Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
  End Function

  ''' <summary>
  ''' Only convert and print procedures are supported; any other procedure returns
  ''' rc_UnsupportedFeature without touching the lists.
  ''' </summary>
  Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As CHelperInfo) As ERetCode
    Select Case dataExchange.procedureID
      Case EProcID.ConvertFile,
        EProcID.Print,
        EProcID.PrintInGrayscale

        dataExchange.externalAppsIDs = New List(Of EAppID)(New EAppID() {EAppID.PowerPoint})

        ' When the installed-apps check is skipped, full capability is assumed: both source types
        ' and all three destination types.
        If dataExchange.checkInstalledApps Then
          Dim appItem As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.PowerPoint)

          If IsNothing(appItem) OrElse appItem.status <> Utils.AppStatus.CanUsed Then
            Return ERetCode.rc_ApplicationIsNotInstalled
          End If

          dataExchange.srcFilesList = New List(Of EFileType)({EFileType.Ppt})

          'XPS output for Office 2007 requires compatibility package
          If (New Version(12, 0) < appItem.version) Or ((New Version(12, 0) = appItem.version) AndAlso (2 <= appItem.servicePack)) Then

            ' The version gate lets 12.0 with service pack 2, or any version above 12.0 such as
            ' 14.0, accept PPTX sources and produce PPTX, PDF and XPS. For 12.0 with service pack
            ' 1 only PPT sources are listed, and dstFilesList is left untouched.
            dataExchange.srcFilesList.Add(EFileType.PptX)
            dataExchange.dstFilesList = New List(Of EFileType)({EFileType.PptX, EFileType.Pdf, EFileType.Xps})
          End If
        Else
          dataExchange.srcFilesList = New List(Of EFileType)({EFileType.PptX, EFileType.Ppt})
          dataExchange.dstFilesList = New List(Of EFileType)({EFileType.PptX, EFileType.Pdf, EFileType.Xps})
        End If

      Case Else
        Return ERetCode.rc_UnsupportedFeature

    End Select

    Return ERetCode.rc_Ok
  End Function

#End Region

#Region "Private implementation"

  Private Const m_sCOMServerID As String = "PowerPoint.Application"
  ''' <summary>
  ''' The PowerPoint server shared by every operation of this instance; ProcessFile creates it
  ''' lazily and Dispose tears it down.
  ''' </summary>
  Private m_COMSrv As Object = Nothing
  Private m_sLogFilePath As String = Nothing
  Private m_LoadingSettings As CLoadingSettings = Nothing
  Public m_PrintersAbilities As CPrintersAbilities = Nothing

#Region "PowerPoint COM server initialization/shutdown"

  ''' <summary>
  ''' appServer is cleared first so the caller sees Nothing when CreateObject fails. A failure
  ''' during configuration returns rc_COMServerConfigurationFailed with the created server still
  ''' assigned.
  ''' </summary>
  Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode
    appServer = Nothing

    Try
      appServer = CreateObject(sCOMServerID)
    Catch ex As Exception
      Return ERetCode.rc_COMServerCreationFailed
    End Try

    Try

      'What if we have the same window already open? From
      'http://support.microsoft.com/kb/237442/ru:
      '"If this is a visible window, Automation automatically displays alerts. You can control this behavior by changing the setting of the DisplayAlerts property."

      appServer.DisplayAlerts = 1

      'Office installer: silent installation fails when "Detect and repair before starting the application" feature is enabled
      'The problem description: http://support.microsoft.com/kb/236535/kbTitleEn
      'The workaround: set the FeatureInstall property value to msoFeatureInstallNone (0) to disable Detect And Repair
      appServer.FeatureInstall = 0
      ' Macros in opened presentations are force-disabled, so loading a file cannot run its code.
      appServer.AutomationSecurity = 3 'msoAutomationSecurityForceDisable

      appServer.DisplayDocumentInformationPanel = False

      Me.HideMainWindow(appServer)
    Catch ex As Exception
      Return ERetCode.rc_COMServerConfigurationFailed
    End Try

    Return ERetCode.rc_Ok
  End Function

  ''' <summary>
  ''' Reading WindowState serves only as a liveness probe; the value is discarded.
  ''' </summary>
  Private Function Ping(ByVal appServer As Object) As Boolean
    If IsNothing(appServer) Then
      Return False
    End If

    Try
      Dim d = appServer.WindowState
    Catch ex As Exception
      'Error accessing property: seems like the COM server is crashed
      Return False
    End Try

    Return True
  End Function

#End Region

  Private Function OpenFile(ByVal sFile As String, ByRef pptDoc As Object) As ERetCode
    pptDoc = Nothing

    Try

      ' In PowerPoint's Presentations.Open(FileName, ReadOnly, Untitled, WithWindow), each 0 is
      ' msoFalse, so the presentation opens without a document window.
      pptDoc = m_COMSrv.Presentations.Open(sFile, 0, 0, 0)

      If Not CCOMHelper.ValidateObject(pptDoc) Then Return ERetCode.rc_FileLoadingFailed
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPowerPointHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
      Return ERetCode.rc_FileLoadingFailed
    End Try

    Return ERetCode.rc_Ok
  End Function

  ''' <summary>
  ''' Marking the presentation as saved lets Close proceed without a save prompt.
  ''' FinalReleaseComObject followed by a forced collection drops the runtime wrappers, so the
  ''' server is not left holding the document. If anything throws, the error is only logged and
  ''' pptDoc stays assigned.
  ''' </summary>
  Private Sub CloseDoc(ByRef pptDoc As Object)
    If Not CCOMHelper.ValidateObject(pptDoc) Then Exit Sub

    Try
      'save silently
      pptDoc.Saved = -1
      pptDoc.Close()

      System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pptDoc)

      System.GC.Collect()
      System.GC.WaitForPendingFinalizers()

      pptDoc = Nothing
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPowerPointHelper::CloseDoc() throws an exception: '" & ex.Message & "'")
    End Try
  End Sub

  ''' <summary>
  ''' bCanTryAnotherHelper is set only when the server cannot be started or the file cannot be
  ''' opened. A failing worker returns its own code without that flag. The document is closed after
  ''' the worker whatever the worker returns.
  ''' </summary>
  Private Function ProcessFile(ByRef dataExchange As CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As ERetCode
    Dim nProcedureResult As ERetCode = ERetCode.rc_UndefinedError

    If Not Ping(m_COMSrv) Then
      nProcedureResult = CreateCOMServer(m_sCOMServerID, m_COMSrv)

      If nProcedureResult <> ERetCode.rc_Ok Then
        dataExchange.bCanTryAnotherHelper = True

        Return nProcedureResult
      End If
    End If

    Dim pptDoc As Object = Nothing
    nProcedureResult = OpenFile(dataExchange.sFile, pptDoc)

    If nProcedureResult <> ERetCode.rc_Ok Then
      dataExchange.bCanTryAnotherHelper = True

      Return nProcedureResult
    End If

    nProcedureResult = fpf(pptDoc, dataExchange)

    CloseDoc(pptDoc)

    Return nProcedureResult
  End Function

  Private Function CalculateTotalPagesQuantity(ByRef pptDoc As Object, ByRef dataExchange As GetInfo_DataExchange) As ERetCode
    Dim nProcedureResult As ERetCode = ERetCode.rc_UndefinedError

    Try
      ' The slide count and the requested page range go to CCommon to get the page total. That
      ' total, with the duplex mode and the printer's abilities, then gives the paper sheet count.
      dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(pptDoc.Slides.Count(), _
                                                                dataExchange.sPageRange, _
                                                                1)

      dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, _
                                                                 dataExchange.sPrinterName, m_PrintersAbilities)

      nProcedureResult = ERetCode.rc_Ok
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPowerPointHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      nProcedureResult = ERetCode.rc_UndefinedError
    End Try

    Return nProcedureResult
  End Function

  Private Function ConvertFileInternal(ByRef pptDoc As Object, ByRef dataExchange As Convert_DataExchange) As ERetCode
    Dim nProcedureResult As ERetCode = ERetCode.rc_UndefinedError

    ' A Nothing extension means the save settings name no supported output type, so conversion
    ' stops before a path is generated.
    Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)

    If IsNothing(sFileExt) Then
      Return ERetCode.rc_UnsupportedFileType
    End If

    Dim pathInfo As CPathGeneratorInfo = New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, _
                                                                sFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")

    Dim sFilePath As String = Nothing

    If Not CCommon.GenerateFilePath(pathInfo,
                                    m_sLogFilePath,
                                    dataExchange.mw,
                                    sFilePath) Then

      ' When path generation returns False, an output entry with zero length is recorded and rc_Ok
      ' returned without exporting anything.
      dataExchange.saOutFilesList.Add(New CFileData(sFilePath, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))

      Return ERetCode.rc_Ok
    End If

    Try

      Dim sheet As Object
      Dim pptItem As Object

      Dim nFirstSlide As Integer
      Dim nLastSlide As Integer

      ' An empty presentation is rejected before slide 1 is read, because Slides.Item(1) would
      ' fail.
      sheet = pptDoc.Slides.Count
      If 0 = sheet Then Return ERetCode.rc_NoPagesInRange

      ' The range spans the first slide's SlideNumber to the last one's. For example, 10 slides
      ' numbered from 1 give 1..10, and a deck numbered from 5 gives 5..14.
      nFirstSlide = pptDoc.Slides.Item(1).SlideNumber
      nLastSlide = pptDoc.Slides.Item(sheet).SlideNumber

      ' The new print range is passed later to ExportAsFixedFormat as its PrintRange argument.
      pptItem = pptDoc.PrintOptions.Ranges.Add(nFirstSlide, nLastSlide)

      ' The dispatch compares exact runtime types, so a subclass of one of these settings classes
      ' falls to Case Else and returns rc_UnsupportedFileType.
      Select Case dataExchange.SaveSettings.GetType()
        Case GetType(CPPTXSaveSettings)

          'save silently
          pptDoc.SaveAs(sFilePath)

          ' The file length is read after SaveAs, so the recorded size is that of the written
          ' file.
          dataExchange.saOutFilesList.Add(New CFileData(sFilePath, CFileTools.GetFileLength(sFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing))

          nProcedureResult = ERetCode.rc_Ok

        Case GetType(CPDFSaveSettings)
          ' bPDFA is True only when PDF/A is requested. It fills the UseISO19005_1 argument, the
          ' 15th. The 4 before it is RangeType ppPrintSlideRange, which makes PowerPoint honour
          ' the pptItem range.
          Dim bPDFA As Object = (PDFType.pdfa = dataExchange.SaveSettings.nPDFType)

          'PpFixedFormatType.ppFixedFormatTypePDF, PpFixedFormatIntent.ppFixedFormatIntentPrint
          'http://msdn.microsoft.com/en-us/library/aa220734(v=office.10).aspx
          pptDoc.ExportAsFixedFormat(sFilePath,
                                     2, '2 - ppFixedFormatTypePDF: Specifies exporting to PDF
                                     2, '2 - ppFixedFormatIntentPrint: Exporting for print
                                     0,
                                     System.Reflection.Missing.Value,
                                     Constants.PpPrintOutputType.ppPrintOutputSlides,
                                     -1, 'IncludeHiddenSlides
                                     pptItem,
                                     4,
                                     System.Reflection.Missing.Value,
                                     System.Reflection.Missing.Value,
                                     System.Reflection.Missing.Value,
                                     System.Reflection.Missing.Value,
                                     System.Reflection.Missing.Value,
                                     bPDFA,
                                     System.Reflection.Missing.Value)

          dataExchange.saOutFilesList.Add(New CFileData(sFilePath, CFileTools.GetFileLength(sFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing))

          nProcedureResult = ERetCode.rc_Ok

        Case GetType(CXPSSaveSettings)
          ' Same argument layout as the PDF export, with the fixed-format type switched to XPS and
          ' PDF/A compliance always off.
          pptDoc.ExportAsFixedFormat(sFilePath,
                                     1, '1 - ppFixedFormatTypeXPS: Specifies exporting to XPS
                                     2, ' 2 - ppFixedFormatIntentPrint: Exporting for print
                                     0,
                                     System.Reflection.Missing.Value,
                                     Constants.PpPrintOutputType.ppPrintOutputSlides,
                                     -1, 'IncludeHiddenSlides
                                     pptItem,
                                     4,
                                     System.Reflection.Missing.Value,
                                     System.Reflection.Missing.Value,
                                     System.Reflection.Missing.Value,
                                     System.Reflection.Missing.Value,
                                     System.Reflection.Missing.Value,
                                     False, 'bPDFType
                                     System.Reflection.Missing.Value)

          dataExchange.saOutFilesList.Add(New CFileData(sFilePath, CFileTools.GetFileLength(sFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing))

          nProcedureResult = ERetCode.rc_Ok

        Case Else
          nProcedureResult = ERetCode.rc_UnsupportedFileType
      End Select
    Catch ex As Exception
      ' Any COM failure during export maps to rc_FileConvertingFailed, and no output entry is
      ' added for this file.
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPowerPointHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      nProcedureResult = ERetCode.rc_FileConvertingFailed
    End Try

    Return nProcedureResult
  End Function

#End Region

End Class
