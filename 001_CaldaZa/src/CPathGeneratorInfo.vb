''' <summary>
''' Holds the inputs for building an output file path: what to do with an existing file, the source
''' path, target extension, source page number and count, output folder and worksheet name. The
''' constructor strips every leading dot from the extension (".pdf" and "..pdf" give "pdf") and
''' turns alternate separators in the folder into the platform separator. Both arguments must not be
''' Nothing. Public fields set later skip this normalization.
''' </summary>
Friend Class CPathGeneratorInfo
    Public m_nOverwriteExistingFile As ITaskProc.ExistingFileActions = ITaskProc.ExistingFileActions.CreateNewFile
    Public m_sSrcFilePath As String = ""
    ''' <summary>File extension without '.'. For example: "pdf".</summary>
    Public m_sDstFileExt As String = ""
    Public m_nSrcPageNumber As Integer = 0
    Public m_sOutFolderPath As String = ""
    Public m_nSrcPagesQty As Integer = 0
    Public m_sWorksheetName As String = ""

    Public Sub New(Optional nOverwriteExistingFile As ITaskProc.ExistingFileActions = ITaskProc.ExistingFileActions.CreateNewFile, _
                Optional sSrcFilePath As String = "", _
                Optional sDstFileExt As String = "", _
                Optional nSrcPageNumber As Integer = 0, _
                Optional sOutFolderPath As String = "", _
                Optional nSrcPagesQty As Integer = 0, _
                Optional sWorksheetName As String = "")

        m_nOverwriteExistingFile = nOverwriteExistingFile
        m_sSrcFilePath = sSrcFilePath
        m_sDstFileExt = sDstFileExt.TrimStart("."c)
        m_nSrcPageNumber = nSrcPageNumber
        m_sOutFolderPath = sOutFolderPath.Replace(IO.Path.AltDirectorySeparatorChar, IO.Path.DirectorySeparatorChar)
        m_nSrcPagesQty = nSrcPagesQty
        m_sWorksheetName = sWorksheetName

    End Sub
End Class
