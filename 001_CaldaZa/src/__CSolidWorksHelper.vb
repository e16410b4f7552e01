' Drives a SolidWorks instance through late-bound COM to count printable pages, export documents
' to PDF and print them. Each public entry point stores its loading settings and hands a worker
' method to ProcessFile. ProcessFile makes sure the shared server in m_COMSrv is alive, creating
' it on demand, opens the file, runs the worker on the document and then closes it. The server
' outlives single calls and is shut down only by Dispose. CStampAlignCalculator separately remaps
' a corner alignment for a rotated page.
Imports FCUtils

Partial Friend Class CSolidWorksHelper
    Implements IDisposable
    ''' <summary>
    ''' ProgID handed to CreateObject when ProcessFile finds no responsive server.
    ''' </summary>
    Public Const m_sCOMServerID As String = "SldWorks.Application"
    '
    Private m_COMSrv As Object = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Overwritten by every public entry point before ProcessFile runs, so ConvertFileInternal
    ''' reads the settings of the current call.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    '
    Public m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' Exit and release sit in separate Try blocks, so the COM reference is still released when
    ''' CloseAllDocuments or ExitApp throws; all errors are swallowed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If (Not IsNothing(m_COMSrv)) Then
            Try
                m_COMSrv.CloseAllDocuments(True)
                m_COMSrv.ExitApp()
            Catch ex As Exception
            End Try
            Try
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Sub New(ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' Reading Visible is a cheap round trip; a server that was closed or crashed throws here, and
    ''' False makes ProcessFile create a new one.
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If (IsNothing(appServer)) Then
            Return False
        Else
            Try
                Dim bVisible As Object = appServer.Visible
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If
    End Function

    ''' <summary>
    ''' appServer is cleared first, so on failure the caller's variable is Nothing and the error
    ''' comes back as a code rather than an exception.
    ''' </summary>
    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try
        Return ERetCode.rc_Ok
    End Function


    ''' <summary>
    ''' The extension is upper-cased, so ".sldprt" and ".SLDPRT" match alike. Native files go
    ''' through OpenDoc6 with a document-type argument that differs per extension, and DXF, DWG and
    ''' IGS are imported with LoadFile2, after which the result is taken from ActiveDoc. Any other
    ''' extension leaves swDoc Nothing and ends as rc_FileLoadingFailed. The retcode and errcode
    ''' outputs are not examined.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef swDoc As Object) As ERetCode
        swDoc = Nothing
        Dim retcode As Integer = 0
        Dim errcode As Integer = 0
        Dim sFileExt As String = CFileTools.GetFileExt(sFile).ToUpper
        Try
            If (sFileExt = ".SLDDRW") Then
                swDoc = m_COMSrv.OpenDoc6(sFile, 3, 1, "", retcode, errcode)
            ElseIf (sFileExt = ".SLDPRT") Then
                swDoc = m_COMSrv.OpenDoc6(sFile, 1, 1, "", retcode, errcode)
            ElseIf (sFileExt = ".SLDASM") Then
                swDoc = m_COMSrv.OpenDoc6(sFile, 2, 1, "", retcode, errcode)
            ElseIf ((sFileExt = ".DXF") OrElse (sFileExt = ".DWG") OrElse (sFileExt = ".IGS")) Then
                If (m_COMSrv.LoadFile2(sFile, "r")) Then
                    swDoc = m_COMSrv.ActiveDoc
                End If
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try

        ' Catches an open that returned nothing without throwing, as well as an unrecognised
        ' extension.
        If (Not CCOMHelper.ValidateObject(swDoc)) Then
            Return ERetCode.rc_FileLoadingFailed
        End If

        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Closes every open document, not only swDoc, then forces release of the COM wrapper; swDoc is
    ''' ByRef so the caller's reference is cleared too.
    ''' </summary>
    Private Sub CloseDoc(ByRef swDoc As Object)
        If (Not CCOMHelper.ValidateObject(swDoc)) Then
            Return
        End If
        Try
            m_COMSrv.CloseAllDocuments(True)
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(swDoc)
            ' Collecting and waiting for finalizers lets released runtime wrappers let go of their
            ' COM objects before the next file is opened.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            swDoc = Nothing
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper::CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 for an invalid document, otherwise the length of the sheet-name array, e.g. 3 for
    ''' a drawing with three sheets.
    ''' </summary>
    Private Function GetSheetCount(ByVal swDoc As Object) As Integer
        If (Not CCOMHelper.ValidateObject(swDoc)) Then
            Return 0
        End If

        GetSheetCount = swDoc.GetSheetNames.Length
    End Function

    ''' <summary>
    ''' Worker for ProcessFile: converts the sheet count and page range into a page count, then into
    ''' a paper-sheet count for the duplex mode and printer. Any exception, including one from
    ''' GetSheetNames, is logged and reported as rc_UndefinedError.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByRef swDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        Dim retcode As ERetCode = ERetCode.rc_UndefinedError
        Try
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(GetSheetCount(swDoc), dataExchange.sPageRange, 1)
            dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
            retcode = ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            retcode = ERetCode.rc_UndefinedError
        End Try

        Return retcode
    End Function

    ''' <summary>
    ''' Worker for ProcessFile that exports the open document; only PDF save settings produce
    ''' output, any other settings type yields rc_UnsupportedFileType.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef swDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        Dim retcode As ERetCode = ERetCode.rc_UndefinedError

        Dim sExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If (IsNothing(sExt)) Then
            Return ERetCode.rc_UnsupportedFileType
        End If

        '
        Dim gpi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sExt,
                                          0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sResultFileName As String = Nothing
        ' A False result skips the export: the generated name is recorded with length 0 and the
        ' call still returns rc_Ok.
        If (Not CCommon.GenerateFilePath(gpi, m_sLogFilePath, dataExchange.mw, sResultFileName)) Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sResultFileName, 0, Nothing, dataExchange.mw.Clone))
            Return ERetCode.rc_Ok
        End If

        Try
            If (dataExchange.SaveSettings.GetType Is GetType(ITaskProc.CPDFSaveSettings)) Then
                Dim swExt As Object = swDoc.Extension
                Dim retcode2 As Integer = 0
                Dim errcode2 As Integer = 0
                '
                Dim sheets As Object = Nothing
                ' A failure to read sheet names is tolerated; sheets stays Nothing and is passed
                ' to SetSheets unchanged.
                Try
                    sheets = swDoc.GetSheetNames()
                Catch ex As Exception
                End Try
                ' Sheet-selection code for SetSheets is 2 when the "CAD.WorksheetName" setting
                ' equals "*default*", otherwise 1.
                Dim nWorkSheetNameCode As Integer = 1
                If (m_LoadingSettings.GetValue("CAD.WorksheetName") = "*default*") Then
                    nWorkSheetNameCode = 2
                End If
                Dim sd As Object = m_COMSrv.GetExportFileData(1)
                sd.SetSheets(nWorkSheetNameCode, sheets)
                '
                swExt.SaveAs(sResultFileName, 0, 1, sd, retcode2, errcode2)
                Dim fl As Long = CFileTools.GetFileLength(sResultFileName)
                ' A non-empty file is recorded with its length and counts as success; a missing or
                ' zero-length file is a conversion failure.
                If (fl > 0) Then
                    retcode = ERetCode.rc_Ok
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sResultFileName, fl, Nothing, dataExchange.mw.Clone))
                Else
                    retcode = ERetCode.rc_FileConvertingFailed
                End If
            Else
                retcode = ERetCode.rc_UnsupportedFileType
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            retcode = ERetCode.rc_FileConvertingFailed
        End Try

        Return retcode
    End Function

    ''' <summary>
    ''' bCanTryAnotherHelper is set only when the server cannot be created or the file cannot be
    ''' opened, so a failing worker does not invite another helper. The document is closed whatever
    ''' code the worker returns.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim retcode As ERetCode = ERetCode.rc_UndefinedError

        If (Not Ping(m_COMSrv)) Then
            retcode = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If (retcode <> ERetCode.rc_Ok) Then
                dataExchange.bCanTryAnotherHelper = True
                Return retcode
            End If
        End If

        Dim swDoc As Object = Nothing
        retcode = OpenFile(dataExchange.sFile, swDoc)
        If (retcode <> ERetCode.rc_Ok) Then
            dataExchange.bCanTryAnotherHelper = True
            Return retcode
        End If

        retcode = fpf(swDoc, dataExchange)

        CloseDoc(swDoc)

        Return retcode
    End Function

    ''' <summary>
    ''' The settings are stored before ProcessFile because the worker runs inside it; AddressOf
    ''' binds to the private overload that fits the FileProcessingFunc delegate.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function

    ''' <summary>
    ''' For convert and print requests this declares SolidWorks as the required application,
    ''' optionally checks it is usable and lists the accepted source types and PDF as the only
    ''' target. externalAppsIDs is filled before the install check, so it is set even when
    ''' rc_ApplicationIsNotInstalled is returned. Any other procedure ID gives
    ''' rc_UnsupportedFeature.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Dim fl As List(Of ITaskProc.EFileType)

        Select Case (dataExchange.procedureID)
            Case ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.Print
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.SolidWorks}

                If (dataExchange.checkInstalledApps) Then
                    Dim ai As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.SolidWorks)
                    If (IsNothing(ai) OrElse (ai.status <> Utils.AppStatus.CanUsed)) Then
                        Return ERetCode.rc_ApplicationIsNotInstalled
                    End If
                End If

                fl = New List(Of ITaskProc.EFileType)()
                fl.Add(ITaskProc.EFileType.Sldasm)
                fl.Add(ITaskProc.EFileType.Sldprt)
                fl.Add(ITaskProc.EFileType.Slddrw)
                fl.Add(ITaskProc.EFileType.Dxf)
                fl.Add(ITaskProc.EFileType.Dwg)
                dataExchange.srcFilesList = fl

                fl = New List(Of ITaskProc.EFileType)()
                fl.Add(ITaskProc.EFileType.Pdf)
                dataExchange.dstFilesList = fl

                Return ERetCode.rc_Ok
            Case Else
        End Select

        Return ERetCode.rc_UnsupportedFeature
    End Function

