''' <summary>
''' Windows API functions used for long paths (\\?\) and for hiding an application window. Off
''' Windows the file functions work through System.IO on the path the \\?\ form stands for, and
''' there are no windows to find.
''' </summary>
Friend Class CWINAPI

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Structure WIN32_FIND_DATAW
        Public dwFileAttributes As UInteger
        Public ftCreationTime As Runtime.InteropServices.ComTypes.FILETIME
        Public ftLastAccessTime As Runtime.InteropServices.ComTypes.FILETIME
        Public ftLastWriteTime As Runtime.InteropServices.ComTypes.FILETIME
        Public nFileSizeHigh As UInteger
        Public nFileSizeLow As UInteger
        Public dwReserved0 As UInteger
        Public dwReserved1 As UInteger
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)>
        Public cFileName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=14)>
        Public cAlternateFileName As String
    End Structure

    Private Shared ReadOnly m_bWindows As Boolean = (Environment.OSVersion.Platform = PlatformID.Win32NT)
    Private Shared m_nLastError As UInteger = 0

    Private Shared Function LocalPath(ByVal sPath As String) As String
        If sPath.StartsWith("\\?\UNC\") Then sPath = "\\" & sPath.Substring(8)
        If sPath.StartsWith("\\?\") Then sPath = sPath.Substring(4)
        Return sPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

    Public Shared Function FindFirstFileW(ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATAW) As IntPtr
        If m_bWindows Then Return NativeMethods.FindFirstFileW(lpFileName, lpFindFileData)
        Dim sPath As String = LocalPath(lpFileName)
        If Not (IO.File.Exists(sPath) OrElse IO.Directory.Exists(sPath)) Then Return New IntPtr(-1)
        lpFindFileData.cFileName = IO.Path.GetFileName(sPath)
        Return New IntPtr(1)
    End Function

    Public Shared Function FindClose(ByVal hFindFile As IntPtr) As Boolean
        If m_bWindows Then Return NativeMethods.FindClose(hFindFile)
        Return True
    End Function

    Public Shared Function CopyFileW(ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Boolean) As Boolean
        If m_bWindows Then Return NativeMethods.CopyFileW(lpExistingFileName, lpNewFileName, bFailIfExists)
        Try
            IO.File.Copy(LocalPath(lpExistingFileName), LocalPath(lpNewFileName), Not bFailIfExists)
            Return True
        Catch ex As Exception
            m_nLastError = CUInt(Runtime.InteropServices.Marshal.GetHRForException(ex) And &HFFFF)
            Return False
        End Try
    End Function

    Public Shared Function DeleteFileW(ByVal lpFileName As String) As Boolean
        If m_bWindows Then Return NativeMethods.DeleteFileW(lpFileName)
        Try
            IO.File.Delete(LocalPath(lpFileName))
            Return True
        Catch ex As Exception
            m_nLastError = CUInt(Runtime.InteropServices.Marshal.GetHRForException(ex) And &HFFFF)
            Return False
        End Try
    End Function

    Public Shared Function GetLastError() As UInteger
        If m_bWindows Then Return CUInt(Runtime.InteropServices.Marshal.GetLastWin32Error())
        Return m_nLastError
    End Function

    Public Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
        If m_bWindows Then Return NativeMethods.FindWindow(lpClassName, lpWindowName)
        Return IntPtr.Zero
    End Function

    Public Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
        If m_bWindows Then Return NativeMethods.ShowWindow(hWnd, nCmdShow)
        Return False
    End Function

    Private Class NativeMethods
        <Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
        Public Shared Function FindFirstFileW(ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATAW) As IntPtr
        End Function

        <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
        Public Shared Function FindClose(ByVal hFindFile As IntPtr) As Boolean
        End Function

        <Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
        Public Shared Function CopyFileW(ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Boolean) As Boolean
        End Function

        <Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
        Public Shared Function DeleteFileW(ByVal lpFileName As String) As Boolean
        End Function

        <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
        Public Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
        End Function

        <Runtime.InteropServices.DllImport("user32.dll")>
        Public Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
        End Function
    End Class

End Class
