' Reads printer details through the native spooler API and through a PrinterSettings object, and
' switches which printer is the system default. The constructor records the current default
' printer and, if a name is given, makes that printer the default. Dispose puts the recorded
' default back, so callers should create an instance, query it, then dispose it. The page queries
' share one PrinterSettings object and point it at each requested printer in turn.
Imports System.ComponentModel
Imports System.Printing
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing

Friend Class CPrinterInfo
    Implements IDisposable

    ''' <summary>
    ''' Returns nonzero on success. GetPrinterInfo calls it twice: first to learn the buffer size,
    ''' then to fill the buffer.
    ''' </summary>
    Public Declare Function GetPrinter Lib "winspool.drv" Alias "GetPrinterW" (
        ByVal hPrinter As IntPtr, ByVal Level As Int32, ByVal pPrinter As IntPtr, ByVal cbBuf As Int32, ByRef pcbNeeded As Int32) As Integer
    ''' <summary>
    ''' SetLastError lets GetLastWin32Error report why the open failed.
    ''' </summary>
    <DllImport("winspool.drv", EntryPoint:="OpenPrinterA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function OpenPrinter(
           ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", EntryPoint:="ClosePrinter", ExactSpelling:=True, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function ClosePrinter(
        ByVal hPrinter As IntPtr) As Boolean
    End Function
    Public Declare Function winspool_SetDefaultPrinter Lib "winspool.drv" Alias "SetDefaultPrinterA" (
            ByVal pszPrinter As String) As Boolean


    ''' <summary>
    ''' The field order must match the native level-2 structure, because PtrToStructure reads the
    ''' buffer by position.
    ''' </summary>
    Private Structure PRINTER_INFO_2
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pServerName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pPrinterName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pShareName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pPortName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pDriverName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pComment As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pLocation As String
        Public pDevMode As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pSepFile As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pPrintProcessor As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pDatatype As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pParameters As String
        Public pSecurityDescriptor As IntPtr
        Public Attributes As Integer
        Public Priority As Integer
        Public DefaultPriority As Integer
        Public StartTime As Integer
        Public UntilTime As Integer
        Public Status As Integer
        Public cJobs As Integer
        Public AveragePPM As Integer
    End Structure

    ''' <summary>
    ''' Shared by every page-settings query. Dispose sets it to Nothing, so those queries cannot be
    ''' used after Dispose.
    ''' </summary>
    Private m_PS As PrinterSettings = Nothing
    ''' <summary>
    ''' Nothing when no valid default printer existed at construction.
    ''' </summary>
    Private m_sOldDefaultPrinter As String = Nothing
    Enum PageOrientation As Integer
        Portright = 0
        Landscape
    End Enum
    Sub New(Optional sPrinter As String = Nothing)
        m_PS = New PrinterSettings
        m_sOldDefaultPrinter = GetDefaultPrinterName()
        If Not String.IsNullOrEmpty(sPrinter) Then SetDefaultPrinter(sPrinter)
    End Sub

    ''' <summary>
    ''' If no default was recorded, SetDefaultPrinter returns False and the current default is left
    ''' unchanged.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SetDefaultPrinter(m_sOldDefaultPrinter)
        m_PS = Nothing
    End Sub

    ''' <summary>
    ''' Throws Win32Exception if the printer cannot be opened or its data cannot be read. On the
    ''' read-failure path the buffer is freed and the handle closed before the throw.
    ''' </summary>
    Private Function GetPrinterInfo(ByRef sPrinterName As String) As PRINTER_INFO_2

        Dim hdlPrinter As IntPtr
        Dim pPrinterInformation As IntPtr
        Dim ReturnCode As Boolean
        Dim BytesNeeded As Int32
        Dim VProposedPrinter As PRINTER_INFO_2

        ReturnCode = OpenPrinter(sPrinterName, hdlPrinter, IntPtr.Zero)
        If ReturnCode = False Then
            Throw New Win32Exception(Marshal.GetLastWin32Error)
        End If
        ' The buffer here is empty, so the return value is ignored and the call serves only to set
        ' BytesNeeded.
        GetPrinter(hdlPrinter, 2, IntPtr.Zero, 0, BytesNeeded)
        pPrinterInformation = Marshal.AllocHGlobal(BytesNeeded)
        If GetPrinter(hdlPrinter, 2, pPrinterInformation, BytesNeeded, BytesNeeded) = 0 Then
            Dim iError As Integer = Marshal.GetLastWin32Error
            Marshal.FreeHGlobal(pPrinterInformation)
            ClosePrinter(hdlPrinter)
            Throw New Win32Exception(iError)
        End If
        ' The marshalled strings become managed copies, so the result stays valid after the buffer
        ' is freed.
        VProposedPrinter = CType(Marshal.PtrToStructure(pPrinterInformation, GetType(PRINTER_INFO_2)), PRINTER_INFO_2)
        Marshal.FreeHGlobal(pPrinterInformation)
        ClosePrinter(hdlPrinter)
        Return VProposedPrinter
    End Function
    Public Function GetPrinterPortName(ByRef sPrinterName As String) As String
        Return GetPrinterInfo(sPrinterName).pPortName
    End Function
    Public Function GetPrinterDriverName(ByRef sPrinterName As String) As String
        Return GetPrinterInfo(sPrinterName).pDriverName
    End Function
    ''' <summary>
    ''' Setting PrinterName retargets the shared settings, so the returned defaults belong to that
    ''' printer.
    ''' </summary>
    Public Function GetPageSettings(ByRef sPrinterName As String) As PageSettings
        m_PS.PrinterName = sPrinterName
        Return m_PS.DefaultPageSettings
    End Function

    Public Function GetSelectedPaperWidth( _
                ByRef sPrinterName As String) As Decimal

        Dim m_PageSettings As PageSettings

        m_PageSettings = GetPageSettings(sPrinterName)
        ' PaperSize is in hundredths of an inch, so a width of 850 gives 8.5 inches.
        Return CType((m_PageSettings.PaperSize.Width / 100), Decimal)

    End Function
    Public Function GetSelectedPaperHeight( _
             ByRef sPrinterName As String) As Decimal
        Dim m_PageSettings As PageSettings
        m_PageSettings = GetPageSettings(sPrinterName)
        Return CType((m_PageSettings.PaperSize.Height / 100), Decimal)
    End Function

    ''' <summary>
    ''' 72 points per inch times 20 twips per point gives 1440 twips per inch. For example, 8.5
    ''' inches gives 12240.
    ''' </summary>
    Public Function InchesToTwips(ByVal inches As Decimal) As Integer
        Return (CType((inches * 72D * 20D), Int32))
    End Function
    Public Function GetPaperOrientation(ByRef sPrinterName As String) As PageOrientation
        If GetPageSettings(sPrinterName).Landscape Then
            Return PageOrientation.Landscape
        Else
            Return PageOrientation.Portright
        End If
    End Function
    ''' <summary>
    ''' Returns Nothing, never an empty string, when the settings are invalid or the name is blank.
    ''' </summary>
    Public Function GetDefaultPrinterName() As String
        Dim prdDefaultPrinter As PrintDocument = New PrintDocument()
        Dim sPrinterName As String = Nothing
        If prdDefaultPrinter.PrinterSettings.IsValid Then
            sPrinterName = prdDefaultPrinter.PrinterSettings.PrinterName
        End If
        If (IsNothing(sPrinterName)) Then
            Return Nothing
        Else
            If sPrinterName.Length = 0 Then
                Return Nothing
            Else
                Return sPrinterName
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns False for a null or empty name and True at once if that printer is already the
    ''' default. Otherwise it first tries the WScript.Network COM object and discards any error. It
    ''' then always calls the spooler function and returns that result.
    ''' </summary>
    Public Function SetDefaultPrinter(ByRef sPrinter As String) As Boolean
        If String.IsNullOrEmpty(sPrinter) Then Return False
        ' Empty names were rejected above, so a Nothing default never matches here.
        If GetDefaultPrinterName() = sPrinter Then Return True
        Try
            Dim objWshNetwork As Object = CreateObject("WScript.Network")
            If Not IsNothing(objWshNetwork) Then
                objWshNetwork.SetDefaultPrinter(sPrinter)
            End If

        Catch ex As Exception
        End Try
        Return winspool_SetDefaultPrinter(sPrinter)
    End Function
    ''' <summary>
    ''' Copies each installed printer name into a new collection in enumeration order.
    ''' </summary>
    Public Function GetInstalledPrinters() As Specialized.StringCollection
        Dim vCol As New Specialized.StringCollection
        Dim vPrinter As Object
        For Each vPrinter In PrinterSettings.InstalledPrinters()
            vCol.Add(vPrinter)
        Next
        Return vCol
    End Function
End Class
