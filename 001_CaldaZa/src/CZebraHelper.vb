' Converts ZPL label files to PDF by posting them in batches to an HTTP label-rendering service,
' then either counts the pages of the PDFs produced or moves them to the requested output
' location. Each public entry point first stores its loading settings in a field, then ProcessFile
' runs DownloadPDFFiles and ConvertZPL2PDF, which cuts the source text with GetNextLabelsPack and
' sends each batch through LabelsPackToPDF. The resulting list of PDF paths is passed to a
' callback that does the actual work. Because the request builder and the page counter both read
' the stored settings, they must be set before ProcessFile runs.
Imports FCUtils
Imports Utils
Imports System.Net
Imports System.IO

Class CZebraHelper
    Implements IDisposable

    ''' <summary>
    ''' Stays Nothing until a public entry point sets it; LabelsPackToPDF then falls back to its
    ''' built-in URL, resolution and label size, and uses no proxy. Once set, it carries over to
    ''' later calls on the same instance.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Folder where the intermediate PDFs are created, one per batch of labels.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    Private m_PDFHelper As CHelperBase = Nothing
    Public m_PrintersAbilities As CPrintersAbilities = Nothing

    Public Sub New(ByVal sHelperFolder As String, _
                   ByVal pdfHelper As CHelperBase, _
                   ByVal sLogFilePath As String, _
                   ByVal pa As CPrintersAbilities)

        m_sLogFilePath = sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_PDFHelper = pdfHelper
        m_PrintersAbilities = pa
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

    End Sub

    ''' <summary>
    ''' Returns the text from nStartPos through the end of the nMaxLabelsQty-th following "^XZ"
    ''' terminator, or through the last one if there are fewer. Example: with three labels and a
    ''' limit of 50, it returns all three labels, and any trailing text after the last "^XZ" is
    ''' never included. It returns "" when no terminator is found.
    ''' </summary>
    Private Function GetNextLabelsPack(ByVal srcStr As String, ByVal nStartPos As Integer, ByVal nMaxLabelsQty As Integer) As String

        Dim nEndPos As Integer = 0
        Dim nSearchStarPos As Integer = 0
        Dim nLabelsQty As Integer = 0
        Do
            If nSearchStarPos > 0 Then
                nEndPos = srcStr.IndexOf("^XZ", nSearchStarPos)
            Else
                nEndPos = srcStr.IndexOf("^XZ", nStartPos)
            End If
            ' A match at index 3 or lower, or no match (-1), stops the search.
            If nEndPos > "^XZ".Length Then
                nSearchStarPos = nEndPos + "^XZ".Length
                nLabelsQty = nLabelsQty + 1
            Else
                Exit Do
            End If
        Loop While (nLabelsQty < nMaxLabelsQty)

        ' If nothing was found, nSearchStarPos is still 0, and the empty result tells
        ' ConvertZPL2PDF to stop.
        If nSearchStarPos = 0 Then
            Return ""
        End If
        Return srcStr.Substring(nStartPos, nSearchStarPos - nStartPos)

    End Function

    ''' <summary>
    ''' Posts one batch of ZPL as UTF-8 and streams the reply into sOurFile. Returns False only on a
    ''' WebException from the response. Errors while opening or writing the request stream propagate
    ''' to the caller instead.
    ''' </summary>
    Private Function LabelsPackToPDF(ByVal srcStr As String, ByVal sOurFile As String) As Boolean

        ' Create a request using a URL that can receive a post. 
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(srcStr)
        ' The label service's address is the setting ZPL.ServiceUrl; when it is not set, a label
        ' service on this machine, port 8089.
        Dim sServiceUrl As String = "http://127.0.0.1:8089/v1/printers/"
        If Not IsNothing(m_LoadingSettings) AndAlso Not String.IsNullOrEmpty(m_LoadingSettings.GetValue("ZPL.ServiceUrl")) Then
            sServiceUrl = CStr(m_LoadingSettings.GetValue("ZPL.ServiceUrl"))
        End If
        Dim sAPIIURL As String = sServiceUrl + "8dpmm/labels/4x6/"
        If Not IsNothing(m_LoadingSettings) Then
            ' Once settings are present, all three keys are converted without checks, so a missing
            ' or non-numeric value throws here.
            Dim dpmm As Integer = CInt(m_LoadingSettings.GetValue("ZPL.dpmm"))
            Dim w = m_LoadingSettings.GetValue("ZPL.Width")
            Dim h = m_LoadingSettings.GetValue("ZPL.Height")
            ' The sizes are passed through CCommon.MM2Inch and formatted with the invariant
            ' culture, so the URL always uses "." as the decimal separator whatever the machine
            ' locale.
            sAPIIURL = sServiceUrl + _
                dpmm.ToString + "dpmm/labels/" + _
                CCommon.MM2Inch(CDec(w)).ToString(Globalization.CultureInfo.InvariantCulture) + "x" + _
                CCommon.MM2Inch(CDec(h)).ToString(Globalization.CultureInfo.InvariantCulture) + "/"
        End If
        ' ORs an additional protocol flag into the process-wide setting, which also affects every
        ' later web request in the process.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or CType(3072, SecurityProtocolType)
        Dim request As HttpWebRequest = CType(Net.WebRequest.Create(sAPIIURL), Net.HttpWebRequest)

        ' Set the Method property of the request to POST.
        request.Method = "POST"
        request.Accept = "application/pdf"
        ' Set the ContentType property of the WebRequest.
        request.ContentType = "application/x-www-form-urlencoded"
        ' Set the ContentLength property of the WebRequest.
        request.ContentLength = bytes.Length
        Dim sProxyHostName As String = Nothing
        Dim nProxyPort As Integer = 0
        If Not IsNothing(m_LoadingSettings) Then
            sProxyHostName = CType(m_LoadingSettings.GetValue("ZPL.ProxyHost"), String)
            nProxyPort = CType(m_LoadingSettings.GetValue("ZPL.ProxyPort"), Integer)
        End If
        ' A proxy is used only when a host name is configured; the port is then taken as given, 0
        ' if unset.
        If Not String.IsNullOrEmpty(sProxyHostName) Then
            Dim proxy = New WebProxy(sProxyHostName, nProxyPort)
            request.Proxy = proxy
        End If

        ' Get the request stream.
        Dim dataStream As Stream = request.GetRequestStream()
        ' Write the data to the request stream.
        dataStream.Write(bytes, 0, bytes.Length)
        ' Close the Stream object.
        dataStream.Close()

        ' Get the response.
        Try
            ' The output file is created only after a response arrives, so a failed request leaves
            ' no file behind.
            Using received As Stream = CType(request.GetResponse(), HttpWebResponse).GetResponseStream()
                Using outStream As IO.Stream = IO.File.Create(sOurFile)
                    received.CopyTo(outStream)
                    received.Close()
                    outStream.Close()
                End Using
            End Using
        Catch ex As WebException
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CZebraHelper::LabelsPackToPDF('" + sOurFile + "') throws an exception: '" + ex.Message + "'")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Reads the whole ZPL file and converts it in batches of at most 50 labels, one PDF per batch.
    ''' Each PDF gets a unique name built from the source file name. Batches whose request fails are
    ''' skipped, so the list may hold fewer files than there were batches.
    ''' </summary>
    Private Function ConvertZPL2PDF(ByVal sZPLFile As String, ByVal sOutFolder As String) As List(Of String)
        Dim pdfsList As New List(Of String)
        Dim nStartPos As Integer = 0
        ' This Date value boxed for IsNothing is never Nothing, so the elapsed time is always
        ' measured. On the first pass it is the time since Date.MinValue, which is far above 250,
        ' so there is no wait.
        Dim dtStart As Date = CDate(Nothing)
        Dim dlling As Double = 250
        Using SR = New System.IO.StreamReader(sZPLFile, System.Text.UTF8Encoding.UTF8)
            Dim srcData As String = SR.ReadToEnd
            Do
                Dim labelsPack = GetNextLabelsPack(srcData, nStartPos, 50)
                If labelsPack.Length = 0 Then
                    Exit Do
                End If
                If Not IsNothing(dtStart) Then
                    dlling = (Now.ToLocalTime - dtStart).TotalMilliseconds
                End If

                Dim pdfFile As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(sOutFolder, CFileTools.GetFileName(sZPLFile) + ".pdf"), False)
                ' Keeps at least 250 ms between the end of one request and the start of the next.
                ' Example: if the last reply finished 100 ms ago, the thread sleeps 150 ms.
                If dlling < 250 Then
                    System.Threading.Thread.Sleep(CInt(250 - dlling))
                End If
                If LabelsPackToPDF(labelsPack, pdfFile) Then
                    pdfsList.Add(pdfFile)
                End If
                dtStart = Now.ToLocalTime
                ' Advances past the batch just sent, so the next search starts right after its
                ' last "^XZ".
                nStartPos = nStartPos + labelsPack.Length

            Loop
        End Using

        Return pdfsList

    End Function

    ''' <summary>
    ''' Any exception, including a request-stream error, is logged and returned as
    ''' rc_FileLoadingFailed, and pdfsList is left as the caller passed it.
    ''' </summary>
    Private Function DownloadPDFFiles(ByVal sFile As String, ByRef pdfsList As List(Of String)) As ERetCode
        Try
            pdfsList = ConvertZPL2PDF(sFile, m_sHelperFolder)

            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGDIImageHelper::DownloadPDFFiles('" + sFile + "') throws an exception: '" + ex.Message + "'")
        End Try

        Return ERetCode.rc_FileLoadingFailed

    End Function

    ''' <summary>
    ''' Converts the source file once, then hands the PDF list to the callback chosen by the public
    ''' method. The callback's return code becomes the result.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim pdfsList As List(Of String) = Nothing
        Dim retVal As ERetCode = DownloadPDFFiles(dataExchange.sFile, pdfsList)
        If retVal <> ERetCode.rc_Ok Then
            Return retVal
        End If
        Return fpf(pdfsList, dataExchange)
    End Function


    ''' <summary>
    ''' Adds up the page counts of every intermediate PDF, then applies the caller's page range and
    ''' sheet calculation to that total.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByRef pdfsList As List(Of String), ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode

        ' Reset first so that an exception leaves 0 pages rather than a stale count.
        dataExchange.nPages = 0
        Try

            Dim nTotalPages As Integer = 0

            For Each pdfFile As String In pdfsList
                Dim gi_dex As New ITaskProc.GetInfo_DataExchange(dataExchange)
                gi_dex.sPageRange = "all"
                gi_dex.sFile = pdfFile
                Dim retVal = m_PDFHelper.CalculateTotalPagesQuantity(gi_dex, m_LoadingSettings)
                ' A PDF that the PDF helper cannot count adds nothing to the total, and the method
                ' still returns rc_Ok.
                If retVal = ERetCode.rc_Ok Then
                    nTotalPages = nTotalPages + gi_dex.nPages
                End If
            Next

            ' The range is applied to the combined total, so the pages of all batches are treated
            ' as one document.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(nTotalPages, dataExchange.sPageRange, 1)
            dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
            Return ERetCode.rc_Ok

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGDIImageHelper::CalculateTotalPagesQuantity('" + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
        End Try

        Return ERetCode.rc_UndefinedError

    End Function

    ''' <summary>
    ''' Moves each intermediate PDF to a generated destination and records it in saOutFilesList.
    ''' Only PDF save settings are accepted; any other save settings give rc_UnsupportedFileType.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef pdfsList As List(Of String), ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        Dim retVal As ERetCode = ERetCode.rc_UndefinedError

        Dim ext = CCommon.GetFileExt(dataExchange.SaveSettings)

        If IsNothing(ext) Then
            Return ERetCode.rc_UnsupportedFileType
        End If

        If dataExchange.SaveSettings.GetType Is GetType(ITaskProc.CPDFSaveSettings) Then
            For Each pdfFile As String In pdfsList

                Dim dstFilePath As String = Nothing
                Dim gpi = New CPathGeneratorInfo(ITaskProc.ExistingFileActions.CreateNewFile, dataExchange.sFile, ext, 0, CStr(dataExchange.SaveSettings.sOutFolder), 0, "")

                ' When path generation reports False, the returned path is still recorded with
                ' length 0 and no file is moved there.
                If Not CCommon.GenerateFilePath(gpi, m_sLogFilePath, dataExchange.mw, dstFilePath) Then
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(dstFilePath, 0, CDate(Nothing), dataExchange.mw.Clone, 0, CDate(Nothing)))
                Else
                    ' A PDF whose move fails is not recorded, yet the method still ends with
                    ' rc_Ok.
                    If CFileTools.MoveFile(pdfFile, dstFilePath) Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(dstFilePath, CFileTools.GetFileLength(dstFilePath), CDate(Nothing), dataExchange.mw.Clone, 0, CDate(Nothing)))
                    End If
                End If
            Next

            retVal = ERetCode.rc_Ok

        Else
            retVal = ERetCode.rc_UnsupportedFileType
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' The settings must be stored before ProcessFile, because both the URL builder and the PDF
    ''' helper read them from the field.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    ''' <summary>
    ''' Only ConvertFile advertises support, as ZPL in and PDF out. Every other procedure ID, page
    ''' counting included, reports rc_UnsupportedFeature here.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ConvertFile
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Zpl}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}

                Return ERetCode.rc_Ok

            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select

    End Function

End Class
