Friend Class CCOMHelper

    Public Shared Sub ReleaseCOMServer(ByRef appServer As Object)
        If Not IsNothing(appServer) Then
            If System.Runtime.InteropServices.Marshal.IsComObject(appServer) Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(appServer)
                ' All wrapper references are dropped, then collection and finalizers run so
                ' released COM objects are freed before returning.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                ' Non-COM objects are left as they are, and the caller's reference is kept.
                appServer = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' True for a non-null COM object, and where the platform has no COM (not Windows) for any
    ''' non-null object, such as the .NET object that CreateObject made.
    ''' </summary>
    Public Shared Function ValidateObject(x As Object) As Boolean
        If IsNothing(x) Then Return False
        Return System.Runtime.InteropServices.Marshal.IsComObject(x) OrElse Environment.OSVersion.Platform <> PlatformID.Win32NT
    End Function

    Public Delegate Function FileProcessingFunc(ByRef myDoc As Object, ByRef dataExchange As ITaskProc.CDataExchange) As ERetCode

End Class
