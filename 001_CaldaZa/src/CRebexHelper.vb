' Opens mail message files with the Rebex mail library to list attachments, extract them to disk,
' convert the message to another format, or read its delivery-time header as metadata. The four
' processing entry points each store the loading settings in a shared field and hand a
' per-operation function to ProcessFile, which loads the message, runs that function and then
' drops the message. PDF, XPS and DOCX output goes through a stripped MHT copy in the helper
' folder that the Word helper converts, with the header block built separately. MSG output is
' saved directly by Rebex. FillHelperInfo reports the offered source and target types, optionally
' gated on the installed Word version.
Imports ITaskProc
Imports Utils

Friend Class CRebexHelper
	Implements IDisposable

#Region "Class data definitions"
	''' <summary>
	''' Target of every log call in this class.
	''' </summary>
	Private m_sLogFilePath As String = Nothing
	''' <summary>
	''' Folder where ExportMessage writes the intermediate MHT file.
	''' </summary>
	Private m_sHelperFolder As String = Nothing
	Private m_WordHelper As CWordHelper = Nothing
	''' <summary>
	''' Overwritten by each public entry point before ProcessFile runs, and keeps the value from the
	''' last call. ExportMessage reads the mail page size from it and passes it on to the Word
	''' helper.
	''' </summary>
	Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing

#End Region

#Region "Construction/Disposal"
	Public Sub New(ByVal sHelperFolder As String, ByVal wordHelper As CWordHelper, ByVal sLogFilePath As String)
		m_sLogFilePath = sLogFilePath
		m_sHelperFolder = sHelperFolder
		m_WordHelper = wordHelper
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
	End Sub
#End Region

#Region "Doc working"
	''' <summary>
	''' Clears the caller's reference through ByRef, then forces a collection and waits for
	''' finalizers so the loaded message is released before ProcessFile returns. Any exception here
	''' is swallowed.
	''' </summary>
	Private Sub CloseDoc(ByRef rebexMailDoc As Rebex.Mail.MailMessage)
		Try
			rebexMailDoc = Nothing
			GC.Collect()
			GC.WaitForPendingFinalizers()
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' A load failure returns rc_FileLoadingFailed, which ProcessFile treats as the case where
	''' another helper may try the file.
	''' </summary>
	Private Function OpenFile(ByVal sFile As String, ByRef rebexMailDoc As Rebex.Mail.MailMessage) As ERetCode
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CRebexHelper::OpenFile() entry point")
		Try
			rebexMailDoc = New Rebex.Mail.MailMessage()
			rebexMailDoc.Load(sFile)
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
			Return ERetCode.rc_FileLoadingFailed
		End Try

		Return ERetCode.rc_Ok
	End Function

	''' <summary>
	''' The list is cleared first, so repeated calls do not accumulate entries. Each attachment
	''' contributes its display name and content length, Date.MinValue for both dates, and its own
	''' clone of mw. An exception part-way leaves the entries added so far in the list.
	''' </summary>
	Private Function GetEmbeddedFilesList(ByRef rebexMailDoc As Rebex.Mail.MailMessage, ByRef dataExchange As GetInfo_DataExchange) As ERetCode
		Dim retVal As ERetCode = ERetCode.rc_UndefinedError

		dataExchange.saEmbeddedFilesList.Clear()
		Try
			For Each rebexAttachment As Rebex.Mail.Attachment In rebexMailDoc.Attachments
				dataExchange.saEmbeddedFilesList.Add(New CFileData(rebexAttachment.DisplayName, rebexAttachment.GetContentLength(), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
			Next

			retVal = ERetCode.rc_Ok
		Catch e As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper::GetEmbeddedFilesList('" & dataExchange.sFile & "') throws an exception: '" & e.Message & "'")
			retVal = ERetCode.rc_UndefinedError
		End Try

		Return retVal
	End Function

	''' <summary>
	''' Escapes the five markup characters and writes characters 160 to 255 as decimal references.
	''' All other characters pass through unchanged. For example, "a&lt;b é" becomes "a&amp;lt;b
	''' &amp;#233;". A Nothing input returns Nothing.
	''' </summary>
	Private Function HtmlEncode(ByVal s As String) As String
		If IsNothing(s) Then
			Return Nothing
		End If

		' Reserves 20% extra plus 4 characters. A 10-character input gives CInt(10 * 1.2 + 4) =
		' 16.
		Dim b As New System.Text.StringBuilder(CInt(s.Length * 1.2 + 4))
		Dim c As Char

		For Each c In s
			If c = "<"c Then
				b.Append("&lt;")
			ElseIf c = ">"c Then
				b.Append("&gt;")
			ElseIf c = """"c Then
				b.Append("&quot;")
			ElseIf c = "'"c Then
				b.Append("&#39;")
			ElseIf c = "&"c Then
				b.Append("&amp;")
			ElseIf (c >= Convert.ToChar(160)) And (c < Convert.ToChar(256)) Then
				b.Append("&#")
				b.Append(Convert.ToInt16(c).ToString(System.Globalization.CultureInfo.InvariantCulture))
				b.Append(";")
			Else
				b.Append(c)
			End If
		Next

		Return b.ToString()
	End Function

	''' <summary>
	''' Works on a clone, so the caller's message keeps its attachments and headers for
	''' ReadMessageHeader, which ExportMessage calls afterwards.
	''' </summary>
	Private Function SaveMesssageAsMHT(ByVal rebexMailDoc As Rebex.Mail.MailMessage, ByVal sMHTFile As String) As ERetCode
		Dim rebexCleanedMailDoc As Rebex.Mail.MailMessage = Nothing

		Try
			rebexCleanedMailDoc = rebexMailDoc.Clone()

			If rebexCleanedMailDoc.IsSigned Then
				rebexCleanedMailDoc.RemoveSignature()
			End If
			If rebexCleanedMailDoc.IsEncrypted Then
				' An encrypted message that cannot be decrypted returns rc_UnsupportedEncoding
				' rather than a conversion failure.
				If Not rebexCleanedMailDoc.CanDecrypt Then
					Return ERetCode.rc_UnsupportedEncoding
				End If
				rebexCleanedMailDoc.Decrypt()
			End If
			' Strips every attachment so only body content reaches the MHT file.
			Do While rebexCleanedMailDoc.Attachments.Count > 0
				rebexCleanedMailDoc.Attachments.RemoveAt(0)
			Loop

			' A text-only message gets an encoded body inside pre tags. This keeps its line breaks
			' and shows markup characters literally.
			If (Not rebexCleanedMailDoc.HasBodyHtml) AndAlso (rebexCleanedMailDoc.HasBodyText) Then
				rebexCleanedMailDoc.BodyHtml = "<pre>" & HtmlEncode(rebexCleanedMailDoc.BodyText) & "</pre>"
			End If
			' Keeps only text/html alternate views. The index advances only when a view is kept,
			' because RemoveAt shifts later views down. With views [text/plain, text/html], i=0
			' removes the plain view, the html view moves to index 0 and is kept, i becomes 1 and
			' the loop ends.
			Dim i = 0
			Do While i <= rebexCleanedMailDoc.AlternateViews.Count - 1
				If "text/html" = rebexCleanedMailDoc.AlternateViews.Item(i).ContentType.MediaType Then
					i = i + 1
				Else
					rebexCleanedMailDoc.AlternateViews.RemoveAt(i)
				End If
			Loop
			' When no HTML view survives, a single-space HTML body is set so the saved message
			' still has minimal HTML content.
			If 0 = rebexCleanedMailDoc.AlternateViews.Count Then
				rebexCleanedMailDoc.BodyHtml = " "
			End If
			' Headers are dropped from the MHT. ReadMessageHeader supplies them to the converter
			' as text instead.
			rebexCleanedMailDoc.Headers.Clear()

			rebexCleanedMailDoc.Save(sMHTFile)
			Return ERetCode.rc_Ok
		Catch e As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper::SaveMesssageAsPDF('" & sMHTFile & "') throws an exception: '" & e.Message & "'")
		End Try

		Return ERetCode.rc_FileConvertingFailed
	End Function

	''' <summary>
	''' Late-bound: calls Count() and Item(i) on whatever collection is passed and joins each item's
	''' ToString with "; ". Two addresses give "a; b". Nothing or an empty collection gives "".
	''' </summary>
	Public Function MsgItem2String(ByRef item As Object) As String
		Dim retVal As String = ""

		If Not IsNothing(item) Then
			Dim aCount = item.Count()
			For i As Object = 0 To aCount - 1
				retVal = retVal & item.Item(i).ToString()
				If i < (aCount - 1) Then
					retVal = retVal & "; "
				End If
			Next
		End If

		Return retVal
	End Function

	''' <summary>
	''' Builds From, Sent, To, Cc, Bcc, Subject and Attachments lines in that order, skipping empty
	''' ones, and ends with a blank line if anything was written. With only From and Subject
	''' present, the result is "From: x", newline, "Subject: y", newline, newline. On an exception
	''' it returns rc_FileLoadingFailed.
	''' </summary>
	Private Function ReadMessageHeader(ByVal rebexMailDoc As Rebex.Mail.MailMessage, ByRef sHeaderText As String) As ERetCode
		sHeaderText = ""

		Try
			Dim sFrom As String = MsgItem2String(rebexMailDoc.From)
			If sFrom.Length > 0 Then
				sHeaderText = sHeaderText & "From: " & sFrom & vbNewLine
			End If
			If Not IsNothing(rebexMailDoc.Date) Then
				' The Sent line uses local time as a long date plus short time, formatted by the
				' current culture.
				Dim dt As Date = rebexMailDoc.Date.LocalTime
				Dim sSent As String = dt.ToLongDateString() & ", " & dt.ToShortTimeString()
				If sSent.Length > 0 Then
					sHeaderText = sHeaderText & "Sent: " & sSent & vbNewLine
				End If
			End If
			Dim sTo As String = MsgItem2String(rebexMailDoc.To)
			If sTo.Length > 0 Then
				sHeaderText = sHeaderText & "To: " & sTo & vbNewLine
			End If
			Dim sCc As String = MsgItem2String(rebexMailDoc.CC)
			If sCc.Length > 0 Then
				sHeaderText = sHeaderText & "Cc: " & sCc & vbNewLine
			End If
			Dim sBcc As String = MsgItem2String(rebexMailDoc.Bcc)
			If sBcc.Length > 0 Then
				sHeaderText = sHeaderText & "Bcc: " & sBcc & vbNewLine
			End If
			If Not IsNothing(rebexMailDoc.Subject) Then
				If rebexMailDoc.Subject.Length > 0 Then
					sHeaderText = sHeaderText & "Subject: " & rebexMailDoc.Subject & vbNewLine
				End If
			End If

			Dim attcnt As Integer = rebexMailDoc.Attachments.Count
			If attcnt > 0 Then
				sHeaderText = sHeaderText & "Attachments: "
			End If
			For i As Integer = 0 To attcnt - 1 Step 1
				Dim attachment As Rebex.Mail.Attachment = rebexMailDoc.Attachments(i)
				sHeaderText = sHeaderText & attachment.DisplayName
				If i < (attcnt - 1) Then
					sHeaderText = sHeaderText & "; "
				End If
			Next
			If attcnt > 0 Then sHeaderText = sHeaderText & vbNewLine
			If sHeaderText.Length > 0 Then
				sHeaderText = sHeaderText & vbNewLine
			End If
		Catch e As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper::ReadMessageHeader() throws an exception: '" & e.Message & "'")
			Return ERetCode.rc_FileLoadingFailed
		End Try

		Return ERetCode.rc_Ok
	End Function

	''' <summary>
	''' Steps run in order: save the cleaned MHT, read the header text, resolve the page size, then
	''' convert with Word. The first step that fails returns its code. On success, each output file
	''' of the MHT conversion is copied into the caller's saOutFilesList.
	''' </summary>
	Private Function ExportMessage(ByVal rebexMailDoc As Rebex.Mail.MailMessage, ByVal dataExchange As Convert_DataExchange) As ERetCode
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CRebexHelper::ExportMessage() entry point")

		If IsNothing(CCommon.GetFileExt(dataExchange.SaveSettings)) Then
			Return ERetCode.rc_UnsupportedFileType
		End If

		Dim sMHTFile As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(dataExchange.sFile) & ".mht"), False)
		CLogging.SpannedMsgToLog(m_sLogFilePath, "sMHTFile = " + sMHTFile)
		Dim retCode = SaveMesssageAsMHT(rebexMailDoc, sMHTFile)
		If retCode <> ERetCode.rc_Ok Then
			Return retCode
		End If
		' A copy of the exchange points at the MHT file, so Word converts the MHT while the
		' caller's exchange keeps the source path.
		Dim MHTConvertDataExchange As New Convert_DataExchange(dataExchange) With {
			.sFile = sMHTFile
		}
		retCode = ReadMessageHeader(rebexMailDoc, MHTConvertDataExchange._sMessageHeader)
		If retCode <> ERetCode.rc_Ok Then
			Return retCode
		End If

		' The configured page size fills each dimension independently, and only where the request
		' is zero or negative. With a requested width of 0 and height of 800, the width comes from
		' the setting and the height stays 800.
		Dim PageSize As CPageSize = CType(m_LoadingSettings.GetValue("PDF.FromMailPageSize"), CPageSize)
		MHTConvertDataExchange.SaveSettings.pageCreationWidth = If(MHTConvertDataExchange.SaveSettings.pageCreationWidth <= 0, PageSize.width, MHTConvertDataExchange.SaveSettings.pageCreationWidth)
		MHTConvertDataExchange.SaveSettings.pageCreationHeight = If(MHTConvertDataExchange.SaveSettings.pageCreationHeight <= 0, PageSize.height, MHTConvertDataExchange.SaveSettings.pageCreationHeight)

		retCode = m_WordHelper.ConvertFile(MHTConvertDataExchange, m_LoadingSettings)
		If retCode <> ERetCode.rc_Ok Then
			Return retCode
		End If

		For Each saFileData As CFileData In MHTConvertDataExchange.saOutFilesList
			dataExchange.saOutFilesList.Add(New CFileData(saFileData))
		Next

		Return retCode
	End Function

	''' <summary>
	''' Writes the loaded message unchanged in Outlook MSG format to the output folder. The file
	''' length is then read back from disk for the new output entry.
	''' </summary>
	Private Function SaveMesssageAsMSG(ByVal rebexMailDoc As Rebex.Mail.MailMessage, ByVal dataExchange As Convert_DataExchange) As ERetCode
		If IsNothing(CCommon.GetFileExt(dataExchange.SaveSettings)) Then
			Return ERetCode.rc_UnsupportedFileType
		End If

		Dim sMSGFile As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(CType(dataExchange.SaveSettings.sOutFolder, String), CFileTools.GetFileName(dataExchange.sFile) & ".msg"), False)
		Try
			rebexMailDoc.Save(sMSGFile, Rebex.Mail.MailFormat.OutlookMsg)
			dataExchange.saOutFilesList.Add(New CFileData(sMSGFile, CFileTools.GetFileLength(sMSGFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
			Return ERetCode.rc_Ok
		Catch e As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper::SaveMesssageAsMSG('" & dataExchange.sFile & "') throws an exception: '" & e.Message & "'")
		End Try

		Return ERetCode.rc_FileConvertingFailed
	End Function

	''' <summary>
	''' Only attachments passing the include and exclude masks are saved, each under a name built by
	''' mw from the cleaned display name. An exception stops the loop, leaves already saved files
	''' listed, and returns rc_FileConvertingFailed.
	''' </summary>
	Private Function ExtractEmbeddedFiles(ByRef rebexMailDoc As Rebex.Mail.MailMessage, ByRef dataExchange As Extract_DataExchange) As ERetCode
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CRebexHelper::ExtractEmbeddedFiles() entry point")

		Try
			For Each rebexAttachment As Rebex.Mail.Attachment In rebexMailDoc.Attachments
				If CCommon.CheckFileByMasks(rebexAttachment.DisplayName, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then
					Dim sExtractedFileName As String = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, CFileTools.ClearFileName(rebexAttachment.DisplayName))
					Dim sFileName As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(dataExchange.sOutFolder, sExtractedFileName), False)
					CLogging.SpannedMsgToLog(m_sLogFilePath, "sFileName = " & sFileName)
					rebexAttachment.Save(sFileName)
					dataExchange.saExtractedFilesList.Add(New CFileData(sFileName, rebexAttachment.GetContentLength(), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
				End If
			Next
		Catch e As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper::ExtractEmbeddedFiles('" & dataExchange.sFile & "') throws an exception: '" & e.Message & "'")
			Return ERetCode.rc_FileConvertingFailed
		End Try

		Return ERetCode.rc_Ok
	End Function

	''' <summary>
	''' Rejects a missing output folder before doing any work. It then dispatches on the exact
	''' runtime type of SaveSettings: Type equality is used, so a subclass of a listed settings type
	''' falls to Case Else.
	''' </summary>
	Private Function ConvertFileInternal(ByRef rebexMailDoc As Object, ByRef dataExchange As Convert_DataExchange) As ERetCode
		If IsNothing(dataExchange.SaveSettings.sOutFolder) Then
			Return ERetCode.rc_InvalidParameter
		End If

		Dim retCode As ERetCode = ERetCode.rc_UndefinedError
		Try
			Select Case dataExchange.SaveSettings.GetType()
				Case GetType(CPDFSaveSettings), GetType(CXPSSaveSettings), GetType(CDOCXSaveSettings)
					retCode = ExportMessage(rebexMailDoc, dataExchange)
				Case GetType(CMSGSaveSettings)
					retCode = SaveMesssageAsMSG(rebexMailDoc, dataExchange)
				Case Else
					retCode = ERetCode.rc_UnsupportedFileType
			End Select
		Catch e As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & e.Message & "'")
			retCode = ERetCode.rc_FileConvertingFailed
		End Try

		Return retCode
	End Function

	''' <summary>
	''' Only a load failure sets bCanTryAnotherHelper. Failures inside fpf return their code without
	''' setting it. The message is closed after fpf returns.
	''' </summary>
	Private Function ProcessFile(ByRef dataExchange As CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
		Dim retCode As ERetCode = ERetCode.rc_UndefinedError

		Dim rebexMailDoc As Rebex.Mail.MailMessage = Nothing
		retCode = OpenFile(dataExchange.sFile, rebexMailDoc)
		If retCode <> ERetCode.rc_Ok Then
			dataExchange.bCanTryAnotherHelper = True
			Return retCode
		End If
		retCode = fpf(rebexMailDoc, dataExchange)
		CloseDoc(rebexMailDoc)

		Return retCode
	End Function

	''' <summary>
	''' The settings must be stored before processing, because ExportMessage reads
	''' m_LoadingSettings.
	''' </summary>
	Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
		m_LoadingSettings = ls

		Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
	End Function

	Public Function GetEmbeddedFilesList(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
		m_LoadingSettings = ls

		Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesList)
	End Function

	Public Function ExtractEmbeddedFiles(ByRef dataExchange As Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
		m_LoadingSettings = ls

		Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFiles)
	End Function

	''' <summary>
	''' Searches headers case-insensitively for X-Outlook-MessageDeliveryDate and stores the first
	''' match's raw text. If the header is absent, metadataList is left untouched. The function
	''' returns rc_Ok in every case.
	''' </summary>
	Private Function GetFileMetadataInternal(ByRef rebexMailDoc As Rebex.Mail.MailMessage, ByRef dataExchange As GetInfo_DataExchange) As ERetCode
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CRebexHelper::GetMesageFileInfoInternal() entry point")
		Dim sRawDeliveryTime As String = Nothing
		For Each hdr As Object In rebexMailDoc.Headers
			If 0 = String.Compare(hdr.Name, "X-Outlook-MessageDeliveryDate", True) Then
				sRawDeliveryTime = hdr.Raw
				Exit For
			End If
		Next

		If Not IsNothing(sRawDeliveryTime) Then
			dataExchange.metadataList = New List(Of FileMetadataBase) From {
				New FileMetadataMSG With {
					.info = New Dictionary(Of String, String) From {
						{"MSG.MessageDeliveryTime", sRawDeliveryTime}
					}
				}
			}
		End If
		Return ERetCode.rc_Ok
	End Function

	Public Function GetFileMetadata(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
		m_LoadingSettings = ls

		Return ProcessFile(dataExchange, AddressOf GetFileMetadataInternal)
	End Function
#End Region

	''' <summary>
	''' Both supported procedures declare Word as their external app. When checkInstalledApps is
	''' set, Word must be present and usable, or the result is rc_ApplicationIsNotInstalled. The
	''' type lists are filled only for a newer version, or exactly 12.0 with service pack 2 or
	''' later. Version 12.0 with SP1 therefore returns rc_Ok with the lists left unset.
	''' </summary>
	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As CHelperInfo) As ERetCode
		Dim retVal As ERetCode

		Select Case dataExchange.procedureID
			Case EProcID.ConvertFile
				dataExchange.externalAppsIDs = New List(Of EAppID) From {EAppID.Word}

				If dataExchange.checkInstalledApps Then
					Dim smallestAppInfo = appInfo.GetAppInfo(Utils.AppId.Word)
					If (IsNothing(smallestAppInfo)) OrElse (smallestAppInfo.status <> AppStatus.CanUsed) Then
						retVal = ERetCode.rc_ApplicationIsNotInstalled
						Exit Select
					End If
					' A version carrying build numbers, such as 12.0.6425.1000, already compares
					' greater than 12.0 because New Version(12, 0) has an undefined build. The
					' service-pack test therefore decides only for a version of exactly 12.0.
					If (smallestAppInfo.version > New Version(12, 0) Or (smallestAppInfo.version = New Version(12, 0) AndAlso smallestAppInfo.servicePack >= 2)) Then
						dataExchange.srcFilesList = New List(Of EFileType) From {
						EFileType.Msg, EFileType.Eml
						}
						dataExchange.dstFilesList = New List(Of EFileType) From {
							EFileType.Pdf, EFileType.Xps, EFileType.DocX, EFileType.Msg
						}
					End If
				Else
					dataExchange.srcFilesList = New List(Of EFileType) From {
						EFileType.Msg, EFileType.Eml
					}
					dataExchange.dstFilesList = New List(Of EFileType) From {
						EFileType.Pdf, EFileType.Xps, EFileType.DocX, EFileType.Msg
					}
				End If
				retVal = ERetCode.rc_Ok

			' Extraction fills only the source list; it offers no destination types.
			Case EProcID.ExtractEmbeddedFiles
				dataExchange.externalAppsIDs = New List(Of EAppID) From {EAppID.Word}

				If dataExchange.checkInstalledApps Then
					Dim smallestAppInfo = appInfo.GetAppInfo(Utils.AppId.Word)
					If (IsNothing(smallestAppInfo)) OrElse (smallestAppInfo.status <> AppStatus.CanUsed) Then
						retVal = ERetCode.rc_ApplicationIsNotInstalled
						Exit Select
					End If
					If (smallestAppInfo.version > New Version(12, 0) Or (smallestAppInfo.version = New Version(12, 0) AndAlso smallestAppInfo.servicePack >= 2)) Then
						dataExchange.srcFilesList = New List(Of EFileType) From {
							EFileType.Msg, EFileType.Eml
						}
					End If
				Else
					dataExchange.srcFilesList = New List(Of EFileType) From {
						EFileType.Msg, EFileType.Eml
					}
				End If
				retVal = ERetCode.rc_Ok

			' Every other procedure ID returns rc_UnsupportedFeature without touching the lists.
			Case Else
				retVal = ERetCode.rc_UnsupportedFeature
		End Select

		Return retVal
	End Function
End Class
