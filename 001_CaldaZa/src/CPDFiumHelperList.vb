''' <summary>
''' The PDFium helper registered for lists of files (EHelperID.PatagamesPdfiumList).
''' </summary>
Friend Class CPDFiumHelperList
    Inherits CPDFiumHelper

    Public Sub New(ByVal sHelperFolder As String, ByVal cb As ITaskProc.TPCallback, ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
        MyBase.New(sHelperFolder, cb, sLogFilePath, pa)
    End Sub

End Class
