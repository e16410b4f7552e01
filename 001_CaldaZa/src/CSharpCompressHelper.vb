' Lists the files inside an archive, or extracts the ones selected by masks, using the
' SharpCompress library; every other helper operation reports rc_UnsupportedFeature. Both public
' entry points go through ProcessFile, which opens the source file, tries each supplied password
' in turn through OpenArcReader, and passes the resulting reader to a per-operation function. The
' reader and archive are held as Object, so their members are bound late at run time. Archives are
' opened, read and disposed within one call, so no archive state survives between calls.
Imports System.IO
Imports FCUtils

Class CSharpCompressHelper
    Inherits CHelperCallbackBase

    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Private m_sLogFilePath As String = Nothing

    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    ''' <summary>
    ''' The callback goes into the m_Callback field inherited from the base class; the log path is
    ''' used by every error message this class writes.
    ''' </summary>
    Public Sub New(cb As ITaskProc.TPCallback, sLogFilePath As String)
        m_sLogFilePath = sLogFilePath
        m_Callback = cb
    End Sub

    ''' <summary>
    ''' Nothing needs releasing here, because ProcessFile disposes each archive and reader before it
    ''' returns.
    ''' </summary>
    Public Overrides Sub Dispose()
    End Sub

    ''' <summary>
    ''' On success zReader is ready for MoveToNextEntry, and zArchive is set only for .7z; the
    ''' caller must dispose both. Any exception while opening is logged and mapped to
    ''' rc_FileLoadingFailed, with both outputs left Nothing.
    ''' </summary>
    Private Function OpenArcReader(fStrm As FileStream, sPassword As String, ByRef zArchive As Object, ByRef zReader As Object) As ERetCode
        Dim nOpenArcRetCode As ERetCode = ERetCode.rc_UndefinedError
        ' Lowercasing the extension lets names such as "A.ZIP" or "b.7Z" match the comparisons
        ' below.
        Dim sFileExt As String = CFileTools.GetFileExt(fStrm.Name).ToLower

        zReader = Nothing
        zArchive = Nothing

        Dim options As New SharpCompress.Readers.ReaderOptions With {.Password = sPassword}
        ' Only zip archives get a forced code page for decoding entry names; other formats keep
        ' the library's default name decoding.
        If ".zip" = sFileExt Then
            options.ArchiveEncoding = New SharpCompress.Common.ArchiveEncoding With {.Forced = System.Text.Encoding.GetEncoding(866)}
        End If

        Try
            ' A .7z is opened through the archive API, and ExtractAllEntries turns it into a
            ' reader with the same MoveToNextEntry and Entry members the other formats expose.
            ' Callers can then treat every format alike.
            If sFileExt = ".7z" Then
                zArchive = SharpCompress.Archives.ArchiveFactory.Open(fStrm, options)
                zReader = zArchive.ExtractAllEntries
                nOpenArcRetCode = ERetCode.rc_Ok
            Else
                zReader = SharpCompress.Readers.ReaderFactory.Open(fStrm, options)
                nOpenArcRetCode = ERetCode.rc_Ok
            End If
        Catch excAny As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSharpCompressHelper::OpenArcReader('" & fStrm.Name & "') throws an exception: '" & excAny.Message & "'")
            nOpenArcRetCode = ERetCode.rc_FileLoadingFailed
        End Try

        Return nOpenArcRetCode
    End Function

    ''' <summary>
    ''' Clears the list first, so a call replaces earlier results instead of appending to them.
    ''' Folders are skipped, and each file is recorded with its key inside the archive and its
    ''' uncompressed size.
    ''' </summary>
    Private Function GetEmbeddedFilesListInternal(ByRef zReader As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        ' Run code
        dataExchange.saEmbeddedFilesList.Clear()

        Try
            ' Set position to first file
            While zReader.MoveToNextEntry
                If Not zReader.Entry.IsDirectory Then
                    dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(zReader.Entry.Key, zReader.Entry.Size, Nothing, dataExchange.mw.Clone, 0, Nothing))
                End If
            End While
            Return ERetCode.rc_Ok
        Catch excAny As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSharpCompressHelper::GetEmbeddedFilesListInternal('" & dataExchange.sFile & "') throws an exception: '" & excAny.Message & "'")
        End Try

        ' This line is reached only when the loop threw. Entries added before the failure stay in
        ' the list.
        Return ERetCode.rc_FileLoadingFailed
    End Function

    ''' <summary>
    ''' Entries are streamed in archive order, filtered by the include and exclude masks, then
    ''' written under the output folder. Files written before a failure stay on disk and in
    ''' saExtractedFilesList.
    ''' </summary>
    Private Function ExtractEmbeddedFilesInternal(ByRef zReader As Object, ByRef dataExchange As ITaskProc.Extract_DataExchange) As ERetCode
        ' Run code
        Dim nExtractEmbeddedFilesRetCode As ERetCode
        Dim sSavingUniFilePath As String = Nothing

        Try
            ' Set position to first file
            While zReader.MoveToNextEntry
                If Not zReader.Entry.IsDirectory Then
                    If CCommon.CheckFileByMasks(zReader.Entry.Key, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then
                        Dim sExtractedFilename As String = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, zReader.Entry.Key)
                        Dim sSavingFilePath As String = CFileTools.CombinePath(dataExchange.sOutFolder, sExtractedFilename)
                        ' An entry key such as "..\..\x.txt" can resolve outside sOutFolder. It is
                        ' logged and skipped, and the remaining entries are still processed.
                        If Not IsPathInsideFolder(sSavingFilePath, dataExchange.sOutFolder) Then
                            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSharpCompressHelper::ExtractEmbeddedFilesInternal('" & dataExchange.sFile & "') skips entry '" & zReader.Entry.Key & "': target path is outside the output folder")
                            Continue While
                        End If
                        ' The unique name keeps an existing file from being overwritten. The path
                        ' it returns is the one created and recorded.
                        sSavingUniFilePath = CFileTools.CreateUnicueFileName(sSavingFilePath, False)
                        ' The Using block closes the file even when WriteEntryTo throws, so the
                        ' delete in the Catch block can remove it.
                        Using fileStrm As FileStream = File.Create(sSavingUniFilePath)
                            zReader.WriteEntryTo(fileStrm)
                            dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sSavingUniFilePath, zReader.Entry.Size, Nothing, dataExchange.mw.Clone, 0, Nothing))
                        End Using
                        ' Clearing the path after a complete write means a later failure can
                        ' delete only the file in progress.
                        sSavingUniFilePath = Nothing
                    End If
                End If
            End While

            ' Return result code
            nExtractEmbeddedFilesRetCode = ERetCode.rc_Ok
        Catch excAny As Exception
            nExtractEmbeddedFilesRetCode = ERetCode.rc_FileConvertingFailed
            ' This compares exact types, so only a CryptographicException itself becomes
            ' rc_IncorrectPassword, which makes ProcessFile try the next password.
            If excAny.GetType = GetType(SharpCompress.Common.CryptographicException) Then
                nExtractEmbeddedFilesRetCode = ERetCode.rc_IncorrectPassword
                ' The file begun with the wrong password is removed, so the next password writes
                ' it under its own name.
                If Not IsNothing(sSavingUniFilePath) Then File.Delete(sSavingUniFilePath)
            End If
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSharpCompressHelper::ExtractEmbeddedFilesInternal('" & dataExchange.sFile & "') throws an exception: '" & excAny.Message & "'")
            Return nExtractEmbeddedFilesRetCode
        End Try

        Return nExtractEmbeddedFilesRetCode
    End Function

    ''' <summary>
    ''' Both paths are normalised with GetFullPath before comparing. The trailing separator stops
    ''' prefix matches on sibling folders. For example, with folder "C:\out" the base becomes
    ''' "C:\out\", so "C:\output\a" is rejected, and "C:\out\..\x" resolves to "C:\x" and is
    ''' rejected. The comparison ignores case.
    ''' </summary>
    Private Function IsPathInsideFolder(sPath As String, sFolder As String) As Boolean
        Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(sFolder), ".", sFolder))
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then sBase &= Path.DirectorySeparatorChar
        Dim sFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(sPath), ".", sPath))
        Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        Dim nRetCode As ERetCode = ERetCode.rc_UndefinedError
        Try
            ' Initialize color callback info
            m_cbData = New ITaskProc.CDataCallback
            m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {
                .pid = ITaskProc.EProcID.ExtractEmbeddedFiles,
                .duration = 1
            })

            ' Open source file    
            Using fStrm As FileStream = File.OpenRead(dataExchange.sFile)
                Dim zArchive As Object = Nothing
                Dim zReader As Object = Nothing
                If dataExchange.saPassword.Any Then
                    For Each sPassword As String In dataExchange.saPassword
                        ' The previous attempt has consumed the stream, so it is rewound before
                        ' each reopen.
                        fStrm.Position = 0
                        nRetCode = OpenArcReader(fStrm, sPassword, zArchive, zReader)
                        If nRetCode = ERetCode.rc_Ok Then
                            nRetCode = fpf(zReader, dataExchange)
                            If Not IsNothing(zArchive) Then zArchive.Dispose()
                            zReader.Dispose()
                        End If
                        ' The loop moves to the next password only when processing reports
                        ' rc_IncorrectPassword; any other result ends it.
                        If nRetCode <> ERetCode.rc_IncorrectPassword Then Exit For
                    Next
                    ' This returns the result of the last attempt. If every password is wrong,
                    ' that result is rc_IncorrectPassword.
                    Return nRetCode
                Else
                    ' With no passwords supplied, the archive is opened once with an empty
                    ' password.
                    nRetCode = OpenArcReader(fStrm, "", zArchive, zReader)
                End If

                If nRetCode <> ERetCode.rc_Ok Then
                    Return nRetCode
                Else
                    ' Call processibg function
                    nRetCode = fpf(zReader, dataExchange)
                End If

                If Not IsNothing(zArchive) Then zArchive.Dispose()
                zReader.Dispose()
            End Using
        Catch excAny As Exception
            ' Exceptions from opening the file land here. The result is then left at its current
            ' value, rc_UndefinedError when they happen before any open attempt.
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSharpCompressHelper::ProcessFile('" & dataExchange.sFile & "') throws an exception: '" & excAny.Message & "'")
        End Try

        Return nRetCode
    End Function

    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesListInternal)
    End Function

    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFilesInternal)
    End Function

    ''' <summary>
    ''' Only ExtractEmbeddedFiles advertises source types: 7z, RAR, Zip, Tar and GZip. Every other
    ''' procedure ID returns rc_UnsupportedFeature and leaves srcFilesList untouched.
    ''' </summary>
    Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ExtractEmbeddedFiles
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {
                    ITaskProc.EFileType.SevenZip,
                    ITaskProc.EFileType.Rar,
                    ITaskProc.EFileType.Zip,
                    ITaskProc.EFileType.Tar,
                    ITaskProc.EFileType.GZip
                }
            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
        Return ERetCode.rc_Ok
    End Function

End Class