End Class

''' <summary>
''' Maps a stamp corner given on the unrotated page to the matching corner for a page rotation of
''' 90, 180 or 270. Any other angle, and any combination outside the four corners, keeps the input
''' alignment.
''' </summary>
Friend Class CStampAlignCalculator
    Public vert As ITaskProc.EVAlign
    Public hor As ITaskProc.EHAlign

    Public Sub New(ByVal ha As ITaskProc.EHAlign, ByVal va As ITaskProc.EVAlign, ByVal pageRotAngle As Integer)
        hor = ha
        vert = va
        ' The conditions test the original va and ha, so each case changes at most the fields it
        ' names. At 90 corners move Bottom-Left to Bottom-Right to Top-Right to Top-Left to
        ' Bottom-Left, 270 runs that cycle backwards (Bottom-Left becomes Top-Left) and 180 swaps
        ' both, e.g. Bottom-Left becomes Top-Right.
        Select Case pageRotAngle
            Case 90
                If (va = ITaskProc.EVAlign.Bottom) And (ha = ITaskProc.EHAlign.Left) Then
                    hor = ITaskProc.EHAlign.Right
                ElseIf (va = ITaskProc.EVAlign.Bottom) And (ha = ITaskProc.EHAlign.Right) Then
                    vert = ITaskProc.EVAlign.Top
                ElseIf (va = ITaskProc.EVAlign.Top) And (ha = ITaskProc.EHAlign.Right) Then
                    hor = ITaskProc.EHAlign.Left
                ElseIf (va = ITaskProc.EVAlign.Top) And (ha = ITaskProc.EHAlign.Left) Then
                    vert = ITaskProc.EVAlign.Bottom
                End If
            Case 180
                If (va = ITaskProc.EVAlign.Bottom) And (ha = ITaskProc.EHAlign.Left) Then
                    vert = ITaskProc.EVAlign.Top
                    hor = ITaskProc.EHAlign.Right
                ElseIf (va = ITaskProc.EVAlign.Bottom) And (ha = ITaskProc.EHAlign.Right) Then
                    vert = ITaskProc.EVAlign.Top
                    hor = ITaskProc.EHAlign.Left
                ElseIf (va = ITaskProc.EVAlign.Top) And (ha = ITaskProc.EHAlign.Right) Then
                    vert = ITaskProc.EVAlign.Bottom
                    hor = ITaskProc.EHAlign.Left
                ElseIf (va = ITaskProc.EVAlign.Top) And (ha = ITaskProc.EHAlign.Left) Then
                    vert = ITaskProc.EVAlign.Bottom
                    hor = ITaskProc.EHAlign.Right
                End If
            Case 270
                If (va = ITaskProc.EVAlign.Bottom) And (ha = ITaskProc.EHAlign.Left) Then
                    vert = ITaskProc.EVAlign.Top
                ElseIf (va = ITaskProc.EVAlign.Bottom) And (ha = ITaskProc.EHAlign.Right) Then
                    hor = ITaskProc.EHAlign.Left
                ElseIf (va = ITaskProc.EVAlign.Top) And (ha = ITaskProc.EHAlign.Right) Then
                    vert = ITaskProc.EVAlign.Bottom
                ElseIf (va = ITaskProc.EVAlign.Top) And (ha = ITaskProc.EHAlign.Left) Then
                    hor = ITaskProc.EHAlign.Right
                End If
        End Select
    End Sub

End Class
