''' <summary>
''' OCR through Patagames.Ocr, made only when the global settings turn OCR on. Like the OCR parts
''' of CPDFiumCommon, the engine is built only with the OCR compile constant; without it the
''' helper answers rc_UnsupportedFeature.
''' </summary>
Friend Class CPatagamesOCRHelper
    Inherits CHelperCallbackBase

    Private m_sHelperFolder As String = Nothing
    Private m_PDFHelper As CHelperBase = Nothing
    Private m_sLogFilePath As String = Nothing

    Public Sub New(ByVal sHelperFolder As String, ByVal pdfHelper As CHelperBase, ByVal cb As ITaskProc.TPCallback, ByVal sLogFilePath As String)
        m_sHelperFolder = sHelperFolder
        m_PDFHelper = pdfHelper
        m_Callback = cb
        m_sLogFilePath = sLogFilePath
    End Sub

    Public Function OCRFile(ByRef dataExchange As ITaskProc.OCR_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        CLogging.WarningMsgToLog(m_sLogFilePath, "CPatagamesOCRHelper::OCRFile(): built without OCR")
        Return ERetCode.rc_UnsupportedFeature
    End Function

End Class
