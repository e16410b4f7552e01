''' <summary>
''' What each printer can do (duplex, paper sizes, trays, resolutions), read once a print session
''' and kept by printer name until ReleaseSession. Ids below 0 keep the printer's own setting.
''' </summary>
Friend Class CPrintersAbilities
    Implements IDisposable

    Private m_Sessions As New Dictionary(Of String, Printing.PrinterSettings)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Sessions.Clear()
    End Sub

    ''' <summary>
    ''' The next request for this printer reads its abilities again.
    ''' </summary>
    Public Sub ReleaseSession(ByVal sPrinterName As String)
        If IsNothing(sPrinterName) Then Return
        m_Sessions.Remove(sPrinterName)
    End Sub

    Private Function GetPrinterSettings(ByVal sPrinterName As String) As Printing.PrinterSettings
        Dim ps As Printing.PrinterSettings = Nothing
        Dim sKey As String = If(sPrinterName, "")
        If Not m_Sessions.TryGetValue(sKey, ps) Then
            ps = New Printing.PrinterSettings()
            If Not String.IsNullOrEmpty(sPrinterName) Then ps.PrinterName = sPrinterName
            m_Sessions.Add(sKey, ps)
        End If
        Return ps
    End Function

    ''' <summary>
    ''' 0 is simplex, a negative mode the printer's own; a printer that can't duplex prints simplex.
    ''' </summary>
    Public Function GetDuplex(ByVal sPrinterName As String, ByVal nDuplexMode As ITaskProc.EDuplexMode) As Printing.Duplex
        Dim ps = GetPrinterSettings(sPrinterName)
        If nDuplexMode < 0 Then Return If(ps.Duplex = Printing.Duplex.Default, Printing.Duplex.Simplex, ps.Duplex)
        If nDuplexMode = 0 OrElse Not ps.CanDuplex Then Return Printing.Duplex.Simplex
        Return CType(nDuplexMode, Printing.Duplex)
    End Function

    Public Function GetLandscape(ByVal sPrinterName As String, ByVal nOrientation As ITaskProc.EPageOrientation) As Boolean
        Select Case nOrientation
            Case ITaskProc.EPageOrientation.Portrait
                Return False
            Case ITaskProc.EPageOrientation.Landscape
                Return True
        End Select
        Return GetPrinterSettings(sPrinterName).DefaultPageSettings.Landscape
    End Function

    ''' <summary>Paper by RawKind.</summary>
    Public Function GetPageSize(ByVal sPrinterName As String, ByVal nPaperSizeID As Integer) As Printing.PaperSize
        Dim ps = GetPrinterSettings(sPrinterName)
        If nPaperSizeID >= 0 Then
            For Each p As Printing.PaperSize In ps.PaperSizes
                If p.RawKind = nPaperSizeID Then Return p
            Next
        End If
        Return ps.DefaultPageSettings.PaperSize
    End Function

    ''' <summary>Tray by RawKind.</summary>
    Public Function GetPaperSource(ByVal sPrinterName As String, ByVal nSourceTrayID As Integer) As Printing.PaperSource
        Dim ps = GetPrinterSettings(sPrinterName)
        If nSourceTrayID >= 0 Then
            For Each s As Printing.PaperSource In ps.PaperSources
                If s.RawKind = nSourceTrayID Then Return s
            Next
        End If
        Return ps.DefaultPageSettings.PaperSource
    End Function

    ''' <summary>
    ''' A resolution kind (Draft -1 to High -4) or dpi; another id keeps the printer's own.
    ''' </summary>
    Public Function GetResolution(ByVal sPrinterName As String, ByVal nResolutionID As Integer) As Printing.PrinterResolution
        Dim ps = GetPrinterSettings(sPrinterName)
        For Each r As Printing.PrinterResolution In ps.PrinterResolutions
            If (nResolutionID < 0 AndAlso r.Kind = nResolutionID) OrElse (nResolutionID > 0 AndAlso r.Kind = Printing.PrinterResolutionKind.Custom AndAlso r.X = nResolutionID) Then Return r
        Next
        Return ps.DefaultPageSettings.PrinterResolution
    End Function

    ''' <summary>
    ''' Prints one document to the printer of the settings; the handlers draw its pages.
    ''' </summary>
    Public Sub Print(ByVal settings As ITaskProc.CPrintSettings, ByVal sDocName As String,
                     ByVal qpsHandler As Printing.QueryPageSettingsEventHandler, ByVal ppHandler As Printing.PrintPageEventHandler,
                     ByVal sLogFilePath As String)
        Dim sPrinter As String = settings.sPrinterName
        Using doc As New Printing.PrintDocument()
            doc.DocumentName = sDocName
            doc.PrintController = New Printing.StandardPrintController()
            With doc.PrinterSettings
                If Not String.IsNullOrEmpty(sPrinter) Then .PrinterName = sPrinter
                .Copies = CShort(Math.Max(1, settings.nCopies))
                .Collate = CBool(settings.nCollate)
                .Duplex = GetDuplex(sPrinter, settings.nDuplexMode)
            End With
            With doc.DefaultPageSettings
                .Landscape = GetLandscape(sPrinter, settings.nPageOrientation)
                .PaperSize = GetPageSize(sPrinter, settings.nPaperSizeID)
                .PaperSource = GetPaperSource(sPrinter, settings.nSourceTrayID)
                .PrinterResolution = GetResolution(sPrinter, settings.nResolutionID)
                If settings.nColorMode = ITaskProc.EPrinterColorMode.Grayscale Then .Color = False
            End With
            CLogging.SpannedMsgToLog(sLogFilePath, "CPrintersAbilities::Print('" & sDocName & "') to '" & doc.PrinterSettings.PrinterName & "'")
            If Not IsNothing(qpsHandler) Then AddHandler doc.QueryPageSettings, qpsHandler
            AddHandler doc.PrintPage, ppHandler
            doc.Print()
        End Using
    End Sub

End Class
