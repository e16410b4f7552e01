' Counts the pages of an image file by reading its frame count through the ABCpdf XImage class,
' then derives the number of paper sheets from the page range, duplex mode and printer. The
' printer capabilities given to the constructor are used for the sheet count. The license is
' installed lazily on the first count call.
Imports Microsoft.VisualBasic
Imports FCUtils


Class CABCImageHelper
    Implements IDisposable

    ''' <summary>
    ''' Set after the first install attempt even if it fails, so a failed install is never retried.
    ''' </summary>
    Private m_bInitialized As Boolean = False
    Public m_PrintersAbilities As CPrintersAbilities = Nothing


    'Exceptions ARE handled inside:
    Public Sub New(ByVal pa As CPrintersAbilities)
        m_PrintersAbilities = pa
    End Sub 'New


    'Exceptions ARE handled inside:
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub 'Dispose


    Private Sub SetLicense()
        If Not m_bInitialized Then
            ' A failed install is only written to the console, and page counting still proceeds.
            If Not WebSupergoo.ABCpdf10.XSettings.InstallLicense(CABCHelper.m_sLicenseKey) Then
                Console.WriteLine("Sub New(): XSettings.InstallLicense(...) failed!")
            End If
        End If
        m_bInitialized = True
    End Sub 'SetLicense


    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal sLogFilePath As String) As ERetCode

        SetLicense()
        ' Cleared first so that a failed load leaves zero pages.
        dataExchange.nPages = 0

        Try
            Using ch As New WebSupergoo.ABCpdf10.XImage
                ch.SetFile(dataExchange.sFile)
                dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(ch.FrameCount, dataExchange.sPageRange, 1)
                dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
                Return ERetCode.rc_Ok
            End Using
        Catch e As Exception
            CLogging.ErrorMsgToLog(sLogFilePath, "CABCImageHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & e.Message & "'")
        End Try

        ' Reached only when loading or counting throws, because the success path returns inside
        ' the Using block.
        Return ERetCode.rc_FileLoadingFailed
    End Function 'CalculateTotalPagesQuantity


    ''' <summary>
    ''' Always succeeds and leaves both arguments untouched.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode

        Return ERetCode.rc_Ok
    End Function 'FillHelperInfo

End Class 'CABCImageHelper
