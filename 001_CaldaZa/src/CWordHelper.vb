' Runs a hidden Word instance through COM automation to count a document's pages, convert it to
' DOCX, PDF, XPS or plain text, or hand it to a print routine. Each public entry point stores its
' loading settings and passes its own processing callback to ProcessFile. ProcessFile checks that
' the shared Word application still answers, and creates and configures a new one if it does not.
' It then opens the document through OpenFile, first with a plain open and then, if that fails,
' with a repair-mode open, trying each supplied password in turn. Finally it runs the callback on
' the open document and closes it. The Word application lives in m_COMSrv, is reused across calls,
' and is quit and released only in Dispose.
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Text

Partial Class CWordHelper
    Implements IDisposable

    ''' <summary>
    ''' The shared Word application object. It is created lazily in ProcessFile whenever Ping fails,
    ''' is used by the open, activation and text-split code, and is quit and released in Dispose.
    ''' </summary>
    Dim m_COMSrv As Object = Nothing
    ''' <summary>
    ''' The polling loops in ActivateCOMServer and ActivateDocument divide this by 1000 and use the
    ''' result as a number of one-second retries.
    ''' </summary>
    Dim m_nTimeoutInMilliseconds As Integer = 0
    Dim m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Each public entry point replaces this before calling ProcessFile, because ProcessFile,
    ''' OpenFile and ConvertFileInternal read their "DOC.*" options from it; it stays Nothing until
    ''' the first such call.
    ''' </summary>
    Dim m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    ''' <summary>
    ''' Folder that receives the UTF-16 copies OpenFile makes of .xml inputs before Word opens them.
    ''' </summary>
    Dim m_sHelperFolder As String = Nothing
    ''' <summary>
    ''' Only passed on to CCommon.GetPaperSheetsQuantity when the paper sheet count is worked out.
    ''' </summary>
    Dim m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' Only stores configuration; no Word instance is started here, since ProcessFile creates one
    ''' on first use.
    ''' </summary>
    Sub New(ByVal sHelperFolder As String, ByVal sLogFilePath As String, ByVal gs As ITaskProc.CGlobalSettings, ByVal pa As CPrintersAbilities)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
        m_sLogFilePath = sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' Quit and release sit in separate Try blocks, so a Word instance that fails to quit is still
    ''' released. A helper that never processed a file has no server and does nothing here.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(m_COMSrv) Then
            Try
                m_COMSrv.Quit(0)
            Catch ex As Exception
            End Try
            Try
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Const m_sCOMServerID As String = "Word.Application"

    ''' <summary>
    ''' Reading the Visible property serves as a liveness probe: any COM failure, such as the Word
    ''' process having exited, turns into False instead of propagating.
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then
            Return False
        Else
            Try
                Dim bRes As Object = appServer.Visible
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If
    End Function

    ''' <summary>
    ''' Takes the digits before the first comma or dot of Word's Version string, e.g. "16.0" gives
    ''' dot index 2, then "16", then 16. A missing server gives -1, which fails every later "&gt;=
    ''' 12" and "&gt;= 15" check.
    ''' </summary>
    Public Function GetAppVersionInternal(ByVal appServer As Object) As Integer
        If IsNothing(appServer) Then
            Return -1
        Else
            Dim nDotIndex As Object = appServer.Version.IndexOfAny({","c, "."c})
            Dim ver_str As Object = appServer.Version.Substring(0, nDotIndex)
            Dim ver As Integer = Convert.ToInt32(ver_str)
            Return ver
        End If
    End Function

    ''' <summary>
    ''' Shared signature of OpenEncriptedFile and OpenRepairEncriptedFile, so OpenFile can do the
    ''' extension-specific preparation and post-open setup once and let ProcessFile choose the
    ''' opening strategy.
    ''' </summary>
    Delegate Function OpenFileFunc(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef wordDoc As Object, ByVal nEncoding As Integer, ByVal bReadOnly As Boolean) As ERetCode

    ''' <summary>
    ''' Builds the per-version Word options key under the current user, e.g. version 15 gives
    ''' "Software\Microsoft\Office\15.0\Word\Options", and sets the DWORD there to 1. If the key is
    ''' absent nothing is written, and any registry error is swallowed.
    ''' </summary>
    Private Sub RemovePdfImportWarning(ByVal nVersion As Integer)
        Dim sOfficeVerion As String = nVersion.ToString() + ".0"
        Try
            Using regWdOpts As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(String.Format("Software\Microsoft\Office\{0}\Word\Options", sOfficeVerion), True)
                If Not IsNothing(regWdOpts) Then
                    regWdOpts.SetValue("DisableConvertPdfWarning", 1, Microsoft.Win32.RegistryValueKind.DWord)
                    regWdOpts.Close()
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: the object is created, ActivateCOMServer waits until it answers, and only
    ''' then are properties set. Each later group sits in its own Try, so one failing group does not
    ''' skip the rest, and the function reports rc_Ok once the server answers, whatever those
    ''' settings did.
    ''' </summary>
    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As ERetCode
        appServer = Nothing
        Dim ver As Integer = 0
        Dim options As Object = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return ERetCode.rc_COMServerCreationFailed
        End Try
        Dim nRes As ERetCode = ActivateCOMServer(appServer)
        If nRes <> ERetCode.rc_Ok Then
            Return nRes
        End If
        ' If reading the version throws, ver stays 0, the visibility and alert settings in this
        ' same block are skipped, and so are all the version-gated steps below.
        Try
            ver = GetAppVersionInternal(appServer)
            appServer.Visible = False
            appServer.DisplayAlerts = 0
            appServer.FeatureInstall = 0
        Catch ex As Exception
        End Try
        Try
            options = appServer.Options
            If Not IsNothing(options) Then
                options.WarnBeforeSavingPrintingSendingMarkup = False
                options.BackgroundSave = True
                options.SavePropertiesPrompt = False
                options.PromptUpdateStyle = False
                options.ConfirmConversions = False
            End If
        Catch ex As Exception
        End Try
        Try
            ' These options are only set for version 12 and above; older versions skip the block,
            ' so accessing those properties does not throw there.
            If (Not IsNothing(options)) And (ver >= 12) Then
                options.DoNotPromptForConvert = True
                options.UpdateFieldsAtPrint = False
                options.UpdateLinksAtPrint = False
                appServer.DisplayDocumentInformationPanel = False
            End If
        Catch ex As Exception
        End Try
        ' Unloads add-ins, sets automation security and disables auto macros, so opened documents
        ' run no macros or add-in code during processing.
        Try
            appServer.AddIns.Unload(False)
            appServer.AutomationSecurity = 3
            appServer.WordBasic.DisableAutoMacros(True)
        Catch ex As Exception
        End Try
        Try
            If ver >= 15 Then RemovePdfImportWarning(ver)
        Catch ex As Exception
        End Try

        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' The header is added in separate, individually logged steps, so a failure in one step still
    ''' lets the later ones run. The header is only added when the text is non-empty.
    ''' </summary>
    Private Sub AddMessageHeader(ByVal wordDoc As Object, ByVal sMessageHeader As String)
        If Not String.IsNullOrEmpty(sMessageHeader) Then
            Try
                wordDoc.Application.ActiveWindow.View.ReadingLayout = False
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::AddMessageHeader() throws an exception: '" & ex.Message & "'")
            End Try
            Try
                ' Splits the table repeatedly while the selection is inside one, so that the text
                ' inserted at position 0 below does not end up inside a table cell.
                While wordDoc.Application.Selection.Tables.Count > 0
                    wordDoc.Application.Selection.SplitTable()
                End While
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::AddMessageHeader() throws an exception: '" & ex.Message & "'")
            End Try
            Try
                ' A line break is inserted at the start first. The header text, inserted at
                ' position 0 next, then lands in front of it and forms its own paragraph ahead of
                ' the original content.
                With wordDoc.Range(Start:=0, [End]:=0)
                    .Font.Size = 10
                    .Text = vbCrLf
                End With
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::AddMessageHeader() throws an exception: '" & ex.Message & "'")
            End Try
            Try
                With wordDoc.Range(Start:=0, [End]:=0)
                    .Font.Size = 10
                    .Text = sMessageHeader
                    .Select()
                End With
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::AddMessageHeader() throws an exception: '" & ex.Message & "'")
            End Try
            Try
                ' Draws a border on the selected header text using Word's default border style,
                ' width and colour; -3 is the border index the code passes to Borders.
                With wordDoc.Application.Selection.Borders(-3)
                    .LineStyle = wordDoc.Application.Options.DefaultBorderLineStyle
                    .LineWidth = wordDoc.Application.Options.DefaultBorderLineWidth
                    .Color = wordDoc.Application.Options.DefaultBorderColor
                End With
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::AddMessageHeader() throws an exception: '" & ex.Message & "'")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reports activation as True or False instead of throwing, so ActivateDocument can retry; the
    ''' outcome is also written to the console.
    ''' </summary>
    Private Function TryActivateDOC(ByVal wordDoc As Object) As Boolean
        Try
            wordDoc.Activate()
        Catch ex As Exception
            Console.WriteLine("TryActivateDOC() failed. Exception message: " & ex.Message)
            Return False
        End Try
        Console.WriteLine("TryActivateDOC() succeed")
        Return True
    End Function

    ''' <summary>
    ''' Polls once a second until the server answers. The limit is the timeout in whole seconds,
    ''' converted with rounding, e.g. 30000 ms gives 30, so the timeout is reported after the 31st
    ''' failed ping, about 30 s in. A timeout of 0 fails on the first unanswered ping.
    ''' </summary>
    Private Function ActivateCOMServer(ByVal appServer As Object) As ERetCode
        Dim nLoopCounter As Integer = 0
        Dim nLoopTimeOut As Integer = m_nTimeoutInMilliseconds / 1000
        If IsNothing(appServer) Then
            Return ERetCode.rc_Ok
        End If
        Do While Not Ping(m_COMSrv)
            nLoopCounter += 1
            If nLoopCounter > nLoopTimeOut Then
                Return ERetCode.rc_PluginTimeout
            End If
            System.Threading.Thread.Sleep(1000)
        Loop
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Retries Activate once a second with the same limit as ActivateCOMServer. Between attempts it
    ''' checks that Word is still alive, so a crashed server is reported as rc_COMServerLost at once
    ''' instead of waiting out the timeout.
    ''' </summary>
    Private Shadows Function ActivateDocument(ByVal wordDoc As Object) As ERetCode
        Dim nLoopCounter As Integer = 0
        Dim nLoopTimeOut As Integer = m_nTimeoutInMilliseconds / 1000
        Do While Not TryActivateDOC(wordDoc)
            nLoopCounter += 1
            If nLoopCounter > nLoopTimeOut Then
                Return ERetCode.rc_PluginTimeout
            End If
            If Not Ping(m_COMSrv) Then
                Return ERetCode.rc_COMServerLost
            End If
            System.Threading.Thread.Sleep(1000)
        Loop
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Turns the COM error code carried by Word's exception into a result code. Two specific codes
    ''' map to rc_IncorrectPassword, which is what makes the password loops move on to the next
    ''' candidate; every unlisted code becomes rc_FileLoadingFailed.
    ''' </summary>
    Private Function WordException2ERetCode(ByVal ex As Exception) As ERetCode
        Select Case CType(ex, Runtime.InteropServices.ExternalException).ErrorCode
            Case &H800A141F
                Return ERetCode.rc_BadDocumentFile
            Case &H800A1520, &H800A17C8
                Return ERetCode.rc_IncorrectPassword
        End Select
        Return ERetCode.rc_FileLoadingFailed
    End Function


    ''' <summary>
    ''' Arguments go positionally to Word's Documents.Open: file name, read-only flag and document
    ''' password in their slots, and the optional encoding in the encoding slot. A -1 encoding uses
    ''' the shorter call, so Word detects the encoding itself.
    ''' </summary>
    Private Function OpenEncriptedFileHelper(ByVal sFile As String, ByVal sPassword As String, ByRef wordDoc As Object, ByVal nEncoding As Integer, ByVal bReadOnly As Boolean) As ERetCode
        Try
            If -1 <> nEncoding Then
                wordDoc = m_COMSrv.Documents.Open(sFile, , bReadOnly,,
                                                  sPassword,,,,,,
                                                  nEncoding)
            Else
                wordDoc = m_COMSrv.Documents.Open(sFile, , bReadOnly,,
                                                  sPassword)

            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::OpenEncriptedFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return WordException2ERetCode(ex)
        End Try
        ' A call that did not throw but returned an unusable object still counts as
        ' rc_FileLoadingFailed, which lets ProcessFile fall back to the repair open.
        If CCOMHelper.ValidateObject(wordDoc) Then
            Return ERetCode.rc_Ok
        End If
        Return ERetCode.rc_FileLoadingFailed
    End Function

    ''' <summary>
    ''' Uses Documents.OpenNoRepairDialog with the same positional layout as the plain open. The
    ''' trailing arguments request an invisible window, repair of the file and no encoding dialog,
    ''' so damaged or oddly encoded files do not stop on a prompt.
    ''' </summary>
    Private Function OpenRepairEncriptedFileHelper(ByVal sFile As String, ByVal sPassword As String, ByRef wordDoc As Object, ByVal nEncoding As Integer, ByVal bReadOnly As Boolean) As ERetCode
        Try
            If -1 <> nEncoding Then
                wordDoc = m_COMSrv.Documents.OpenNoRepairDialog(sFile, False, bReadOnly, False,
                                                                sPassword, , , , , ,
                                                                nEncoding, False, True, , True, )
            Else
                wordDoc = m_COMSrv.Documents.OpenNoRepairDialog(sFile, False, bReadOnly, False,
                                                                sPassword, , , , , , ,
                                                                False, True, , True, )

            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::OpenRepairEncriptedFileHelper('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return WordException2ERetCode(ex)
        End Try
        If CCOMHelper.ValidateObject(wordDoc) Then
            Return ERetCode.rc_Ok
        End If
        Return ERetCode.rc_FileLoadingFailed
    End Function

    Private Function OpenRepairEncriptedFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef wordDoc As Object, ByVal nEncoding As Integer, ByVal bReadOnly As Boolean) As ERetCode
        ' With no passwords, a single attempt is made with a one-space password. Here, unlike
        ' OpenEncriptedFile, empty entries in the set are passed through unchanged.
        If IsNothing(saPassword) OrElse Not saPassword.Any() Then Return OpenRepairEncriptedFileHelper(sFile, " ", wordDoc, nEncoding, bReadOnly)
        Dim nRes As ERetCode = ERetCode.rc_UndefinedError
        For Each sPasw As String In saPassword
            nRes = OpenRepairEncriptedFileHelper(sFile, sPasw, wordDoc, nEncoding, bReadOnly)
            ' Only a wrong-password result moves on to the next candidate; success or any other
            ' failure ends the loop at once. If every candidate is rejected, the last
            ' rc_IncorrectPassword is returned. HashSet enumeration order is not defined, so the
            ' order of attempts is not fixed.
            If CType(ERetCode.rc_IncorrectPassword, ERetCode) <> nRes Then
                Return nRes
            End If
        Next
        Return nRes
    End Function

    Private Function OpenEncriptedFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef wordDoc As Object, ByVal nEncoding As Integer, ByVal bReadOnly As Boolean) As ERetCode
        ' Same password loop as the repair variant: no passwords means one attempt with a single
        ' space, and only rc_IncorrectPassword continues to the next candidate.
        If IsNothing(saPassword) OrElse Not saPassword.Any Then Return OpenEncriptedFileHelper(sFile, " ", wordDoc, nEncoding, bReadOnly)
        Dim nRes As ERetCode = ERetCode.rc_UndefinedError
        For Each sPasw As String In saPassword
            ' Null or empty entries are sent as a single space, matching the no-password case.
            sPasw = If(String.IsNullOrEmpty(sPasw), " ", sPasw)
            nRes = OpenEncriptedFileHelper(sFile, sPasw, wordDoc, nEncoding, bReadOnly)
            If CType(ERetCode.rc_IncorrectPassword, ERetCode) <> nRes Then Return nRes
        Next
        Return nRes
    End Function

    ''' <summary>
    ''' Prepares the input by extension, opens it through the given strategy, activates it, then
    ''' applies view settings and the "DOC.*" loading options. wordDoc is cleared first, so on
    ''' failure the caller never gets a stale document.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef wordDoc As Object, ByVal bReadOnly As Boolean, ByVal openFileFuncAddress As OpenFileFunc) As ERetCode
        wordDoc = Nothing
        Dim sRealFile As String = sFile
        Dim nEncoding As Integer = -1
        Dim sOutFile As String = Nothing
        Dim sFileExt = CFileTools.GetFileExt(sFile).ToLower()
        Select Case sFileExt
            Case ".mht", ".mhtml"
                ' MHT files get their encoding detected ahead of time and passed to Word; every
                ' other type keeps -1, meaning Word detects it.
                nEncoding = CMHTHelper.GetFileEncoding(sFile)
            Case ".xml"
                ' XML is first converted to a UTF-16 copy in the helper folder under a unique
                ' name, and Word opens that copy; if the conversion fails, nothing is opened.
                sOutFile = CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileNameExt(sFile))
                sRealFile = CFileTools.CreateUnicueFileName(sOutFile, False)
                Dim sError As String = ""
                If Not Utils.XmlHelpers.ConvertToUtf16(sFile, sRealFile, sError) Then
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "Utils.XmlHelpers.ConvertToUtf16() failed: " & sError)
                    Return ERetCode.rc_FileLoadingFailed
                End If
        End Select
        Dim nRes As ERetCode = openFileFuncAddress(sRealFile, saPassword, wordDoc, nEncoding, bReadOnly)
        If nRes <> ERetCode.rc_Ok Then
            Return nRes
        End If
        ' A lost server returns at once. A timeout first closes and releases the open document, so
        ' it does not stay loaded in the shared Word instance.
        nRes = ActivateDocument(wordDoc)
        If nRes = ERetCode.rc_COMServerLost Then
            Return nRes
        ElseIf nRes = ERetCode.rc_PluginTimeout Then
            Try
                wordDoc.Saved = True
                wordDoc.Close(False)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(wordDoc)
            Catch ex1 As Exception
            End Try
            Return nRes
        End If
        ' Hiding proofing marks and setting Saved before any changes keeps the later edits from
        ' making Word treat the document as modified when it is closed.
        Try
            wordDoc.ShowGrammaticalErrors = False
            wordDoc.ShowSpellingErrors = False
            wordDoc.Saved = True
        Catch ex0 As Exception
        End Try
        Try
            wordDoc.ActiveWindow.Visible = False
        Catch ex0 As Exception
        End Try
        ' All loading options share one Try. A failure is logged only as a warning and the open
        ' still returns rc_Ok, though the options after the failing one are not applied.
        Try
            If CType(m_LoadingSettings.GetValue("DOC.UpdateFields"), Boolean) Then
                wordDoc.Fields.Update()
            End If
            If CType(m_LoadingSettings.GetValue("DOC.SkipComments"), Boolean) Then
                For Each comment In wordDoc.Comments
                    comment.Delete()
                Next
            End If
            ' Any mode other than AsIs is written straight into Word's MarkupMode, so the setting
            ' must hold a value Word accepts there.
            Dim nMarkupMode As Object = m_LoadingSettings.GetValue("DOC.MarkupMode")
            If ITaskProc.EDOCMarkupMode.AsIs <> nMarkupMode Then
                wordDoc.ActiveWindow.View.MarkupMode = nMarkupMode
            End If
            ' Hiding revisions shows the final view with markup off; otherwise revisions and
            ' comments are explicitly shown.
            If CType(m_LoadingSettings.GetValue("DOC.HideRevisions"), Boolean) Then
                With wordDoc.ActiveWindow.View
                    .RevisionsView = ITaskProc.EDOCRevisionsView.wdRevisionsViewFinal
                    .ShowRevisionsAndComments = False
                End With
            Else
                wordDoc.ActiveWindow.View.ShowRevisionsAndComments = True
            End If
        Catch ex2 As Exception
            CLogging.WarningMsgToLog(m_sLogFilePath, "CWordHelper::OpenFile('" & sFile & "') throws an exception: '" & ex2.Message & "'")
        End Try
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Setting Saved and closing with False keeps Word from prompting to save. Releasing the COM
    ''' object and forcing a collection with finalizers drops the runtime's hold on the document,
    ''' and the ByRef reset clears the caller's variable. Nothing happens when the object does not
    ''' validate.
    ''' </summary>
    Private Sub CloseDoc(ByRef wordDoc As Object)
        If CCOMHelper.ValidateObject(wordDoc) Then
            Try
                wordDoc.Saved = True
                wordDoc.Close(False)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(wordDoc)
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                wordDoc = Nothing
            Catch ex1 As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Repaginates first, so the count reflects the current layout, then reads the page statistic
    ''' from Word. A null document or any exception gives 0, which makes the Split loops in
    ''' ConvertFileInternal write no files.
    ''' </summary>
    Private Function GetPagesCount(ByVal wordDoc As Object) As Integer
        If IsNothing(wordDoc) Then Return 0
        Try
            wordDoc.Repaginate()
            ' Repaginating can take focus away from the document, so it is reactivated; a failure
            ' here is only logged and the statistic is still read.
            If ERetCode.rc_Ok <> ActivateDocument(wordDoc) Then
                CLogging.WarningMsgToLog(m_sLogFilePath, "GetPagesCount(): ActivateDocument failed")
            End If
            Return wordDoc.ComputeStatistics(2)
        Catch ex1 As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::GetPagesCount() throws an exception: '" & ex1.Message & "'")
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Passed to ProcessFile as the processing callback. It stores both the page count, narrowed to
    ''' the requested page range by CCommon, and the derived paper sheet count in the exchange
    ''' object, and always reports rc_Ok.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByRef wordDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(GetPagesCount(wordDoc), dataExchange.sPageRange, 1)
        dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode,
                                                                   dataExchange.sPrinterName, m_PrintersAbilities)
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' Values are in points and are clamped to the range 7.2 to 1584, e.g. 2000 becomes 1584 and 5
    ''' becomes 7.2. A value of 0 or less leaves that dimension unchanged. Returns False only if
    ''' Word throws.
    ''' </summary>
    Private Function ChangeCanwasSize(ByVal wordDoc As Object, ByVal w As Single, ByVal h As Single) As Boolean
        Try
            If (w > 0) Then
                w = Math.Min(w, 1584)
                w = Math.Max(w, 7.2)
                ' Margins are reduced before the page size changes, so the page is never narrower
                ' than its margins. E.g. w = 100 with left and right margins of 72 each (144 in
                ' total) sets each margin to 50 before the width is applied.
                If (w < wordDoc.PageSetup.LeftMargin + wordDoc.PageSetup.RightMargin) Then
                    wordDoc.PageSetup.LeftMargin = w / 2
                    wordDoc.PageSetup.RightMargin = w / 2
                End If
                wordDoc.PageSetup.PageWidth = w
            End If
            If (h > 0) Then
                h = Math.Min(h, 1584)
                h = Math.Max(h, 7.2)
                If (h < wordDoc.PageSetup.TopMargin + wordDoc.PageSetup.BottomMargin) Then
                    wordDoc.PageSetup.TopMargin = h / 2
                    wordDoc.PageSetup.BottomMargin = h / 2
                End If
                wordDoc.PageSetup.PageHeight = h
            End If
            Return True
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::ChangeCanwasSize() throws an exception: '" & ex.Message & "'")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Dispatches on the runtime type of SaveSettings. When CCommon.GenerateFilePath returns False,
    ''' the output path is still recorded with length 0 and nothing is written. Any exception from
    ''' Word or the file system becomes rc_FileConvertingFailed.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef wordDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CWordHelper::ConvertFileInternal() entry point")
        ' No extension for the save settings means the target type is unsupported, and that check
        ' happens before the header is inserted.
        Dim sExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sExt) Then Return ERetCode.rc_UnsupportedFileType
        ' The header goes into the open document before any save or export, so every output format
        ' includes it.
        AddMessageHeader(wordDoc, dataExchange._sMessageHeader)
        Try
            Select Case dataExchange.SaveSettings.GetType()
                Case GetType(ITaskProc.CDOCXSaveSettings)
                    Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile,
                                                      dataExchange.sFile, sExt, 0,
                                                      dataExchange.SaveSettings.sOutFolder, 0, "")
                    Dim sOutFile As String = Nothing
                    If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile) Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        Return ERetCode.rc_Ok
                    Else
                        CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)
                        wordDoc.SaveAs(sOutFile, 16)
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile),
                                                                                Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        Return ERetCode.rc_Ok
                    End If
                ' PDF and XPS share one path: the defaults describe XPS and are switched to PDF
                ' further down. The bMinSize flag trades bookmarks, properties and structure tags
                ' for a smaller file.
                Case GetType(ITaskProc.CPDFSaveSettings), GetType(ITaskProc.CXPSSaveSettings)
                    Dim bPDF_A As Boolean = False
                    Dim nExportFormat As Integer = 18 'XPS
                    Dim nOptimizeFor As Integer = 0 'Standard(Optimized for Printing)
                    Dim nCreateBookmarksFrom As Integer = 2 'Word bookmarks
                    Dim bIncludeDocumentProperties As Boolean = True
                    Dim bIncludeStructureTagstoTextFlow As Boolean = True
                    ' HideRevisions selects 0 instead of 7 for the export argument that sits in
                    ' the markup position, so the exported output follows the same revision choice
                    ' as the loaded view.
                    Dim nMarkupMode As Integer = If(CType(m_LoadingSettings.GetValue("DOC.HideRevisions"), Boolean), 0, 7)
                    ' Page creation sizes are scaled by 72 points per inch, e.g. 8.5 gives 612
                    ' points. A size of 0 stays 0, and ChangeCanwasSize then leaves that dimension
                    ' alone.
                    Dim w = 72.0 * dataExchange.SaveSettings.pageCreationWidth
                    Dim h = 72.0 * dataExchange.SaveSettings.pageCreationHeight
                    ChangeCanwasSize(wordDoc, w, h)
                    If CType(dataExchange.SaveSettings.bMinSize, Boolean) Then
                        nOptimizeFor = 1 'Minimum size (minimized for online viewing)
                        nCreateBookmarksFrom = 0
                        bIncludeDocumentProperties = False
                        bIncludeStructureTagstoTextFlow = False
                    End If
                    ' Only the PDF settings switch the export to PDF and derive the PDF/A flag;
                    ' XPS keeps the defaults chosen above.
                    If dataExchange.SaveSettings.GetType() = GetType(ITaskProc.CPDFSaveSettings) Then
                        nExportFormat = 17 'PDF
                        bPDF_A = (ITaskProc.PDFType.pdfa = dataExchange.SaveSettings.nPDFType)
                    End If
                    ' Only AsIs and Split are handled here; any other multipage mode falls through
                    ' to rc_UnsupportedFeature.
                    Select Case dataExchange.SaveSettings.nMultipageMode
                        Case ITaskProc.EMultipageMode.AsIs
                            Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile,
                                                              dataExchange.sFile, sExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                            Dim sOutFile As String = Nothing
                            If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile) Then
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                Return ERetCode.rc_Ok
                            Else
                                CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)
                                wordDoc.ExportAsFixedFormat(sOutFile, nExportFormat, False,
                                    nOptimizeFor, 0, , , nMarkupMode, True,
                                    True, nCreateBookmarksFrom,
                                    bIncludeDocumentProperties,
                                    bIncludeStructureTagstoTextFlow,
                                    bPDF_A)
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile),
                                                                                        Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                Return ERetCode.rc_Ok
                            End If
                        Case ITaskProc.EMultipageMode.Split
                            Dim pagesCount As Integer = GetPagesCount(wordDoc)
                            ' One output file per page, numbered 1 to pagesCount, with the page
                            ' number and total given to the path generator for naming.
                            For nPage As Integer = 1 To pagesCount
                                Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile,
                                                                      dataExchange.sFile, sExt, nPage,
                                                                      dataExchange.SaveSettings.sOutFolder, pagesCount, "")
                                Dim sOutFile As String = Nothing
                                ' In this PDF/XPS split, a path refusal ends the whole loop after
                                ' recording that page, unlike the text split below, which moves on
                                ' to the next page.
                                If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile) Then
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                    Return ERetCode.rc_Ok
                                Else
                                    CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)
                                    ' The range code 3, with nPage passed as both from and to,
                                    ' exports exactly one page into each file.
                                    wordDoc.ExportAsFixedFormat(sOutFile, nExportFormat, False,
                                        nOptimizeFor, 3, nPage, nPage,
                                        nMarkupMode, True, True,
                                        nCreateBookmarksFrom,
                                        bIncludeDocumentProperties,
                                        bIncludeStructureTagstoTextFlow,
                                        bPDF_A)
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile),
                                                                                            Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                End If
                            Next
                            Return ERetCode.rc_Ok

                    End Select
                    Return ERetCode.rc_UnsupportedFeature
                ' Text output writes the document's Content.Text as UTF-8. Split mode cuts the
                ' text at page boundaries found through the shared Word selection.
                Case GetType(ITaskProc.CTEXTSaveSettings)
                    Select Case dataExchange.SaveSettings.nMultipageMode
                        Case ITaskProc.EMultipageMode.AsIs
                            Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile,
                                                              dataExchange.sFile, sExt, 0,
                                                              dataExchange.SaveSettings.sOutFolder, 0, "")
                            Dim sOutFile As String = Nothing
                            If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile) Then
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                Return ERetCode.rc_Ok
                            Else
                                CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)
                                Using tw As New StreamWriter(sOutFile, False, System.Text.Encoding.UTF8)
                                    tw.Write(wordDoc.Content.Text)
                                End Using
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile),
                                                                                        Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                Return ERetCode.rc_Ok
                            End If
                        Case ITaskProc.EMultipageMode.Split
                            Dim pagesCount As Integer = GetPagesCount(wordDoc)
                            For nPage As Integer = 1 To pagesCount
                                Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile,
                                                                      dataExchange.sFile, sExt, nPage,
                                                                      dataExchange.SaveSettings.sOutFolder,
                                                                      pagesCount, "")
                                Dim sOutFile As String = Nothing
                                If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile) Then
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                Else
                                    CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)
                                    ' Moving the selection to page nPage gives the start position;
                                    ' moving it to page nPage + 1 and taking the end gives the end
                                    ' position, and the text between them is written.
                                    Dim p As Object = m_COMSrv.Selection.GoTo(1, 1, nPage).Start
                                    Dim p1 As Object = m_COMSrv.Selection.GoTo(1, 1, nPage + 1).End
                                    Using tw As New StreamWriter(sOutFile, False, System.Text.Encoding.UTF8)
                                        ' When both positions are equal, the range is built from
                                        ' the start position alone instead of an empty
                                        ' start-to-end range.
                                        If Convert.ToInt32(p.ToString()) <> Convert.ToInt32(p1.ToString()) Then
                                            tw.Write(wordDoc.Range(p, p1).Text)
                                        Else
                                            tw.Write(wordDoc.Range(p).Text)
                                        End If
                                    End Using
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile),
                                                                                            Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                End If
                            Next
                            Return ERetCode.rc_Ok

                    End Select
                    Return ERetCode.rc_UnsupportedFeature
            End Select

            ' Reached when the settings type matches none of the DOCX, PDF/XPS or text cases.
            Return ERetCode.rc_UnsupportedFileType
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileConvertingFailed
        End Try
    End Function

    ''' <summary>
    ''' Shared pipeline for all entry points. bCanTryAnotherHelper is set only when Word cannot be
    ''' started or the file cannot be opened; a failure inside the callback is returned without it.
    ''' </summary>
    Private Shadows Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        If Not Ping(m_COMSrv) Then
            Dim nRes As ERetCode = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If nRes <> ERetCode.rc_Ok Then
                dataExchange.bCanTryAnotherHelper = True
                Return nRes
            End If
        End If
        ' The document is opened read-only only when no loading option would change it: fields not
        ' updated, markup AsIs, comments kept and revisions not hidden.
        Dim bOpenAsReadOnly = Not m_LoadingSettings.GetValue("DOC.UpdateFields") And ITaskProc.EDOCMarkupMode.AsIs = m_LoadingSettings.GetValue("DOC.MarkupMode") And Not m_LoadingSettings.GetValue("DOC.SkipComments") And Not m_LoadingSettings.GetValue("DOC.HideRevisions")
        Dim wordDoc As Object = Nothing
        Dim ret As ERetCode = OpenFile(dataExchange.sFile, dataExchange.saPassword, wordDoc, bOpenAsReadOnly, AddressOf Me.OpenEncriptedFile)
        ' A bad-document or generic load failure from the plain open triggers a second attempt in
        ' repair mode. Any other failure, such as a wrong password, a timeout or a lost server,
        ' returns at once.
        Select Case ret
            Case ERetCode.rc_BadDocumentFile, ERetCode.rc_FileLoadingFailed
                ret = OpenFile(dataExchange.sFile, dataExchange.saPassword, wordDoc, bOpenAsReadOnly, AddressOf Me.OpenRepairEncriptedFile)
                If ret <> ERetCode.rc_Ok Then
                    dataExchange.bCanTryAnotherHelper = True
                    Return ret
                End If
            Case Is <> ERetCode.rc_Ok
                dataExchange.bCanTryAnotherHelper = True
                Return ret
        End Select
        ' The callback gets the open document, and the document is closed afterwards whatever the
        ' callback returned.
        ret = fpf(wordDoc, dataExchange)
        CloseDoc(wordDoc)
        Return ret
    End Function

    ''' <summary>
    ''' Page counting is the only entry point that does not shadow an inherited member; like the
    ''' others, it sets the loading settings before ProcessFile reads them.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf Me.CalculateTotalPagesQuantity)
    End Function

    Public Shadows Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf Me.ConvertFileInternal)
    End Function

    Public Shadows Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf Me.PrintFileInternal)
    End Function

    ''' <summary>
    ''' Reports which procedures, input types and output types this helper supports. Procedures
    ''' outside the listed convert and print IDs get rc_UnsupportedFeature.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintSelectSrcTray, ITaskProc.EProcID.PrintSelectSrcTrayByPaperSize, ITaskProc.EProcID.PrintPaperSizeID
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID)({ITaskProc.EAppID.Word})
                ' When installed applications are checked, the supported lists depend on the Word
                ' version found. Otherwise the full lists are reported without checking.
                If dataExchange.checkInstalledApps Then
                    ' The application ID 100 and the status value 2 are the values this code
                    ' requires before reporting Word as usable.
                    Dim appinfoItem = appInfo.GetAppInfo(CType(100, Utils.AppId))
                    If IsNothing(appinfoItem) OrElse (appinfoItem.status <> CType(2, Utils.AppStatus)) Then
                        Return ERetCode.rc_ApplicationIsNotInstalled
                    Else
                        dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)({ITaskProc.EFileType.Doc, ITaskProc.EFileType.Rtf, ITaskProc.EFileType.Text, ITaskProc.EFileType.Wpd, ITaskProc.EFileType.Mht, ITaskProc.EFileType.Xml, ITaskProc.EFileType.Odt, ITaskProc.EFileType.Html})
                        dataExchange.dstFilesList = New List(Of ITaskProc.EFileType)({ITaskProc.EFileType.Text})
                        ' System.Version treats undefined build and revision parts as lower, so a
                        ' reported 12.0 with a build number already compares greater than New
                        ' Version(12, 0).
                        If New Version(12, 0) <= appinfoItem.version Then
                            dataExchange.srcFilesList.Add(ITaskProc.EFileType.DocX)
                            dataExchange.dstFilesList.Add(ITaskProc.EFileType.DocX)
                        End If
                        ' PDF and XPS output need a version above 12.0, or exactly 12.0 with
                        ' service pack 2 or later; e.g. 12.0 with SP1 gets DocX but not PDF, while
                        ' 14.0 gets both.
                        If (New Version(12, 0) < appinfoItem.version) Or ((New Version(12, 0) = appinfoItem.version) AndAlso (appinfoItem.servicePack >= 2)) Then
                            dataExchange.dstFilesList.Add(ITaskProc.EFileType.Pdf)
                            dataExchange.dstFilesList.Add(ITaskProc.EFileType.Xps)
                        End If
                        If New Version(15, 0) <= appinfoItem.version Then
                        End If
                    End If
                Else
                    dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)({ITaskProc.EFileType.Doc, ITaskProc.EFileType.Rtf, ITaskProc.EFileType.Text, ITaskProc.EFileType.Wpd, ITaskProc.EFileType.Mht, ITaskProc.EFileType.Xml, ITaskProc.EFileType.Odt, ITaskProc.EFileType.Html, ITaskProc.EFileType.DocX})
                    dataExchange.dstFilesList = New List(Of ITaskProc.EFileType)({ITaskProc.EFileType.Text, ITaskProc.EFileType.DocX, ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps})
                End If
                Return ERetCode.rc_Ok
            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
    End Function

End Class
