''' <summary>
''' Makes sure a source file can be opened for reading, substituting a private copy when it cannot.
''' The constructor runs PrepareSourceFile and, when a copy was made, rewrites the caller's ByRef
''' path and remembers the copy so Dispose deletes it; the original file is never removed.
''' Construction throws when the file is missing or cannot be copied, so code using the instance
''' always holds a usable path.
''' </summary>
Class CSrcFileKeeper : Implements IDisposable

    ''' <summary>
    ''' Set only when a copy replaced the original; while it is Nothing, Dispose leaves the file
    ''' system alone.
    ''' </summary>
    Private sTempSrcFile As String = Nothing
    Private m_sLogFilePath As String = Nothing
    Private m_sHelperFolder As String = Nothing


    Public Sub New(ByRef sSrcFilePath As String, sLogFilePath As String, sHelperFolder As String)
        m_sLogFilePath = sLogFilePath
        m_sHelperFolder = sHelperFolder

        Dim sTempFile As String = sSrcFilePath

        Dim ret As ERetCode = PrepareSourceFile(sTempFile)
        If ret <> ERetCode.rc_Ok Then
            Throw New Exception("CSrcFileKeeper::PrepareSourceFile() failed! Error code: " & ret.ToString())
        Else
            ' A changed path is the only sign that PrepareSourceFile substituted a copy.
            If sTempFile <> sSrcFilePath Then
                sTempSrcFile = sTempFile
                sSrcFilePath = sTempFile 'change original source file
            End If
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not String.IsNullOrEmpty(sTempSrcFile) Then
            CFileTools.RemoveFile(sTempSrcFile)
        End If
    End Sub


    Private Function PrepareSourceFile(ByRef sFile As String) As ERetCode
        If Not CFileTools.IsFileExists(sFile) Then
            Return ERetCode.rc_FileNotFound
        End If
        ' An existing but unopenable file is copied into the helper folder under its own name and
        ' extension, made unique by CreateUnicueFileName, and sFile is redirected to that copy.
        If Not CFileTools.CanOpenFile(sFile, 1) Then
            CLogging.WarningMsgToLog(m_sLogFilePath, "CSrcFileKeeper::PrepareSourceFile('" & sFile & "') - unable to open file for reading")

            Dim sNewUnicueFilePath As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileNameExt(sFile)), False)
            If Not CFileTools.CopyFile(sFile, sNewUnicueFilePath) Then
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CSrcFileKeeper::PrepareSourceFile(...) is unable to copy file '" & sFile & "' to '" & sNewUnicueFilePath & "'")
                Return ERetCode.rc_WriteError
            End If

            sFile = sNewUnicueFilePath

            CLogging.WarningMsgToLog(m_sLogFilePath, "New source file path: " & sFile)
        End If

        Return ERetCode.rc_Ok
    End Function


End Class
