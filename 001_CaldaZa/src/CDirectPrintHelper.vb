' Sends PostScript, ZPL and PCL files unchanged to a named printer through the print spooler.
' FillHelperInfo advertises these three source types for the Print procedure only. PrintFile
' checks the print settings and the file, then hands the raw bytes to
' Utils.PrinterWrapper.PrintRawData, and each failure gets its own return code.
Imports CaldaZa.CLogging
Imports CaldaZa.CFileTools
Imports System.Drawing

''' <summary>
''' Printing ps, zpl, pcl files directly via print spooler
''' </summary>
''' <remarks></remarks>
Public Class CDirectPrintHelper
    Implements IDisposable

    Private m_sLogFilePath As String = Nothing

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Sub New(ByVal sLogFilePath As String)
        m_sLogFilePath = sLogFilePath
    End Sub

#Region "ITaskProcHandler"
    ''' <summary>
    ''' Checks run in this order: copies, printer name, page range, file length. The first one that
    ''' fails decides the code. The page range is only checked for presence and is not passed on,
    ''' and ls is not read.
    ''' </summary>
    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDirectPrintHelper::PrintFile() entry point")

        If dataExchange.PrintSettings.nCopies < 1 Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
            Return ERetCode.rc_InvalidParameter
        End If

        If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: Invalid printer name")
            Return ERetCode.rc_InvalidParameter
        End If

        If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then
            Return ERetCode.rc_EmptyRange
        End If

        ' A zero or negative length rejects an empty file before PrintRawData is ever called.
        If GetFileLength(dataExchange.sFile) <= 0 Then
            Return ERetCode.rc_InvalidFileSize
        End If

        Dim sErrorMessage As String = ""
        ' PrintRawData receives the copy count itself. On failure it fills sErrorMessage, which is
        ' logged before rc_PrinterError is returned.
        If Not Utils.PrinterWrapper.PrintRawData(dataExchange.PrintSettings.sPrinterName, dataExchange.sFile, dataExchange.PrintSettings.nCopies, sErrorMessage) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: " & sErrorMessage)
            Return ERetCode.rc_PrinterError
        End If

        Return ERetCode.rc_Ok
    End Function

    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.Print
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)({ITaskProc.EFileType.Ps, _
                                                                              ITaskProc.EFileType.Zpl, _
                                                                              ITaskProc.EFileType.Pcl})
                Return ERetCode.rc_Ok

            Case Else
                Return ERetCode.rc_UnsupportedFeature

        End Select

    End Function

#End Region
End Class
