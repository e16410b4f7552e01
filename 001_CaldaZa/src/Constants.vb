Public Class Constants
    Public Const sSrcPwdSign As String = "{*SrcPwd}"
    ''' <summary>
    ''' Page-range keywords matched as text; "last" stands for the final page rather than a number.
    ''' </summary>
    Public Const sAllPages As String = "all"
    Public Const sLatestPage As String = "last"

    'Общие
    Public Const nTimeoutDefault As Integer = 600000

    'Константы: Word
    Public Const msoFalse As Integer = 0
    ''' <summary>
    ''' True is -1 here, not 1, as in VB and COM booleans; passing 1 would not mean msoTrue.
    ''' </summary>
    Public Const msoTrue As Integer = -1
    Public Const msoFeatureInstallNone As Integer = 0
    Public Const msoAutomationSecurityLow As Integer = 1
    Public Const msoAutomationSecurityByUI As Integer = 2
    Public Const msoAutomationSecurityForceDisable As Integer = 3
    Public Const msoFileValidationSkip As Integer = 1
    ''' <summary>
    ''' These are Windows code page numbers, e.g. 65001 for UTF-8 and 1251 for Cyrillic.
    ''' </summary>
    Public Const msoEncodingUTF8 As Integer = 65001
    Public Const msoEncodingKOI8R As Integer = 20866
    Public Const msoEncodingUSASCII As Integer = 20127
    Public Const msoEncodingCyrillic As Integer = 1251
    Public Const msoEncodingWestern As Integer = 1252
    ''' <summary>
    ''' Both Word values are 0 but belong to different settings, so neither can stand in for the
    ''' other.
    ''' </summary>
    Public Const wdAlertsNone As Integer = 0
    Public Const wdDoNotSaveChanges As Integer = 0
    Public Const wdStatisticPages As Integer = 2
    Public Const wdPrintRangeOfPages As Integer = 4
    Public Const wdPrintWholeDocument As Integer = 0
    Public Const wdOrientLandscape As Integer = 1
    Public Const wdOrientPortrait As Integer = 0
    ''' <summary>
    ''' The same PDF or XPS choice has a different number in each host: PDF is 17 in Word, 2 in
    ''' PowerPoint and Publisher, 1 in Visio, 0 in Project and Excel. Never reuse one host's
    ''' constant for another.
    ''' </summary>
    Public Const wdExportFormatPDF As Integer = 17
    Public Const wdExportFormatXPS As Integer = 18
    Public Const wdExportOptimizeForPrint As Integer = 0
    Public Const wdExportAllDocument As Integer = 0
    Public Const wdExportFromTo As Integer = 3
    Public Const wdExportCreateWordBookmarks As Integer = 2
    Public Const wdExportDocumentContent As Integer = 0
    Public Const wdExportDocumentWithMarkup As Integer = 7
    Public Const wdExportOptimizeForOnScreen As Integer = 1
    Public Const wdExportCreateNoBookmarks As Integer = 0
    Public Const wdFormatDocumentDefault As Integer = 16
    Public Const wdPrintAllPages As Integer = 0
    Public Const wdPrintEvenPagesOnly As Integer = 2
    Public Const wdPrintOddPagesOnly As Integer = 1
    Public Const wdGoToPage As Integer = 1
    Public Const wdGoToAbsolute As Integer = 1

    'Константы: Powerpoint
    Public Const ppAlertsNone As Integer = 1
    ''' <summary>
    ''' PowerPoint numbers its alerts and window states differently from Word, so Word's values do
    ''' not carry over.
    ''' </summary>
    Public Const ppWindowMinimized As Integer = 2
    Public Const ppFixedFormatTypeXPS As Integer = 1
    Public Const ppFixedFormatTypePDF As Integer = 2
    Public Const ppFixedFormatIntentPrint As Integer = 2
    Public Const ppPrintSlideRange As Integer = 4
    ''' <summary>
    ''' The members are not in numeric order; only the values matter, and they must match
    ''' PowerPoint's own numbering.
    ''' </summary>
    Public Enum PpPrintOutputType
        ppPrintOutputFourSlideHandouts = 8
        ppPrintOutputNineSlideHandouts = 9
        ppPrintOutputNotesPages = 5
        ppPrintOutputOneSlideHandouts = 10
        ppPrintOutputOutline = 6
        ppPrintOutputSixSlideHandouts = 4
        ppPrintOutputSlides = 1
        ppPrintOutputThreeSlideHandouts = 3
        ppPrintOutputTwoSlideHandouts = 2
    End Enum
    Public Enum PpPrintColorType
        ppPrintColor = 1
        ppPrintBlackAndWhite = 2
        ppPrintPureBlackAndWhite = 3
    End Enum

    'Константы: Publisher
    Public Const pbDoNotSaveChanges As Integer = 3
    ''' <summary>
    ''' Publisher numbers differ from Word's for the same ideas, e.g. not saving is 3 here.
    ''' </summary>
    Public Const pbFixedFormatTypeXPS As Integer = 1
    Public Const pbFixedFormatTypePDF As Integer = 2
    Public Const pbFileRTF As Integer = 6
    Public Const pbFileUnicodeText As Integer = 9
    Public Const pbIntentPrinting As Integer = 3
    Public Const pbPrintStyleDefault As Integer = 0

    'Константы: Visio
    Public Const visOpenRO As Integer = 2 'Флаг открытия только в режиме для чтения
    ''' <summary>
    ''' These are bit flags meant to be combined with Or. For example, 2 Or 8 Or 64 Or 128 gives
    ''' 202, opening read-only, unlisted, hidden and with macros off.
    ''' </summary>
    Public Const visOpenDontList As Integer = 8 'Не добавлять файл в список результатов последнего использования
    Public Const visOpenMacrosDisabled As Integer = 128 'Не запускать макросы при открытии документа
    Public Const visOpenHidden As Integer = 64 'Не показывать документ в открытом состоянии
    Public Const visFixedFormatPDF As Integer = 1
    Public Const visFixedFormatXPS As Integer = 2
    Public Const visPrintAll As Integer = 0
    Public Const visPrintFromTo As Integer = 1
    Public Const visDocExIntentPrint As Integer = 1

    'Константы: Project
    Public Const projDoNotSave As Integer = 0
    ''' <summary>
    ''' Not saving is 0 in Project, while Outlook's discard on close is 1.
    ''' </summary>
    Public Const projPoolReadOnly As Integer = 1
    Public Const projPDF As Integer = 0
    Public Const projXPS As Integer = 1
    Public Const projPaperDefault As Integer = 0

    'Константы: Outlook
    Public Const olDOC As Integer = 4
    Public Const olDiscard As Integer = 1

    'Константы: Excel
    Public Enum XlPaperSize
        xlPaperLetter = 1 'Letter 8 1/2 x 11 in
        xlPaperLetterSmall = 2 'Letter Small 8 1/2 x 11 in
        xlPaperTabloid = 3 'Tabloid 11 x 17 in
        xlPaperLedger = 4 'Ledger 17 x 11 in
        xlPaperLegal = 5 'Legal 8 1/2 x 14 in
        xlPaperStatement = 6 'Statement 5 1/2 x 8 1/2 in
        xlPaperExecutive = 7 'Executive 7 1/4 x 10 1/2 in
        xlPaperA3 = 8 'A3 297 x 420 mm
        xlPaperA4 = 9 'A4 210 x 297 mm
        xlPaperA4Small = 10 'A4 Small 210 x 297 mm
        xlPaperA5 = 11 'A5 148 x 210 mm
        xlPaperB4 = 12 'B4 250 x 354 mm
        xlPaperB5 = 13 'B5 182 x 257 mm
        xlPaperFolio = 14 'Folio 8 1/2 x 13 in
        xlPaperQuarto = 15 'Quarto 215 x 275 mm
        xlPaper10x14 = 16 '10 x 14 in
        xlPaper11x17 = 17 '11 x 17 in
        xlPaperNote = 18 'Note 8 1/2 x 11 in
        xlPaperEnvelope9 = 19 'Envelope #9 3 7/8 x 8 7/8
        xlPaperEnvelope10 = 20 'Envelope #10 4 1/8 x 9 1/2
        xlPaperEnvelope11 = 21 'Envelope #11 4 1/2 x 10 3/8
        xlPaperEnvelope12 = 22 'Envelope #12 4 3/4 x 11
        xlPaperEnvelope14 = 23 'Envelope #14 5 x 11 1/2
        xlPaperCsheet = 24 'C size sheet
        xlPaperDsheet = 25 'D size sheet
        xlPaperEsheet = 26 'E size sheet
        xlPaperEnvelopeDL = 27 'Envelope DL 110 x 220 mm
        xlPaperEnvelopeC5 = 28 'Envelope C5 162 x 229 mm
        xlPaperEnvelopeC3 = 29 'Envelope C3 324 x 458 mm
        xlPaperEnvelopeC4 = 30 'Envelope C4 229 x 324 mm
        xlPaperEnvelopeC6 = 31 'Envelope C6 114 x 162 mm
        xlPaperEnvelopeC65 = 32 'Envelope C65 114 x 229 mm
        xlPaperEnvelopeB4 = 33 'Envelope B4 250 x 353 mm
        xlPaperEnvelopeB5 = 34 'Envelope B5 176 x 250 mm
        xlPaperEnvelopeB6 = 35 'Envelope B6 176 x 125 mm
        xlPaperEnvelopeItaly = 36 'Envelope 110 x 230 mm
        xlPaperEnvelopeMonarch = 37 'Envelope Monarch 3.875 x 7.5 in
        xlPaperEnvelopePersonal = 38 'Envelope 3 5/8 x 6 1/2 in
        xlPaperFanfoldUS = 39 'U.S. Standard Fanfold 14 7/8 x 11 in
        xlPaperFanfoldStdGerman = 40 'German Standard Fanfold 8 1/2 x 12 in
        xlPaperFanfoldLegalGerman = 41 'German Legal Fanfold 8 1/2 x 13 in
        ''' <summary>
        ''' The sequence jumps from 41 to 256 here, and xlError is -1, so no member can be treated
        ''' as a contiguous index.
        ''' </summary>
        xlPaperUser = 256 'User-defined
        xlError = -1
    End Enum
    Public Const xlTypePDF As Integer = 0 'PDF files
    Public Const xlTypeXPS As Integer = 1 'XPS files
    ''' <summary>
    ''' The file format comes from this number, not from the extension: 56 writes XLS and 51 writes
    ''' XLSX.
    ''' </summary>
    Public Const xlTypeXLS As Integer = 56 'Файл XLS
    Public Const xlTypeXLSX As Integer = 51 'Книга Excel (XLSX)
    Public Const xlUnicodeText As Integer = 42 'Текст Unicode
    Public Const xlQualityStandard As Integer = 0 'Стандартное
    ''' <summary>
    ''' A visible sheet is -1, the same True value as msoTrue.
    ''' </summary>
    Public Const xlSheetVisible As Integer = -1 'Visible worksheet.
    Public Const xlLandscape As Integer = 2 'Landscape orientation
    Public Const xlPortrait As Integer = 1 'Портретная
    '   Таблица
    Public Const exDefaultWorksheet As String = "*default*" 'Активный лист, обрабатываемый по умолчанию
    ''' <summary>
    ''' The asterisks set these keywords apart from sAllPages "all"; the two sets are separate and
    ''' must not be swapped.
    ''' </summary>
    Public Const exAllWorksheets As String = "*all*" 'Все листы в документе

    'Константы: SolidWorks
    Public Const swDocDRAWING As Integer = 3 'Чертеж
    ''' <summary>
    ''' The document types are declared out of numeric order; part is 1, assembly 2, drawing 3.
    ''' </summary>
    Public Const swDocPART As Integer = 1 'Деталь
    Public Const swDocASSEMBLY As Integer = 2 'Сборка
    '   Открытие документа KВ
    Public Const swOpenDocOptions_Silent As Integer = 1 'Open a document silently, without automatic resolution of missing references, or the Missing References dialog box.
    '   Параметр экспорта данных
    Public Const swExportPdfData As Integer = 1 'Экспорт только в формат pdf
    '   Сохранить все в текущей версии
    Public Const swSaveAsCurrentVersion As Integer = 0
    '   Query visibility state of SaveAs:
    Public Const swSaveAsOptions_Silent As Integer = 1 'Save a file silently without user input
    '   Export Data
    Public Const swExportData_ExportAllSheets As Integer = 1 'включает в себя все листы (по количеству имеющихся в КД)
    ''' <summary>
    ''' Exporting only the active sheet uses 2, while all sheets uses 1.
    ''' </summary>
    Public Const swExportData_ExportCurrentSheet As Integer = 2 'экспортирует лист, который активизирован в КД (= 2). 
    Public Const swExportData_ExportSpecifiedSheets As Integer = 3 'экспортирует только заданные листы по имени Parameters(0) (= 3), при этом параметр Parameters(0) должен быть передан в виде набора наименований листов, разделенных символом “?”, в виде: 
    '“<sheet_name1>?<sheet_name2>?…?<sheet_name_n>”

    'Константы: CorelDRAW
    Public Const corelStartupDoNothing As Integer = 6 ' Do nothing (default).
    Public Const spDiscardChanges As Integer = 2     ' Discard changes when closing file.

End Class
