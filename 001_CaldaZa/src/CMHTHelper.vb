''' <summary>
''' Reads what Word needs to open an MHT file.
''' </summary>
Friend Class CMHTHelper

    ''' <summary>
    ''' The code page of the first charset the MIME headers name (Word's MsoEncoding takes code
    ''' page numbers, e.g. 65001 for UTF-8), or -1 when none is named or known.
    ''' </summary>
    Public Shared Function GetFileEncoding(ByVal sFile As String) As Integer
        Try
            Dim buf(65535) As Char
            Dim nRead As Integer
            Using sr As New IO.StreamReader(sFile, Text.Encoding.ASCII)
                nRead = sr.ReadBlock(buf, 0, buf.Length)
            End Using
            Dim m = Text.RegularExpressions.Regex.Match(New String(buf, 0, nRead), "charset\s*=\s*[""']?([\w\-\.:]+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If m.Success Then Return Text.Encoding.GetEncoding(m.Groups(1).Value).CodePage
        Catch ex As Exception
        End Try
        Return -1
    End Function

End Class
