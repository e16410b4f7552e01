' Wraps Win32 wide-character file calls from CWINAPI so that paths longer than the usual limit can
' be checked, copied and deleted. Each call first rewrites its path into the \\?\ form with
' GetLongWin32Path.
Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Security

Friend Class LongFilePathIO

    Public Shared Function IsValidHandle(ByRef h As IntPtr) As Boolean
        ' A failed FindFirstFileW returns INVALID_HANDLE_VALUE, which is -1, so only a negative
        ' value counts as invalid.
        Return (h.ToInt64() >= 0)
    End Function
    Public Shared Function GetLongWin32Path(sPath As String) As String
        Dim sWinAPIPath As String

        If String.IsNullOrEmpty(sPath) Then Return ""

        ' make sure the path delimiter is "\", not "/"
        sPath = sPath.Replace("/"c, "\"c)

        ' Examples: "C:\x" becomes "\\?\C:\x", "\\srv\share\x" becomes "\\?\UNC\srv\share\x", and
        ' an already prefixed path is kept as is.
        If sPath.StartsWith("\\?\") Then
            ' sPath = "\\?\C:\verylongpath"
            sWinAPIPath = sPath
        Else
            ' \\?\ - is for long path. By default there is 259 symbols limit
            If sPath.StartsWith("\\") Then
                ' sPath = "\\myserver\verylongpath"
                sWinAPIPath = "\\?\UNC\" + sPath.Substring(2, sPath.Length - 2)
            Else
                ' sPath = "C:\verylongpath"
                sWinAPIPath = "\\?\" + sPath
            End If
        End If

        Return sWinAPIPath
    End Function
    Public Shared Function PathExists(ByRef sPath As String) As Boolean
        Dim findData As New CWINAPI.WIN32_FIND_DATAW()

        Dim h As IntPtr = CWINAPI.FindFirstFileW(LongFilePathIO.GetLongWin32Path(sPath), findData)
        If Not LongFilePathIO.IsValidHandle(h) Then
            Return False
        End If
        ' The search handle is closed at once; only the success of the search matters.
        CWINAPI.FindClose(h)
        Return True
    End Function
    Public Shared Sub CopyFile(ByRef src As String, ByRef dst As String)
        ' Passing False for bFailIfExists lets an existing destination be overwritten; a failure
        ' throws with the Win32 error code.
        If Not CWINAPI.CopyFileW(LongFilePathIO.GetLongWin32Path(src), LongFilePathIO.GetLongWin32Path(dst), False) Then
            Throw New Exception(
                "CopyFile() is unable to copy file '" + src + "' to '" + dst + "'. " +
                "GetLastError() = " + CWINAPI.GetLastError().ToString()
            )
        End If
    End Sub
    Public Shared Function Delete(ByRef sPath As String) As Boolean
        Return CWINAPI.DeleteFileW(LongFilePathIO.GetLongWin32Path(sPath))
    End Function
End Class
