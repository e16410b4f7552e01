''' <summary>
''' Base of the helpers that print through CPrintersAbilities.Print: the state of the running
''' print job, the page setup of each page, and where a page, its watermark and marks go on the
''' sheet. Sizes are in 1/100 inch unless a name says PDF points.
''' </summary>
Friend MustInherit Class CPrintingBase
    Inherits CHelperCallbackBase

    Protected m_PrintersAbilities As CPrintersAbilities = Nothing
    Protected m_PrintSettings As ITaskProc.CPrintSettings = Nothing
    ''' <summary>The document pages to print, in printing order.</summary>
    Protected m_PRNpagesList As List(Of Integer) = Nothing
    Protected m_PRN_nActualPageNum As Integer = 0
    Protected m_PRN_nActualPagesListPos As Integer = 0
    Protected m_PRN_nProcessedPagesCounter As Integer = 0
    Protected m_PRN_nTotalPageNum As Integer = 0
    ''' <summary>Unprintable edges of the sheet of the current page.</summary>
    Protected m_fHardMarginXLeft As Single = 0
    Protected m_fHardMarginXRight As Single = 0
    Protected m_fHardMarginYTop As Single = 0
    Protected m_fHardMarginYBottom As Single = 0
    ''' <summary>Size of the current source page; set before InitPageSettings.</summary>
    Protected m_fSrcPageWidth As Single = 0
    Protected m_fSrcPageHeight As Single = 0
    Protected m_sOutFileExt As String = Nothing
    Protected m_sSrcFilePath As String = Nothing

    ''' <summary>Tray of each document page (index = page number - 1).</summary>
    Private m_PRNCustomTrayIDs As New List(Of Integer)
    Private m_fPaperWidth As Single = 0
    Private m_fPaperHeight As Single = 0

    ''' <summary>
    ''' Gives every page of the document the tray of the print settings.
    ''' </summary>
    Protected Sub FillCustomTrayIDForPages(ByVal nTotalPages As Integer)
        m_PRNCustomTrayIDs.Clear()
        For i As Integer = 1 To nTotalPages
            m_PRNCustomTrayIDs.Add(m_PrintSettings.nSourceTrayID)
        Next
    End Sub

    Protected Shared Function IsPagesCollageConfigured(ByVal ps As ITaskProc.CPrintSettings) As Boolean
        If IsNothing(ps) OrElse IsNothing(ps.PagesCollage) Then Return False
        Return ps.PagesCollage.nHorPagesOnTheSheet * ps.PagesCollage.nVerPagesOnTheSheet > 1
    End Function

    ''' <summary>
    ''' The font of a watermark, or Nothing when it draws nothing.
    ''' </summary>
    Protected Shared Function GetPNFont(ByVal wm As ITaskProc.CPrintTextWatermark) As Font
        If IsNothing(wm) OrElse wm.nFontSize <= 0 Then Return Nothing
        Return New Font(If(String.IsNullOrEmpty(wm.sFontName), "Arial", wm.sFontName), wm.nFontSize, GraphicsUnit.Point)
    End Function

    ''' <summary>
    ''' Page setup of page nPage: paper, orientation and tray; a source page wider than high prints
    ''' landscape when the settings leave the orientation to the document. Reads back the sheet's
    ''' hard margins.
    ''' </summary>
    Protected Sub InitPageSettings(ByVal ev As Printing.QueryPageSettingsEventArgs, ByVal nPage As Integer, ByVal sLogFilePath As String)
        Dim sPrinter As String = m_PrintSettings.sPrinterName
        Dim pgs As Printing.PageSettings = ev.PageSettings
        Try
            pgs.PaperSize = m_PrintersAbilities.GetPageSize(sPrinter, m_PrintSettings.nPaperSizeID)
            If m_PrintSettings.nPageOrientation = ITaskProc.EPageOrientation.Portrait OrElse m_PrintSettings.nPageOrientation = ITaskProc.EPageOrientation.Landscape Then
                pgs.Landscape = m_PrintersAbilities.GetLandscape(sPrinter, m_PrintSettings.nPageOrientation)
            ElseIf m_fSrcPageWidth > 0 AndAlso m_fSrcPageHeight > 0 Then
                pgs.Landscape = m_fSrcPageWidth > m_fSrcPageHeight
            End If
            If nPage >= 1 AndAlso nPage <= m_PRNCustomTrayIDs.Count Then
                pgs.PaperSource = m_PrintersAbilities.GetPaperSource(sPrinter, m_PRNCustomTrayIDs(nPage - 1))
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(sLogFilePath, "CPrintingBase::InitPageSettings(" & nPage & ") throws an exception: '" & ex.Message & "'")
        End Try

        ' The sheet is the paper turned as the page is; Mono's Bounds leaves out the margins.
        Dim rcBounds As New Rectangle(0, 0, If(pgs.Landscape, pgs.PaperSize.Height, pgs.PaperSize.Width), If(pgs.Landscape, pgs.PaperSize.Width, pgs.PaperSize.Height))
        Dim rcPrintable As RectangleF = pgs.PrintableArea
        ' A printer that reports no printable area (as under Mono) prints on the whole sheet.
        If rcPrintable.Width <= 0 OrElse rcPrintable.Height <= 0 Then rcPrintable = New RectangleF(0, 0, pgs.PaperSize.Width, pgs.PaperSize.Height)
        Dim fPrintableW As Single = If(pgs.Landscape, rcPrintable.Height, rcPrintable.Width)
        Dim fPrintableH As Single = If(pgs.Landscape, rcPrintable.Width, rcPrintable.Height)
        m_fPaperWidth = rcBounds.Width
        m_fPaperHeight = rcBounds.Height
        m_fHardMarginXLeft = pgs.HardMarginX
        m_fHardMarginYTop = pgs.HardMarginY
        m_fHardMarginXRight = Math.Max(0, rcBounds.Width - m_fHardMarginXLeft - fPrintableW)
        m_fHardMarginYBottom = Math.Max(0, rcBounds.Height - m_fHardMarginYTop - fPrintableH)
    End Sub

    ''' <summary>
    ''' Where the current page goes, in the printer's graphics (origin at the printable area):
    ''' rcMargins receives the page image, scaled by ps.nScaleMode and centred; rectNominal is the
    ''' whole sheet. For a page rotated by rot degrees, geom turns the drawing about the centre and
    ''' both rectangles are given before that turn.
    ''' </summary>
    Protected Shared Sub GetPagePrintingGeometry(ByVal rot As Integer,
                                                 ByRef rcMargins As RectangleF,
                                                 ByRef geom As Drawing2D.Matrix,
                                                 ByRef rectNominal As RectangleF,
                                                 ByRef pageRotate As Integer,
                                                 ByVal ps As ITaskProc.CPrintSettings,
                                                 ByVal hlp As CPrintingBase,
                                                 ByVal pa As CPrintersAbilities)
        pageRotate = CCommon.AngleTo360(rot)
        Dim bTurned As Boolean = (pageRotate = 90 OrElse pageRotate = 270)
        Dim fSrcW As Single = If(bTurned, hlp.m_fSrcPageHeight, hlp.m_fSrcPageWidth)
        Dim fSrcH As Single = If(bTurned, hlp.m_fSrcPageWidth, hlp.m_fSrcPageHeight)
        Dim fAreaW As Single = hlp.m_fPaperWidth - hlp.m_fHardMarginXLeft - hlp.m_fHardMarginXRight
        Dim fAreaH As Single = hlp.m_fPaperHeight - hlp.m_fHardMarginYTop - hlp.m_fHardMarginYBottom

        Dim fScale As Single = 1
        If fSrcW > 0 AndAlso fSrcH > 0 Then
            Dim fFit As Single = Math.Min(fAreaW / fSrcW, fAreaH / fSrcH)
            Select Case ps.nScaleMode
                Case ITaskProc.EScaleMode.Fit
                    fScale = fFit
                Case ITaskProc.EScaleMode.Shrink
                    fScale = Math.Min(1, fFit)
            End Select
        Else
            fSrcW = fAreaW
            fSrcH = fAreaH
        End If
        Dim fDstW As Single = fSrcW * fScale
        Dim fDstH As Single = fSrcH * fScale
        Dim center As New PointF(fAreaW / 2, fAreaH / 2)
        rectNominal = New RectangleF(-hlp.m_fHardMarginXLeft, -hlp.m_fHardMarginYTop, hlp.m_fPaperWidth, hlp.m_fPaperHeight)

        geom = Nothing
        If pageRotate = 0 Then
            rcMargins = New RectangleF(center.X - fDstW / 2, center.Y - fDstH / 2, fDstW, fDstH)
            Return
        End If
        If bTurned Then
            rcMargins = New RectangleF(center.X - fDstH / 2, center.Y - fDstW / 2, fDstH, fDstW)
        Else
            rcMargins = New RectangleF(center.X - fDstW / 2, center.Y - fDstH / 2, fDstW, fDstH)
        End If
        geom = New Drawing2D.Matrix()
        geom.RotateAt(pageRotate, center)
        ' The sheet rectangle is taken back through the turn, so that drawing it under geom lands
        ' on the sheet.
        Using inv As Drawing2D.Matrix = geom.Clone()
            inv.Invert()
            Dim pts() As PointF = {New PointF(rectNominal.Left, rectNominal.Top), New PointF(rectNominal.Right, rectNominal.Top),
                                   New PointF(rectNominal.Right, rectNominal.Bottom), New PointF(rectNominal.Left, rectNominal.Bottom)}
            inv.TransformPoints(pts)
            Dim xMin = pts.Min(Function(p) p.X), yMin = pts.Min(Function(p) p.Y)
            rectNominal = New RectangleF(xMin, yMin, pts.Max(Function(p) p.X) - xMin, pts.Max(Function(p) p.Y) - yMin)
        End Using
    End Sub

    ''' <summary>
    ''' Draws the watermark text of page nPage inside rect, kept off the hard margins.
    ''' </summary>
    Protected Sub DrawTextWatermark(ByVal gfx As Graphics, ByVal nPage As Integer, ByVal nPageCount As Integer, ByVal sSrcFilePath As String,
                                    ByVal wm As ITaskProc.CPrintTextWatermark, ByVal rect As RectangleF,
                                    ByVal mw As Utils.MacrosWrapper, ByVal hardMargins As ITaskProc.CPageMargins)
        Using font As Font = GetPNFont(wm)
            If IsNothing(font) Then Return
            ' The output format is known only from a job file.
            Dim genInfo As New CPathGeneratorInfo(ITaskProc.ExistingFileActions.CreateNewFile, sSrcFilePath, If(m_sOutFileExt, ""), nPage, "", nPageCount, "")
            Dim sText As String = CCommon.RenderWatermarkString(wm.sTemplate, genInfo, Nothing, If(IsNothing(mw), New Utils.MacrosWrapper, mw.Clone()))
            If String.IsNullOrEmpty(sText) Then Return

            Dim rc As New RectangleF(rect.Left + hardMargins.left, rect.Top + hardMargins.top,
                                     rect.Width - hardMargins.left - hardMargins.right, rect.Height - hardMargins.top - hardMargins.bottom)
            Dim size As SizeF = gfx.MeasureString(sText, font)
            Dim x As Single = rc.Left
            Dim y As Single = rc.Top
            Select Case wm.nHorPosition
                Case ITaskProc.EHAlign.Center
                    x = rc.Left + (rc.Width - size.Width) / 2
                Case ITaskProc.EHAlign.Right
                    x = rc.Right - size.Width
            End Select
            Select Case wm.nVertPosition
                Case ITaskProc.EVAlign.Center
                    y = rc.Top + (rc.Height - size.Height) / 2
                Case ITaskProc.EVAlign.Bottom
                    y = rc.Bottom - size.Height
            End Select
            gfx.DrawString(sText, font, If(wm.sbFontBrush, Brushes.Black), x, y)
        End Using
    End Sub

    ''' <summary>
    ''' Short lines outside each corner of rect, along its edges, to cut the sheet by.
    ''' </summary>
    Protected Shared Sub DrawCutMarks(ByVal gfx As Graphics, ByVal pen As Pen, ByVal rect As RectangleF)
        Const fLen As Single = 20
        Const fGap As Single = 5
        For Each x As Single In {rect.Left, rect.Right}
            For Each y As Single In {rect.Top, rect.Bottom}
                Dim dx As Single = If(x = rect.Left, -1, 1)
                Dim dy As Single = If(y = rect.Top, -1, 1)
                gfx.DrawLine(pen, x + dx * fGap, y, x + dx * (fGap + fLen), y)
                gfx.DrawLine(pen, x, y + dy * fGap, x, y + dy * (fGap + fLen))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sheet and cell sizes of a collage in PDF points: the sheet is the paper of the print
    ''' settings, framesBound the gap inside each cell's sides and lineSpacing the room above and
    ''' below it for the watermark line. False when the printer gives no paper or the grid is empty.
    ''' </summary>
    Protected Function GetCollageGeometryInPDFPoints(ByVal ps As ITaskProc.CPrintSettings,
                                                     ByRef newDocPageWidth As Decimal, ByRef newDocPageHeight As Decimal,
                                                     ByRef pageCellWidth As Decimal, ByRef pageCellHeight As Decimal,
                                                     ByRef framesBound As Decimal, ByRef lineSpacing As Decimal) As Boolean
        If Not IsPagesCollageConfigured(ps) Then Return False
        Dim paper As Printing.PaperSize = m_PrintersAbilities.GetPageSize(ps.sPrinterName, ps.nPaperSizeID)
        If IsNothing(paper) OrElse paper.Width <= 0 OrElse paper.Height <= 0 Then Return False
        Dim w As Decimal = CCommon.Points2PDF(paper.Width)
        Dim h As Decimal = CCommon.Points2PDF(paper.Height)
        If m_PrintersAbilities.GetLandscape(ps.sPrinterName, ps.nPageOrientation) Then
            newDocPageWidth = h
            newDocPageHeight = w
        Else
            newDocPageWidth = w
            newDocPageHeight = h
        End If
        pageCellWidth = newDocPageWidth / ps.PagesCollage.nHorPagesOnTheSheet
        pageCellHeight = newDocPageHeight / ps.PagesCollage.nVerPagesOnTheSheet
        framesBound = 2
        Dim wm = ps.PagesCollage.printTextWatermark
        lineSpacing = If(IsNothing(wm) OrElse wm.nFontSize <= 0, framesBound, wm.nFontSize + 1)
        Return True
    End Function

End Class
