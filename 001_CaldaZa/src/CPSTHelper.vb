' Lists and extracts the messages of a PST or OST mailbox as .msg files laid out like the mailbox
' folder tree. GetEmbeddedFilesList and ExtractEmbeddedFiles store the loading settings and pass a
' worker to ProcessFile, which resets the progress data, opens the PstFile and disposes it once
' the worker returns. Both workers fetch the folders recursively under the mailbox root and map
' folder ids to relative paths. They then build each item's path from its parent folder's path and
' a sanitized subject, and report one progress step per folder. The remaining operations return
' rc_UnsupportedFeature.
Imports FCUtils
Imports Utils
Imports Independentsoft.Pst

''' <summary>
''' implements processing of MS PST file (embedded files processing methods)
''' </summary>
Friend Class CPSTHelper
   Inherits CHelperCallbackBase

   ''' <summary>
   ''' Overwritten by both public entry points before ProcessFile runs.
   ''' </summary>
   Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
   ''' <summary>
   ''' Target of every log message this helper writes; set once in the constructor.
   ''' </summary>
   Private m_sLogFilePath As String = Nothing

   Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
      Return ERetCode.rc_UnsupportedFeature 'not implemented method
   End Function

   Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
      Return ERetCode.rc_UnsupportedFeature 'not implemented method
   End Function

   Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
      Return ERetCode.rc_UnsupportedFeature 'not implemented method
   End Function

   Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
      Return ERetCode.rc_UnsupportedFeature 'not implemented method
   End Function

   Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
      Return ERetCode.rc_UnsupportedFeature 'not implemented method
   End Function

   ''' <summary>
   ''' m_Callback belongs to the base class and receives the grain and page progress notifications
   ''' raised during processing.
   ''' </summary>
   Public Sub New(ByVal cb As ITaskProc.TPCallback, ByVal sLogFilePath As String)
      m_sLogFilePath = sLogFilePath
      m_Callback = cb
   End Sub

   Public Overrides Sub Dispose()
   End Sub

   ''' <summary>
   ''' Each character with code 31 or below or 127 or above, and each reserved file-name character,
   ''' becomes "-", so subject "Re: Q?" gives "Re- Q-.msg"; a null or empty subject gives
   ''' "NoSubject.msg".
   ''' </summary>
   Private Function GetFileName(ByVal itm As Item) As String
      Dim sRes As String = Nothing
      If String.IsNullOrEmpty(itm.Subject) Then
         sRes = "NoSubject"
      Else
         sRes = ""
         For Each c As Char In itm.Subject
            If AscW(c) <= 31 OrElse AscW(c) >= 127 Then
               sRes &= "-"
            Else
               Select Case c
                  Case """", "*", "/", ":", "<", ">", "?", "\", "|"
                     sRes &= "-"
                  Case Else
                     sRes &= c
               End Select
            End If
         Next
      End If
      Return sRes & ".msg"
   End Function

   ''' <summary>
   ''' The folder path and base name are truncated to 244 characters before the extension is
   ''' reattached, so the extension survives: a 251-character folder-plus-name is cut to 244, then
   ''' the extension is appended.
   ''' </summary>
   Private Function GetFilePath(ByVal fileName As String, ByVal parentFolder As String) As String
      Dim sDocName As String = CFileTools.GetFileName(fileName)
      Dim sExt As String = CFileTools.GetFileExt(fileName)
      Dim sRes As String = parentFolder & "\" & sDocName
      If sRes.Length > 244 Then sRes = sRes.Substring(0, 244)
      Return sRes & sExt
   End Function

   ''' <summary>
   ''' Unlike GetFileName, this keeps characters of code 127 and above and returns null or empty
   ''' input unchanged. A name made only of dots and spaces becomes the same number of dashes, e.g.
   ''' ".." becomes "--", so the segment can't act as a relative directory reference or vanish when
   ''' Windows trims it.
   ''' </summary>
   Private Function GetFolderName(ByVal sName As String) As String
      If String.IsNullOrEmpty(sName) Then Return sName
      Dim sRes As String = ""
      For Each c As Char In sName
         If AscW(c) <= 31 Then
            sRes &= "-"
         Else
            Select Case c
               Case """", "*", "/", ":", "<", ">", "?", "\", "|"
                  sRes &= "-"
               Case Else
                  sRes &= c
            End Select
         End If
      Next
      If sRes.Trim("."c, " "c).Length = 0 Then sRes = New String("-"c, sRes.Length)
      Return sRes
   End Function

   ''' <summary>
   ''' Each folder's path is its parent's path plus its own sanitized name, starting from the root
   ''' display name. A parent must therefore come before its children in the list, or the lookup
   ''' throws KeyNotFoundException; a repeated Id makes Add throw. Either exception ends up as
   ''' rc_FileLoadingFailed in the caller.
   ''' </summary>
   Private Function GetParentFoldersDict(ByVal pst As PstFile, ByVal folders As IList(Of Folder)) As Dictionary(Of Long, String)
      Dim dict As Dictionary(Of Long, String) = New Dictionary(Of Long, String) From {{pst.MailboxRoot.Id, GetFolderName(pst.MailboxRoot.DisplayName)}}
      For Each fld As Folder In folders
         Dim sName As String = dict(fld.ParentId) & "\" & GetFolderName(fld.DisplayName)
         dict.Add(fld.Id, sName)
      Next
      Return dict
   End Function

   Private Function GetEmbeddedFilesListInternal(ByRef pst As PstFile, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
      CLogging.SpannedMsgToLog(m_sLogFilePath, "CPSTHelper::GetEmbeddedFilesListInternal() entry point")
      ' Cleared first so entries from an earlier call don't mix in; an abort or exception leaves
      ' the entries added so far.
      dataExchange.saEmbeddedFilesList.Clear()
      Try
         Dim Folders As IList(Of Folder) = pst.MailboxRoot.GetFolders(True) 'recursive search
         Dim dict As Dictionary(Of Long, String) = GetParentFoldersDict(pst, Folders)
         ' The progress grain is sized by folder count and advanced one page per folder; a False
         ' return from either callback stops the walk with rc_UserAbort.
         If Not StartGrainCallback(m_Callback, m_cbData, Folders.Count) Then Return ERetCode.rc_UserAbort
         For Each fld As Folder In Folders
            If Not StartPageCallback(m_Callback, m_cbData, 1) Then Return ERetCode.rc_UserAbort
            Dim Items As IList(Of Item) = fld.GetItems()
            For Each itm As Item In Items
               ' Paths are relative to the mailbox root; the item's ParentId must be one of the
               ' mapped folder ids.
               Dim sParentFolder As String = dict(itm.ParentId)
               Dim sFileName As String = GetFileName(itm)
               Dim sFilePath As String = GetFilePath(sFileName, sParentFolder)
               dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(sFilePath, itm.Size, itm.LastModificationTime, dataExchange.mw.Clone, 0, itm.MessageDeliveryTime))
            Next
         Next
         Return ERetCode.rc_Ok
      Catch ex As Exception
         CLogging.ErrorMsgToLog(m_sLogFilePath, "CPSTHelper::GetEmbeddedFilesListInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      End Try
      ' Reached only when the Try block threw.
      Return ERetCode.rc_FileLoadingFailed
   End Function

   ''' <summary>
   ''' The directory is created even if the save is skipped, and the given path is returned whether
   ''' or not CheckExistingFile allowed the item to be written.
   ''' </summary>
   Private Function ExtractFile(ByVal itm As Item, ByVal sFilePath As String, ByVal nOverwriteExistingFile As ITaskProc.ExistingFileActions) As String
      CFileTools.CreateFolder(CFileTools.GetFileDirectory(sFilePath))
      If CCommon.CheckExistingFile(sFilePath, nOverwriteExistingFile) Then itm.Save(sFilePath)
      Return sFilePath
   End Function

   Private Function ExtractEmbeddedFilesInternal(ByRef pst As PstFile, ByRef dataExchange As ITaskProc.Extract_DataExchange) As ERetCode
      CLogging.SpannedMsgToLog(m_sLogFilePath, "CPSTHelper::ExtractEmbeddedFilesInternal() entry point")
      dataExchange.saExtractedFilesList.Clear()
      Try
         Dim Folders As IList(Of Folder) = pst.MailboxRoot.GetFolders(True) 'recursive search
         Dim dict As Dictionary(Of Long, String) = GetParentFoldersDict(pst, Folders)
         If Not StartGrainCallback(m_Callback, m_cbData, Folders.Count) Then Return ERetCode.rc_UserAbort
         For Each fld As Folder In Folders
            If Not StartPageCallback(m_Callback, m_cbData, 1) Then Return ERetCode.rc_UserAbort
            Dim Items As IList(Of Item) = fld.GetItems()
            For Each itm As Item In Items
               Dim sFileName As String = GetFileName(itm)
               ' The name is renamed through mw before the path is built, so the masks below are
               ' tested against the renamed relative path.
               Dim sNewFileName As String = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, sFileName)
               Dim sParentFolder As String = dict(itm.ParentId)
               Dim sFilePath As String = GetFilePath(sNewFileName, sParentFolder)
               ' Items rejected by the include or exclude masks are skipped without a log entry.
               If CCommon.CheckFileByMasks(sFilePath, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then
                  ' The relative mailbox path is rooted under the output folder, recreating the
                  ' folder tree there.
                  Dim sFullFilePath As String = CFileTools.CombinePath(dataExchange.sOutFolder, sFilePath)
                  Dim sNewFilePath As String = ExtractFile(itm, sFullFilePath, ITaskProc.ExistingFileActions.CreateNewFile) 'always create new file
                  If String.IsNullOrEmpty(sNewFilePath) Then
                     CLogging.ErrorMsgToLog(m_sLogFilePath, "CPSTHelper::ExtractEmbeddedFilesInternal() is unable to extract file '" & sFullFilePath & "'")
                  Else
                     dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sNewFilePath, itm.Size, itm.LastModificationTime, dataExchange.mw.Clone, 0, itm.MessageDeliveryTime))
                  End If
               End If
            Next
         Next
         Return ERetCode.rc_Ok
      Catch ex As Exception
         CLogging.ErrorMsgToLog(m_sLogFilePath, "CPSTHelper::ExtractEmbeddedFilesInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      End Try
      Return ERetCode.rc_FileLoadingFailed
   End Function

   ''' <summary>
   ''' Both operations run under one ExtractEmbeddedFiles grain of duration 1. m_cbData is replaced
   ''' on each call, so progress state is per instance and belongs to the call in progress.
   ''' </summary>
   Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
      Dim res As ERetCode = ERetCode.rc_UndefinedError
      Try
         m_cbData = New ITaskProc.CDataCallback
         m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ExtractEmbeddedFiles, .duration = Decimal.One})
         Using hChgDoc As New CHelperCallbackBase.CDocumentCallbackHolder(m_Callback, m_cbData)
            ' If opening the file throws, the worker never runs, the error is logged and res stays
            ' rc_UndefinedError.
            Using pstDoc As New PstFile(dataExchange.sFile)
               res = fpf(pstDoc, dataExchange)
            End Using
         End Using
      Catch ex As Exception
         CLogging.ErrorMsgToLog(m_sLogFilePath, "CPSTHelper::ProcessFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      End Try
      Return res
   End Function

   Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
      m_LoadingSettings = ls
      Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesListInternal)
   End Function

   Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
      m_LoadingSettings = ls
      Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFilesInternal)
   End Function

   ''' <summary>
   ''' Only ExtractEmbeddedFiles is declared, with PST and OST as its source types; any other
   ''' procedure ID gets rc_UnsupportedFeature.
   ''' </summary>
   Public Overrides Function FillHelperInfo(ByVal appInfo As AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
      Select Case dataExchange.procedureID
         Case ITaskProc.EProcID.ExtractEmbeddedFiles
            dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From { _
               ITaskProc.EFileType.Pst, _
               ITaskProc.EFileType.Ost _
            }
         Case Else
            Return ERetCode.rc_UnsupportedFeature
      End Select
      Return ERetCode.rc_Ok
   End Function

End Class
