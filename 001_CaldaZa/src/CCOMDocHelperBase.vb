''' <summary>
''' Base of the new helpers that drive a program through its COM server: the server is made on
''' the first request and kept while it answers, each request opens the document, runs its
''' operation and closes it.
''' </summary>
Friend MustInherit Class CCOMDocHelperBase
    Inherits CHelperBase

    Protected m_COMSrv As Object = Nothing
    Protected m_sLogFilePath As String = Nothing
    Protected m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Protected m_PrintersAbilities As CPrintersAbilities = Nothing

    Protected MustOverride ReadOnly Property COMServerID As String

    ''' <summary>Opens sFile, trying each password; pwd is "" when none is given.</summary>
    Protected MustOverride Function OpenDoc(ByVal sFile As String, ByVal sPassword As String) As Object

    Protected Overridable Sub CloseDoc(ByVal doc As Object)
        doc.Close(False)
    End Sub

    Protected Overridable Sub ConfigureServer(ByVal appServer As Object)
        appServer.Visible = False
    End Sub

    ''' <summary>
    ''' The program's format for the type of the save settings, or Nothing when it can't write it.
    ''' </summary>
    Protected Overridable Function GetExportFormat(ByVal saveSettings As Object) As Object
        Return Nothing
    End Function

    ''' <summary>Writes the open document to sOutFile in the program's format.</summary>
    Protected Overridable Sub ExportDoc(ByVal doc As Object, ByVal format As Object, ByVal sOutFile As String)
    End Sub

    Public Overrides Sub Dispose()
        If Not IsNothing(m_COMSrv) Then
            Try
                m_COMSrv.Quit()
            Catch ex As Exception
            End Try
            Try
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch ex As Exception
            End Try
            m_COMSrv = Nothing
        End If
    End Sub

    Private Function Ping() As Boolean
        If IsNothing(m_COMSrv) Then Return False
        Try
            Dim sA = m_COMSrv.Version
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs fpf on the opened document. A server or document that can't be opened lets the caller
    ''' try another helper.
    ''' </summary>
    Protected Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim sName As String = Me.GetType().Name
        If Not Ping() Then
            Try
                m_COMSrv = CreateObject(COMServerID)
                ConfigureServer(m_COMSrv)
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, sName & "::ProcessFile() can't start '" & COMServerID & "': '" & ex.Message & "'")
                m_COMSrv = Nothing
                dataExchange.bCanTryAnotherHelper = True
                Return ERetCode.rc_COMServerCreationFailed
            End Try
        End If

        Dim doc As Object = Nothing
        Dim saTry As IEnumerable(Of String) = If(dataExchange.saPassword.Any(), dataExchange.saPassword, {""})
        For Each sPassword As String In saTry
            Try
                doc = OpenDoc(dataExchange.sFile, sPassword)
                If Not IsNothing(doc) Then Exit For
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, sName & "::OpenDoc('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            End Try
        Next
        If IsNothing(doc) Then
            dataExchange.bCanTryAnotherHelper = True
            Return If(dataExchange.saPassword.Any(), ERetCode.rc_IncorrectPassword, ERetCode.rc_FileLoadingFailed)
        End If

        Dim rc As ERetCode
        Try
            rc = fpf(doc, dataExchange)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, sName & "::ProcessFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            rc = ERetCode.rc_UndefinedError
        End Try
        Try
            CloseDoc(doc)
            CCOMHelper.ReleaseCOMServer(doc)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, sName & "::CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' A target the program can't write is refused before the program starts.
    ''' </summary>
    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        If IsNothing(GetExportFormat(dataExchange.SaveSettings)) Then Return ERetCode.rc_UnsupportedFileType
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    ''' <summary>
    ''' The output path comes from the save settings; an existing file that is to be kept is listed
    ''' with length 0 and not written again.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef doc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, CCommon.GetFileExt(dataExchange.SaveSettings), 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sOutFile As String = Nothing
        Dim nLength As Long = 0
        If CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile) Then
            ExportDoc(doc, GetExportFormat(dataExchange.SaveSettings), sOutFile)
            nLength = CFileTools.GetFileLength(sOutFile)
        End If
        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, nLength, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>Counts the pages of the open document, in the helpers that count pages.</summary>
    Protected Overridable Function CalculateTotalPagesQuantityInternal(ByRef doc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    ''' <summary>Prints the open document, in the helpers that print.</summary>
    Protected Overridable Function PrintFileInternal(ByRef doc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    ''' <summary>
    ''' True when the helper overrides sName; an operation it doesn't offer is refused before the
    ''' program starts.
    ''' </summary>
    Private Function Offers(ByVal sName As String) As Boolean
        Return Me.GetType().GetMethod(sName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).DeclaringType IsNot GetType(CCOMDocHelperBase)
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        If Not Offers("CalculateTotalPagesQuantityInternal") Then Return ERetCode.rc_UnsupportedFeature
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantityInternal)
    End Function

    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        If Not Offers("PrintFileInternal") Then Return ERetCode.rc_UnsupportedFeature
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function

    ''' <summary>
    ''' Page and sheet counts of a document of nDocPages pages, by the range and the printer.
    ''' </summary>
    Protected Function SetPagesQuantity(ByVal dataExchange As ITaskProc.GetInfo_DataExchange, ByVal nDocPages As Integer) As ERetCode
        dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(nDocPages, dataExchange.sPageRange, 1)
        dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Fills the types of the procedures a helper offers (ConvertFile when dstTypes is given, Print
    ''' when bPrint), after checking its program when asked.
    ''' </summary>
    Protected Shared Function FillConvertPrintInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal nAppID As ITaskProc.EAppID,
                                                   ByVal srcTypes As List(Of ITaskProc.EFileType), ByVal dstTypes As List(Of ITaskProc.EFileType), ByVal bPrint As Boolean) As ERetCode
        If (dataExchange.procedureID = ITaskProc.EProcID.ConvertFile AndAlso Not IsNothing(dstTypes)) OrElse
           (dataExchange.procedureID = ITaskProc.EProcID.Print AndAlso bPrint) Then
            dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {nAppID}
            If dataExchange.checkInstalledApps Then
                Dim aii = appInfo.GetAppInfo(CType(nAppID, Utils.AppId))
                If IsNothing(aii) OrElse aii.status <> Utils.AppStatus.CanUsed Then Return ERetCode.rc_ApplicationIsNotInstalled
            End If
            dataExchange.srcFilesList = srcTypes
            If dataExchange.procedureID = ITaskProc.EProcID.ConvertFile Then dataExchange.dstFilesList = dstTypes
            Return ERetCode.rc_Ok
        End If
        Return ERetCode.rc_UnsupportedFeature
    End Function

End Class
