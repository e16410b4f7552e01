' Static helpers for file paths, names and copies, all measured against one 218-character path
' limit. Splitting a path into directory, name and extension looks only at backslashes, and
' CreateUnicueFileName, IsFileNameTooLong and GetProcessableDocumentFile build on those splitters.
' GetProcessableDocumentFile is the main flow. It returns the input path when that file opens and
' fits the limit. Otherwise it copies the file into a helper folder under a unique, length-trimmed
' name and clears Hidden and ReadOnly on the copy. Actual copy and delete work goes through
' LongFilePathIO, so paths past the usual Windows limit still work.
Imports System
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Class CFileTools

    ''' <summary>
    ''' Inclusive upper bound on a full path's length; every length check and name trimming in this
    ''' class uses it.
    ''' </summary>
    Const m_nMaxPathLen As Integer = 218

    Public Shared Function CombinePath(ByVal sPath1 As String, ByVal sPath2 As String) As String
        ' Either part being Nothing yields Nothing instead of an exception, and an empty first
        ' part skips the separator step; Path.Combine returns sPath2 alone when it is rooted.
        If (IsNothing(sPath1) Or IsNothing(sPath2)) Then Return Nothing

        If (sPath1.Any()) Then sPath1 = Utils.Func.AppendTrailingSlash(sPath1)

        Return System.IO.Path.Combine(sPath1, sPath2)
    End Function
    Public Shared Function ClearFileName(ByVal sSrcPath As String) As String
        ' Each listed character becomes a space, then outer spaces are trimmed, e.g.
        ' "~report?.doc" becomes " report .doc" and then "report .doc"; slashes are replaced too,
        ' so the input must be a bare name, not a path.
        Dim chBadSymbols() As Char = {"\", "/", ":", "*", "?", "<", ">", "|", Chr(34), ",", "~", "!"}
        Dim sDstPath As String = sSrcPath
        For Each ch In chBadSymbols
            sDstPath = sDstPath.Replace(ch, " ")
        Next
        Return (sDstPath.Trim(" "))
    End Function
    Public Shared Function GetProcessableFolder(sTmpDir As String, sHelperID As String) As String
        Dim sNewTmpDir As String = Nothing

        If IsNothing(sTmpDir) Then Return Nothing

        ' folder name must be unique!
        Do
            ' Retries with a new random suffix until no folder of that name exists, so an existing
            ' folder is not reused; the name is the helper ID, a dash and a random file name.
            sNewTmpDir = CFileTools.CombinePath(sTmpDir, sHelperID + "-" + Path.GetRandomFileName())
        Loop While (Utils.Func.FolderExists(sNewTmpDir))

        CFileTools.CreateFolder(sNewTmpDir)

        Return sNewTmpDir
    End Function
    Public Shared Sub CreateFolder(ByVal sFolderPath As String)
        ' Turns a False result from the helper into an exception that carries the folder path.
        If Not Utils.Func.CreateFolder(sFolderPath) Then
            Throw New Exception("CreateFolder() is unable to create folder '" + sFolderPath + "'")
        End If
    End Sub
    Public Shared Sub RemoveFolder(ByRef sFolderPath As String)
        ' delete input directory with all content
        If Directory.Exists(sFolderPath) Then
            Try
                ' Recursive delete of all content; any failure, such as a locked file, is
                ' swallowed here.
                Directory.Delete(sFolderPath, True)
            Catch ex As Exception

            End Try
        End If
        Directory.Exists(sFolderPath)
    End Sub
    Public Shared Function GetFileLength(ByVal sFilePath As String) As Long
        ' A missing file reports 0, the same as an empty file.
        If Not IsFileExists(sFilePath) Then Return 0

        Return FileLen(sFilePath)
    End Function
    Public Shared Function IsFileExists(ByVal sSrcPath As String) As Boolean
        If String.IsNullOrEmpty(sSrcPath) Then Return False

        Return Utils.Func.FileExists(sSrcPath)
    End Function
    Public Shared Function CanOpenFile(ByVal sSrcPath As String, ByVal nAccess As Integer) As Boolean
        Dim fsRead As FileStream = Nothing

        If Not CFileTools.IsFileExists(sSrcPath) Then Return False

        ' test read 
        Try
            ' A value of 1 tests read access, and 2 or 3 test write access by opening for writing;
            ' any other value leaves fsRead Nothing, so Close throws and the catch returns False.
            Select Case nAccess
                Case 1
                    fsRead = File.OpenRead(sSrcPath)
                Case 2, 3
                    fsRead = File.OpenWrite(sSrcPath)
            End Select
            fsRead.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function ValidatePathLength(ByVal sFile As String) As Boolean
        Return (sFile.Length <= m_nMaxPathLen)
    End Function
    Public Shared Function GetFileNameExt(ByVal sSrcPath As String) As String
        If String.IsNullOrEmpty(sSrcPath) Then Return Nothing

        ' Everything after the last backslash; with no backslash LastIndexOf gives -1 and the
        ' whole string comes back.
        Return (sSrcPath.Substring(sSrcPath.LastIndexOf("\") + 1))
    End Function
    Public Shared Function GetFileDirectory(ByVal sSrcPath As String) As String
        If String.IsNullOrEmpty(sSrcPath) Then Return ""

        ' Only the backslash counts as a separator, so "C:\a\b.txt" gives "C:\a" and a path
        ' without a backslash gives "".
        Dim nIdx As Integer = sSrcPath.LastIndexOf("\")
        If (nIdx < 0) Then Return ""

        Return (sSrcPath.Substring(0, nIdx))
    End Function
    Public Shared Function GetFileExt(ByVal sSrcPath As String) As String
        Dim nIdx As Integer

        If String.IsNullOrEmpty(sSrcPath) Then Return ""

        nIdx = sSrcPath.LastIndexOf("\")
        ' The directory is stripped first so that a dot in a folder name, as in "C:\v1.2\readme",
        ' is not taken as the extension.
        If nIdx >= 0 Then sSrcPath = sSrcPath.Substring(nIdx + 1)

        nIdx = sSrcPath.LastIndexOf(".")
        If nIdx < 0 Then Return ""

        ' The result keeps the dot: "C:\a\b.tar.gz" gives ".gz".
        Return (sSrcPath.Substring(nIdx))
    End Function
    Public Shared Function GetFileName(ByVal sSrcPath As String) As String
        Dim sFileName As String
        Dim nIdx As Integer

        sFileName = GetFileNameExt(sSrcPath)

        If String.IsNullOrEmpty(sFileName) Then Return ""

        nIdx = sFileName.LastIndexOf(".")
        If (nIdx < 0) Then Return (sFileName)

        ' Only the last extension is removed: "b.tar.gz" gives "b.tar".
        Return (sFileName.Substring(0, nIdx))
    End Function
    Public Shared Function IsFileNameTooLong(ByVal sSrcPath As String) As Boolean
        Dim sDir As String
        Dim sExt As String
        Dim sFile As String
        Dim nFileNameMaxLen As Integer

        ' total path length
        If (sSrcPath.Length > m_nMaxPathLen) Then Return (True)

        sDir = GetFileDirectory(sSrcPath)
        sExt = GetFileExt(sSrcPath)
        sFile = GetFileName(sSrcPath)

        ' available file name length
        nFileNameMaxLen = m_nMaxPathLen - (sDir.Length + 1 + sExt.Length)

        ' Room for the bare name is the limit minus directory, separator and extension, e.g. a
        ' 200-character directory with ".txt" leaves 218 - (200 + 1 + 4) = 13, so a 14-character
        ' name returns True.
        Return (sFile.Length > nFileNameMaxLen)
    End Function
    Public Shared Function CreateUnicueFileName(ByRef sSrcPath As String, Optional ByVal bCreateFile As Boolean = True) As String
        Dim sDir As String
        Dim sExt As String
        Dim sFile As String
        Dim nFileNameMaxLen As Integer
        Dim sDstPath As String
        Dim nDuplicateIdentifier As Integer
        Dim sDuplicateIdentifier As String

        ' The parameter is ByRef, so the caller's variable also ends up with backslashes.
        sSrcPath = sSrcPath.Replace("/", "\")

        sDir = GetFileDirectory(sSrcPath)
        sExt = GetFileExt(sSrcPath)
        sFile = GetFileName(sSrcPath)
        If (String.IsNullOrEmpty(sFile)) Then sFile = "noname"

        ' The target directory is made before a name is chosen; failure throws through
        ' CreateFolder.
        CreateFolder(sDir)

        ' available file name length
        nFileNameMaxLen = m_nMaxPathLen - (sDir.Length + 1 + sExt.Length)
        ' With no room for even one character of name, the call fails instead of producing an
        ' empty name.
        If (nFileNameMaxLen < 1) Then Throw New Exception("CreateUnicueFileName() is unable to create file in folder '" + sDir + "'. Full path length is more than 259 characters!")

        ' create unicue path for currect file name (add some mark if file with same name is exists)
        sDstPath = CFileTools.CombinePath(sDir, (sFile.Substring(0, Math.Min(sFile.Length, nFileNameMaxLen)) + sExt))
        ' The first try has no counter; the name was cut from its end to fit and the extension was
        ' kept whole.
        nDuplicateIdentifier = 1
        ' Each taken name moves to the next counter, e.g. for "C:\t\a.pdf" the tries are "a
        ' (1).pdf", "a (2).pdf" and so on; the name is recut each time because the counter text
        ' also takes room, down to an empty name if needed.
        While (CFileTools.IsFileExists(sDstPath))
            sDuplicateIdentifier = " (" & nDuplicateIdentifier & ")"
            nFileNameMaxLen = Math.Max(0, (m_nMaxPathLen - (sDir.Length + 1 + sDuplicateIdentifier.Length + sExt.Length)))
            sDstPath = CFileTools.CombinePath(sDir, (sFile.Substring(0, Math.Min(sFile.Length, nFileNameMaxLen)) + sDuplicateIdentifier + sExt))
            nDuplicateIdentifier = (nDuplicateIdentifier + 1)
        End While

        ' create file to check:
        ' - file name length
        ' - properly cleaned the file name
        If bCreateFile Then File.Create(sDstPath).Close()

        ' With bCreateFile the returned path already exists as an empty file, so a later call
        ' picks a different name.
        Return (sDstPath)
    End Function
    Public Shared Function RemoveAttribute(attributes As FileAttributes, attributesToRemove As FileAttributes) As FileAttributes
        ' Bitwise clear: Hidden Or ReadOnly with Hidden removed leaves ReadOnly.
        Return attributes And (Not attributesToRemove)
    End Function
    ' Output path could be:
    ' - input path: input file has changed properties and file name is perfect (short enough)
    ' - temporary path in sub folder of sHelperFolder: input file has been moved to hepler folder and renamed to cleaned short version 
    ' - nothing: some error managed
    ' Note: sHelperFolder could be nothing, if looks like input path is enough to proceed. Internal, limited file processing need to call this function.
    ' So, returns existing path or returns nothing.
    Public Shared Function GetProcessableDocumentFile(ByVal sFile As String, ByVal sHelperFolder As String, Optional ByVal nAccess As Integer = 1) As String
        Dim sDstFile As String
        Dim attrDst As FileAttributes
        Dim fPermissionIO As FileIOPermission

        Try
            ' input file must exists
            If Not CFileTools.IsFileExists(sFile) Then
                Throw New Exception("'" + sFile + "' not found.")
            End If

            ' limit input path - input file is good enough
            If CFileTools.CanOpenFile(sFile, nAccess) And CFileTools.ValidatePathLength(sFile) Then
                ' And does not short-circuit, so both checks run; a file passing both is used in
                ' place and no copy is made.
                Return sFile
            End If

            ' make cleaned copy of file in temp folder
            If IsNothing(sHelperFolder) Then Throw New Exception("GetProcessableDocumentFile() failed: invalid helper folder path")

            ' Only the name part is kept, so the copy lands directly in sHelperFolder; reaching
            ' this point with sHelperFolder Nothing has already thrown and led to Nothing.
            Dim sTmpFilename As String = CFileTools.GetFileNameExt(sFile)
            sDstFile = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(sHelperFolder, sTmpFilename))
            ' The copy goes through LongFilePathIO, so a source longer than the limit can still be
            ' read; a failure throws and the function returns Nothing.
            LongFilePathIO.CopyFile(sFile, sDstFile)

            attrDst = File.GetAttributes(sDstFile)

            ' Each attribute is cleared separately, and attrDst carries the first change into the
            ' second SetAttributes call.
            If (attrDst And FileAttributes.Hidden) = FileAttributes.Hidden Then
                attrDst = CFileTools.RemoveAttribute(attrDst, FileAttributes.Hidden)
                File.SetAttributes(sDstFile, attrDst)
            End If

            If (attrDst And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                attrDst = CFileTools.RemoveAttribute(attrDst, FileAttributes.ReadOnly)
                File.SetAttributes(sDstFile, attrDst)
            End If

            fPermissionIO = New FileIOPermission(FileIOPermissionAccess.Read Or FileIOPermissionAccess.Write, sDstFile)
            Try
                ' A SecurityException here is caught and ignored, so it does not change the
                ' returned path.
                fPermissionIO.Demand()
            Catch exSecurity As SecurityException

            End Try
        Catch ex As Exception
            ' Every failure, including a missing input file, maps to Nothing.
            Return Nothing
        End Try

        Return sDstFile
    End Function
    Public Shared Function IsFolderEmpty(ByVal sPath As String) As Boolean
        ' Files and subfolders both count; a missing folder makes EnumerateFileSystemEntries
        ' throw.
        Return Not Directory.EnumerateFileSystemEntries(sPath).Any()
    End Function
    Public Shared Sub ClearFolder(ByVal sPath As String)
        Dim fsEntries As IEnumerable(Of String)

        If Not Directory.Exists(sPath) Then Exit Sub

        fsEntries = Directory.EnumerateFileSystemEntries(sPath)
        ' Each entry goes through RemoveFile, which deletes only what IsFileExists accepts and
        ' reports True otherwise.
        For Each fsEntry In fsEntries
            CFileTools.RemoveFile(fsEntry)
        Next
    End Sub
    Public Shared Function RemoveFile(ByRef sFile As String) As Boolean
        ' A path that does not exist counts as already removed and returns True.
        If CFileTools.IsFileExists(sFile) Then Return LongFilePathIO.Delete(sFile)

        Return True
    End Function
    Public Shared Function CopyFile(ByRef sSrc As String, ByRef sDst As String) As Boolean
        If Not CFileTools.IsFileExists(sSrc) Then Return False
        ' A case-insensitive match means copying a file onto itself, so it returns True without
        ' touching the file.
        If String.Compare(sSrc, sDst, True) = 0 Then Return True
        ' The destination is cleared first; a failed delete stops with False, while a failed copy
        ' throws from LongFilePathIO.
        If Not RemoveFile(sDst) Then Return False
        LongFilePathIO.CopyFile(sSrc, sDst)
        Return True
    End Function
    Public Shared Function MoveFile(ByRef sSrc As String, ByRef sDst As String) As Boolean
        ' The source is deleted only after the copy succeeded, and the result is that delete's
        ' outcome.
        If Not CFileTools.CopyFile(sSrc, sDst) Then Return False
        Return RemoveFile(sSrc)
    End Function
End Class
