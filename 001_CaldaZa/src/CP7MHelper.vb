' Opens a PKCS#7 signed container with Rebex SignedData and treats the bytes from its ContentInfo
' as a single embedded file. Both public operations pass through ProcessFile, which loads the
' container and hands those bytes to a callback. The listing callback reports one name built from
' the detected file type. The extraction callback writes the bytes to the output folder under such
' a name. Both callbacks use the type detector created in the constructor.
Imports FCUtils

Public Class CP7MHelper
    Implements IDisposable

    ''' <summary>
    ''' Detects the content's file type for both callbacks; it is only created in the constructor.
    ''' </summary>
    Private m_FileInfo As Utils.FilesInfo = Nothing
    ''' <summary>
    ''' Used only when ProcessFile logs an exception.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

    Public Sub New(ByVal sLogFilePath As String)
        m_sLogFilePath = sLogFilePath
        m_FileInfo = New Utils.FilesInfo()
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' The output name is the original file name plus the detected extension; for example, a
    ''' detected extension of "pdf" yields "&lt;name&gt;.pdf" inside sOutFolder.
    ''' </summary>
    Private Function ExtractEmbeddedFilesInternal(ByRef fileData As Byte(), ByRef dataExchange As ITaskProc.Extract_DataExchange) As ERetCode

        Dim sOrigFileName As String = CFileTools.GetFileName(dataExchange.sFile)
        Dim fType As Utils.FileType = Utils.FileType.Unknown
        Dim retCRes As Utils.ERetcode = m_FileInfo.GetFileType(fileData, fType)
        ' A detection failure returns its code before anything is written or recorded.
        If (retCRes <> Utils.ERetcode.rc_Ok) Then
            Return retCRes
        End If

        Dim extChain As String = m_FileInfo.GetFileExtensionByType(fType, "ext")

        Dim embeddedFileName As String
        embeddedFileName = CFileTools.CombinePath(dataExchange.sOutFolder, sOrigFileName & "." & extChain)
        embeddedFileName = CFileTools.CreateUnicueFileName(embeddedFileName, False)

        System.IO.File.WriteAllBytes(embeddedFileName, fileData)

        ' The entry records the final path, which may differ from the combined name, and the
        ' content length in bytes.
        dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(embeddedFileName, fileData.Length, Nothing, dataExchange.mw.Clone(), 0, Nothing))

        Return ERetCode.rc_Ok
    End Function

    Private Function GetEmbeddedFilesListInternal(ByRef fileData As Byte(), ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        ' Clearing first means that on success the list holds exactly one entry, and after a
        ' detection failure it is empty.
        dataExchange.saEmbeddedFilesList.Clear()

        Dim sOrigFileName As String = CFileTools.GetFileName(dataExchange.sFile)
        Dim fType As Utils.FileType = Utils.FileType.Unknown
        Dim retCRes As Utils.ERetcode = m_FileInfo.GetFileType(fileData, fType)
        If (retCRes <> Utils.ERetcode.rc_Ok) Then
            Return retCRes
        End If

        Dim extChain As String = m_FileInfo.GetFileExtensionByType(fType, "ext")

        ' Only a name is reported here: no folder, no uniqueness step, and nothing is written.
        dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(sOrigFileName & "." & extChain, fileData.Length, Nothing, dataExchange.mw.Clone(), 0, Nothing))
        Return ERetCode.rc_Ok
    End Function

    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        ' Stays rc_UndefinedError if loading or the callback throws, so callers get that code
        ' after the error is logged.
        Dim retRes As ERetCode = ERetCode.rc_UndefinedError
        Try
            Dim signedCms As New Rebex.Security.Cryptography.Pkcs.SignedData
            ' The stream is closed before the callback runs; the callback works only on the
            ' in-memory bytes.
            Using fs As System.IO.Stream = System.IO.File.OpenRead(dataExchange.sFile)
                signedCms.Load(fs)
            End Using
            retRes = fpf(signedCms.ContentInfo.ToArray(), dataExchange)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CP7MHelper::ProcessFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        Return retRes
    End Function

    Public Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesListInternal)
    End Function

    Public Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFilesInternal)
    End Function

    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        ' Only the extraction procedure is described, with p7m as its sole source type; any other
        ' procedure ID returns rc_UnsupportedFeature.
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ExtractEmbeddedFiles
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)
                dataExchange.srcFilesList.Add(ITaskProc.EFileType.p7m)
                Return ERetCode.rc_Ok
            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
    End Function

End Class
