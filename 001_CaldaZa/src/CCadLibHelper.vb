' Converts DXF and DWG drawings to PDF and counts their pages. Each public entry point stores its
' loading settings and then calls ProcessFile, which registers font folders, resets the progress
' data, reads the drawing into a DxfModel, runs one internal worker on it and always disposes the
' model. For conversion, Export2PDF picks layouts from the "CAD.WorksheetName" setting and writes
' one or several PDF files. For each layout, AddLayoutToPdfExporter works out a paper size and a
' transform before drawing one page. While a page is drawn, the exporter calls ReportProgress,
' which reports at a limited rate and can cancel the drawing.
Imports System.Drawing.Printing
Imports WW.Cad
Imports WW.Cad.Base
Imports WW.Cad.Drawing
Imports WW.Cad.IO
Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports WW.Cad.Model.Objects
Imports WW.Cad.Model.Tables
Imports WW.Math
Imports WW.Math.Geometry

Friend Class CCadLibHelper
    Inherits CHelperCallbackBase
    ''' <summary>
    ''' Settings of the current call; each public entry point assigns this before ProcessFile runs,
    ''' because Initialize and the export code read it.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Time of the last progress report, used by ReportProgress to limit how often it reports; it
    ''' starts at construction time, so the first report waits 1.5 s from then.
    ''' </summary>
    Private m_cbLastCall As Date = Now

    ''' <summary>
    ''' Printer data passed to CCommon.GetPaperSheetsQuantity when sheet counts are computed.
    ''' </summary>
    Public m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' Colour page counting, embedded files and combining are not handled by this helper; these
    ''' overrides return rc_UnsupportedFeature and leave their arguments untouched.
    ''' </summary>
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    ''' <summary>
    ''' Nothing is held between calls, since each model is disposed in CloseDoc at the end of
    ''' ProcessFile.
    ''' </summary>
    Public Overrides Sub Dispose()
    End Sub

    ''' <summary>
    ''' Keeps the log path, the progress callback and the printer data for the lifetime of the
    ''' helper.
    ''' </summary>
    Public Sub New(ByVal sLogFilePath As String, ByVal cb As ITaskProc.TPCallback, ByVal pa As CPrintersAbilities)
        Me.m_sLogFilePath = sLogFilePath
        Me.m_Callback = cb
        Me.m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' The model is passed ByRef so that the caller's variable is set to Nothing after disposal;
    ''' any exception is logged instead of thrown, so closing cannot change the result of the call.
    ''' </summary>
    Private Sub CloseDoc(ByRef myModel As DxfModel)
        If IsNothing(myModel) = False Then
            Try
                myModel.Dispose()
                ' A full collection followed by waiting for finalizers runs before the method
                ' returns, so objects freed by Dispose are collected now rather than later.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                myModel = Nothing
            Catch ex As Exception
                CLogging.ErrorMsgToLog(Me.m_sLogFilePath, "CCadLibHelper::CloseDoc() throws an exception: '" & ex.Message & "'")
            End Try
        End If
    End Sub

    Private Sub Initialize()
        ' The SHX loaders are set on the DxfModel type, not on one model, so clearing them first
        ' stops folders from earlier calls from piling up and affecting later files.
        DxfModel.ClearShxFontFileLoaders()

        Dim dirs As Object

        ' append new font file loaders into the beginning using custom folders
        If IsNothing(Me.m_LoadingSettings) = False Then
            dirs = Me.m_LoadingSettings.GetValue("CAD.FontsFolders")
            If IsNothing(dirs) = False Then
                CLogging.SpannedMsgToLog(Me.m_sLogFilePath, "CCadLibHelper::Initialize(): list of shx font folders:")
                ' The "CAD.FontsFolders" value must be enumerable; each item is passed to the
                ' lookup unchanged and written to the log with CStr.
                For Each dir As Object In CType(dirs, System.Collections.IEnumerable)
                    DxfModel.AddShxLookupDirectories(dir)
                    CLogging.SpannedMsgToLog(Me.m_sLogFilePath, CStr(dir))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' myModel is cleared first, so on failure the caller gets Nothing along with
    ''' rc_FileLoadingFailed, and the reason is written to the log.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef myModel As DxfModel) As ERetCode
        myModel = Nothing

        Try
            myModel = CadReader.Read(sFile)
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(Me.m_sLogFilePath, "CCadLibHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        ' WHAT: returned on failure
        Return ERetCode.rc_FileLoadingFailed
    End Function

    ''' <summary>
    ''' Scales a size down, keeping its aspect, until neither side exceeds 20000; smaller sizes are
    ''' kept as they are. Example: 50000 x 30000 gives dMax 2.5 and a result of 20000 x 12000, while
    ''' 1169.29 x 826.77 gives dMax 1 and a result of 1169 x 827.
    ''' </summary>
    Private Function GetPaperSize(ByVal w As Decimal, ByVal h As Decimal) As PaperSize
        Dim w100 As Decimal = w / 20000
        Dim h100 As Decimal = h / 20000
        Dim dMax As Decimal = Math.Max(w100, h100)

        If dMax < 1 Then
            dMax = 1
        End If

        Dim dw As Decimal = w / dMax
        Dim dh As Decimal = h / dMax

        ' A new GUID is used as the name, so every result is a distinct custom size;
        ' Convert.ToInt32 rounds halves to the nearest even number.
        Return New PaperSize(Guid.NewGuid.ToString, Convert.ToInt32(dw), Convert.ToInt32(dh))
    End Function

    ''' <summary>
    ''' Searches the paper sizes of the default PrinterSettings for the given kind and returns the
    ''' first entry of that list when none matches.
    ''' </summary>
    Private Function PaperKind2PaperSize(ByVal kd As PaperKind) As PaperSize
        Dim printDoc As New PrinterSettings

        For Each ps As PaperSize In printDoc.PaperSizes
            If ps.Kind = kd Then
                Return ps
            End If
        Next

        Return printDoc.PaperSizes(0)
    End Function

    ''' <summary>
    ''' Scales the drawing size up or down so that it fills the limit paper, with the longer side of
    ''' the limit used along the drawing's longer side.
    ''' </summary>
    Private Function GetPaperSize(ByVal w As Decimal, ByVal h As Decimal, ByVal paperSizeLimit As PaperSize) As PaperSize
        Dim longSide As Decimal = 0
        Dim shortSide As Decimal = 0

        ' For w > h, w is divided by the larger side of the limit; otherwise w is divided by the
        ' smaller one. Example: 400 x 200 with an 850 x 1100 limit gives 1100 and 850, then dw
        ' 0.364 and dh 0.235.
        If w > h Then
            longSide = Math.Max(paperSizeLimit.Width, paperSizeLimit.Height)
            shortSide = Math.Min(paperSizeLimit.Width, paperSizeLimit.Height)
        Else
            shortSide = Math.Max(paperSizeLimit.Width, paperSizeLimit.Height)
            longSide = Math.Min(paperSizeLimit.Width, paperSizeLimit.Height)
        End If

        Dim dw As Decimal = w / longSide
        Dim dh As Decimal = h / shortSide
        ' Dividing by the larger ratio makes sure both sides fit. In the example, dMax 0.364 gives
        ' a paper of 1100 x 550, where the width meets the limit and the height stays inside it.
        Dim dMax As Decimal = Math.Max(dw, dh)

        Dim dPaperW As Decimal = w / dMax
        Dim dPaperH As Decimal = h / dMax

        Return New PaperSize(Guid.NewGuid.ToString, Convert.ToInt32(dPaperW), Convert.ToInt32(dPaperH))
    End Function

    ''' <summary>
    ''' Ties a PdfExporter to the stream it writes to, so that a Using block ends the document and
    ''' then closes the file.
    ''' </summary>
    Public Class MyPDFExporter
        Implements IDisposable

        Private m_strm As System.IO.FileStream = Nothing
        Private m_pdfExporter As PdfExporter = Nothing

        Public Sub New(ByVal strm As System.IO.FileStream, Optional ByVal bEmbedFonts As Boolean = True)
            Me.m_strm = strm
            Me.m_pdfExporter = New PdfExporter(Me.m_strm) With {.EmbedFonts = bEmbedFonts}
        End Sub

        ''' <summary>
        ''' The document must be ended while the stream is still open, so EndDocument runs before
        ''' the stream is disposed.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            Me.m_pdfExporter.EndDocument()
            Me.m_strm.Dispose()
        End Sub

        Public Function GetExporterInstance() As PdfExporter
            Return Me.m_pdfExporter
        End Function

    End Class

    ''' <summary>
    ''' Draws one layout, or the model space, as a page. It returns True when a page was drawn and
    ''' False when the layout is skipped, is empty or fails; callers count the True results as
    ''' pages.
    ''' </summary>
    Private Function AddLayoutToPdfExporter(ByVal exporter As PdfExporter, ByVal cfg As GraphicsConfig, ByVal myModel As DxfModel, ByVal myModelView As DxfView, ByVal myLayout As DxfLayout) As Boolean
        ' When the page-start callback returns False, the method returns True without drawing, so
        ' callers still count a page.
        If StartPageCallback(Me.m_Callback, Me.m_cbData, 1) = False Then
            Return True
        End If
        ' WHAT: decide what object we want to check (model view or selected layout)
        Dim bounds As Bounds3D = Nothing
        Dim targetPaperSize As PaperSize = Nothing
        Dim bModelView As Boolean = False

        ' A missing layout or a layout that is not paper space sends the method down the
        ' model-space path.
        If IsNothing(myLayout) OrElse myLayout.PaperSpace = False Then
            ' WHAT: model space must be processed
            If CType(Me.m_LoadingSettings.GetValue("CAD.SkipModelView"), Boolean) Then
                Return False
            End If

            ' WHAT: get model bounds to create the new BestLayout object
            Dim bc As New BoundsCalculator
            ' In model space, the extents of all the drawing's content give the bounds; missing
            ' bounds or zero width or height skip the page.
            bc.GetBounds(myModel)
            bounds = bc.Bounds
            If bounds.Initialized = False Then
                ' WHAT: there is no data to export
                Return False
            ElseIf bounds.Delta.X = 0 Or bounds.Delta.Y = 0 Then
                ' WHAT: data is displayed as a straight line
                Return False
            End If

            ' WHAT: check plot unit requirements
            Try
                Dim pu As PlotPaperUnits = CType(myLayout, DxfPlotSettings).PlotPaperUnits

                If pu <> PlotPaperUnits.Inches Then
                End If
            Catch ex As Exception
            End Try

            ' Nothing earlier in this branch sets targetPaperSize, so the model-space page size
            ' always comes from the "CAD.PaperSizeLimit" setting, scaled to the aspect of the
            ' drawing.
            If IsNothing(targetPaperSize) Then
                targetPaperSize = GetPaperSize(bounds.Delta.X, bounds.Delta.Y, CType(Me.m_LoadingSettings.GetValue("CAD.PaperSizeLimit"), PaperSize))
            End If

            ' Every call from Export2PDF passes Nothing for the view, so those calls use the
            ' scale-transform branch further down.
            bModelView = IsNothing(myModelView) = False
        Else
            ' WHAT: paper space is the target
            Dim bd As Bounds2D = myLayout.GetPlotAreaBounds(AddressOf DxfLayout.DefaultGetEffectivePlotArea)

            ' In paper space, the page comes from the plot area of the layout; a missing area or
            ' one with zero width or height skips the page.
            If bd.Initialized = False Then
                Return False
            ElseIf bd.Delta.X = 0 Or bd.Delta.Y = 0 Then
                Return False
            End If

            bounds = New Bounds3D
            Dim dScale As Double = 1

            ' A custom plot scale is applied only when bit 16 of the layout flags is clear, the
            ' plot area is LayoutInformation, and both numerator and denominator are non-zero;
            ' otherwise the scale stays 1.
            If (CType(myLayout, DxfPlotSettings).PlotLayoutFlags And 16) = 0 AndAlso CType(myLayout, DxfPlotSettings).PlotArea = PlotArea.LayoutInformation AndAlso CType(myLayout, DxfPlotSettings).CustomPrintScaleNumerator <> 0 AndAlso CType(myLayout, DxfPlotSettings).CustomPrintScaleDenominator <> 0 Then
                dScale = CType(myLayout, DxfPlotSettings).CustomPrintScaleNumerator / CType(myLayout, DxfPlotSettings).CustomPrintScaleDenominator
            End If

            ' The 2D plot area is divided by the scale and stored as 3D bounds. Example: a scale
            ' of 1/2 doubles the area, so a 297 x 210 area becomes 594 x 420.
            bounds.Update(CType(CType(CType(bd.Min, Vector2D) / dScale, Vector3D), WW.Math.Point3D))
            bounds.Update(CType(CType(CType(bd.Max, Vector2D) / dScale, Vector3D), WW.Math.Point3D))

            ' WHAT: check plot unit requirements
            Try
                Dim pa As PlotArea = CType(myLayout, DxfPlotSettings).PlotArea

                ' Only Window and LayoutInformation plot areas take the size straight from the
                ' plot area; other areas, or a failure here, fall back to the limit-based size
                ' below.
                If pa = PlotArea.Window OrElse pa = PlotArea.LayoutInformation Then
                    Select Case CType(myLayout, DxfPlotSettings).PlotPaperUnits
                        Case PlotPaperUnits.Inches
                            ' The area is in inches, so multiplying by 100 gives the hundredths of
                            ' an inch used by PaperSize; 11 x 8.5 becomes 1100 x 850.
                            targetPaperSize = GetPaperSize(bounds.Delta.X * 100, bounds.Delta.Y * 100)

                        Case PlotPaperUnits.Millimeters
                            ' Millimetres are converted through 25.4 per inch; a 297 x 210 area
                            ' gives 1169.29 x 826.77, which GetPaperSize rounds to 1169 x 827.
                            targetPaperSize = GetPaperSize(bounds.Delta.X * 100 / 25.4, bounds.Delta.Y * 100 / 25.4)
                    End Select
                End If

            Catch ex As Exception
            End Try

            If IsNothing(targetPaperSize) Then
                targetPaperSize = GetPaperSize(bounds.Delta.X, bounds.Delta.Y, CType(Me.m_LoadingSettings.GetValue("CAD.PaperSizeLimit"), PaperSize))
            End If

        End If

        If IsNothing(targetPaperSize) Then
            Return False
        End If

        ' WHAT: we have calculated paper size from lineweights info. Last step is a drawing.
        ' WHAT: paper size in points
        Dim w, h As Decimal
        ' PaperSize is measured in hundredths of an inch, so w and h are inches here, and later
        ' multiplying by 72 turns them into PDF points.
        w = targetPaperSize.Width / 100
        h = targetPaperSize.Height / 100
        Dim dScale2 As Double = 0
        Dim mtScale As WW.Math.Matrix4D = Nothing
        ' Margins are divided by 100 and multiplied by 72 in the same way as the paper size, so
        ' they are in the same hundredths-of-an-inch unit.
        Dim margins As ITaskProc.CPageMargins = CType(Me.m_LoadingSettings.GetValue("CAD.PageMargins"), ITaskProc.CPageMargins)

        ' WHAT: we must draw using the ModelView object
        If bModelView Then
            ' WHAT: adjust paths to the target paper sizes
            mtScale = myModelView.GetMappingTransform(New WW.Math.Geometry.Rectangle2D(Convert.ToDouble(margins.left) / 100 * 72, Convert.ToDouble(margins.top) / 100 * 72, (Convert.ToDouble(w) - Convert.ToDouble(margins.right) / 100) * 72, (Convert.ToDouble(h) - Convert.ToDouble(margins.bottom) / 100) * 72), False)
            ' No separate scale is given in the model-view branch, so dScale2 is marked NaN.
            dScale2 = Double.NaN
        Else
            ' The top-centre of the drawing bounds (refA) and the page rectangle inside the
            ' margins (refAA to refAB) are given as points in points units; refB sits at half the
            ' page width and the page height less the bottom margin.
            Dim refA As New Point3D(bounds.Center.X, bounds.Corner2.Y, 0)
            Dim refAA As New Point3D(New Vector3D(Convert.ToDouble(margins.left) / 100, Convert.ToDouble(margins.top) / 100, 0) * 72)
            Dim refAB As New Point3D(New Vector3D(Convert.ToDouble(w) - Convert.ToDouble(margins.right) / 100, Convert.ToDouble(h) - Convert.ToDouble(margins.bottom) / 100, 0) * 72)
            Dim refB As New Point3D(New Vector3D(Convert.ToDouble(w) / 2, Convert.ToDouble(h) - Convert.ToDouble(margins.bottom) / 100, 0) * 72)
            mtScale = DxfUtil.GetScaleTransform(bounds.Corner1, bounds.Corner2, refA, refAA, refAB, refB, dScale2)
        End If

        Try
            ' WHAT: export Model View to the PDF assigning the requested paper size
            If myLayout Is Nothing OrElse myLayout.PaperSpace = False Then
                exporter.DrawPage(myModel, cfg, mtScale, targetPaperSize, AddressOf ReportProgress)
            Else
                ' WHAT: export Paper Layout to the PDF assigning the requested paper size
                exporter.DrawPage(myModel, cfg, mtScale, dScale2, myLayout, Nothing, targetPaperSize, AddressOf ReportProgress)
            End If

            Return True
        Catch ex As Exception
            CLogging.ErrorMsgToLog(Me.m_sLogFilePath, "CCadLibHelper::AddLayoutToPdfExporter() throws an exception: '" & ex.Message & "'")
        End Try

        ' WHAT: returned on failure
        Return False
    End Function

    ''' <summary>
    ''' Called by the exporter while a page is drawn; it forwards an Alive stage to the callback and
    ''' cancels the drawing when the callback returns False.
    ''' </summary>
    Private Sub ReportProgress(ByVal sender As Object, ByVal e As ProgressEventArgs)
        If IsNothing(Me.m_Callback) = False Then
            ' Reports are limited to one every 1.5 s; calls that arrive sooner return at once and
            ' cannot cancel anything.
            If (Now - Me.m_cbLastCall).TotalMilliseconds < 1500 Then
                Return
            End If

            Me.m_cbLastCall = Now
            Me.m_cbData.ps = ITaskProc.CDataCallback.EProcStage.Alive
            If CallbackHandler(Me.m_Callback, Me.m_cbData) = False Then
                e.Cancel()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes PDF output for the layouts chosen by "CAD.WorksheetName". Each file that gets pages
    ''' is added to saOutFilesList with its length, and files without pages are deleted. The result
    ''' is rc_Ok only when at least one page was drawn, apart from the early returns taken when
    ''' GenerateFilePath reports False.
    ''' </summary>
    Private Function Export2PDF(ByVal myModel As DxfModel, ByVal dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        CLogging.SpannedMsgToLog(Me.m_sLogFilePath, "CCadLibHelper::Export2PDF() entry point")

        If IsNothing(myModel) Then
            Return ERetCode.rc_Error
        End If

        Dim sExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        Dim nTotalFilesCreated As Integer = 0
        Dim vSplitWorksheets As Object = Me.m_LoadingSettings.GetValue("CAD.SplitWorksheets")
        Dim sSettings As ITaskProc.CPDFSaveSettings = CType(dataExchange.SaveSettings, ITaskProc.CPDFSaveSettings)

        Try
            ' The shared white-background preset is cloned, so the changes below affect only this
            ' export.
            Dim cfg As GraphicsConfig = CType(GraphicsConfig.WhiteBackgroundCorrectForBackColor.Clone(), GraphicsConfig)
            cfg.DisplayLineTypeElementShapes = True
            cfg.TryDrawingTextAsText = True

            ' For grey-scale output, all entities are drawn black on white.
            If sSettings.bGrayScale Then
                cfg.FixedForegroundColor = New WW.Drawing.ArgbColor(0, 0, 0)
                cfg.BackColor = New WW.Drawing.ArgbColor(255, 255, 255)
            End If

            Dim nDefaultLineWeight As Integer = CType(Me.m_LoadingSettings.GetValue("CAD.DefaultLineWeight"), Integer)

            ' Zero or negative values leave the library's default line weight unchanged; larger
            ' values must fit in a Short.
            If nDefaultLineWeight > 0 Then
                cfg.DefaultLineWeight = CShort(nDefaultLineWeight)
            End If

            ' why: we must specify new bounds to adjust drawings to the page size
            Select Case Me.m_LoadingSettings.GetValue("CAD.WorksheetName").ToString().ToLower()
                ' The name is lower-cased before matching, so "*DEFAULT*" and "*All*" also select
                ' these cases.
                Case "*default*"
                    If StartGrainCallback(m_Callback, m_cbData, 1) = False Then
                        Return ERetCode.rc_UserAbort
                    End If
                    Dim layout As DxfLayout = myModel.ActiveLayout
                    ' The model layout is used when the header asks to show model space or when
                    ' there is no active layout.
                    If myModel.Header.ShowModelSpace Or IsNothing(layout) Then
                        layout = myModel.ModelLayout
                    End If

                    Dim pathInfo As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sExt, , dataExchange.SaveSettings.sOutFolder)
                    Dim sOutFile As String = Nothing

                    ' When GenerateFilePath returns False, the path is still reported with length
                    ' 0 and rc_Ok is returned at once, without drawing anything.
                    If CCommon.GenerateFilePath(pathInfo, Me.m_sLogFilePath, dataExchange.mw, sOutFile) = False Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone()))
                        Return ERetCode.rc_Ok
                    End If

                    ' The exporter is disposed before the length is read, so the file is complete
                    ' and closed at that point.
                    Using expObj As New MyPDFExporter(System.IO.File.Create(sOutFile))
                        If AddLayoutToPdfExporter(expObj.GetExporterInstance(), cfg, myModel, Nothing, layout) Then
                            nTotalFilesCreated += 1
                        End If
                    End Using

                    ' A file that received no page is deleted instead of reported.
                    If nTotalFilesCreated > 0 Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone()))
                    Else
                        CFileTools.RemoveFile(sOutFile)
                    End If

                Case "*all*"
                    ' One progress grain is announced per layout, whether or not the layouts are
                    ' split into separate files.
                    If StartGrainCallback(m_Callback, m_cbData, myModel.OrderedLayouts.Count) = False Then
                        Return ERetCode.rc_UserAbort
                    End If

                    ' In split mode, each layout goes to its own file, named with the layout name.
                    ' A layout that draws no page, or leaves an empty file, has its file deleted,
                    ' and the loop moves on to the next layout.
                    If CType(vSplitWorksheets, Boolean) Then
                        For Each layout As DxfLayout In myModel.OrderedLayouts
                            Dim eCode As ERetCode = ERetCode.rc_UndefinedError
                            Dim nRealSize As Integer = 0
                            Dim pathInfo As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sExt, , dataExchange.SaveSettings.sOutFolder, , layout.Name)
                            Dim sOutFile As String = Nothing

                            If CCommon.GenerateFilePath(pathInfo, Me.m_sLogFilePath, dataExchange.mw, sOutFile) = False Then
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone()))
                                eCode = ERetCode.rc_Ok
                            Else
                                Using expObj As New MyPDFExporter(System.IO.File.Create(sOutFile))
                                    If AddLayoutToPdfExporter(expObj.GetExporterInstance(), cfg, myModel, Nothing, layout) Then
                                        nTotalFilesCreated += 1
                                        eCode = ERetCode.rc_Ok
                                    End If
                                End Using

                                If CInt(eCode) = ERetCode.rc_Ok Then
                                    nRealSize = CFileTools.GetFileLength(sOutFile)
                                End If

                                ' Only a file with a length above zero is reported; rc_Ok alone is
                                ' not enough.
                                If nRealSize > 0 Then
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, nRealSize, Date.MinValue, dataExchange.mw.Clone()))
                                Else
                                    CFileTools.RemoveFile(sOutFile)
                                End If
                            End If
                        Next
                    Else
                        ' Without splitting, all layouts become pages of one file, in the order of
                        ' OrderedLayouts.
                        Dim pathInfo As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sExt, , dataExchange.SaveSettings.sOutFolder)
                        Dim sOutFile As String = Nothing

                        If CCommon.GenerateFilePath(pathInfo, Me.m_sLogFilePath, dataExchange.mw, sOutFile) = False Then
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone()))
                            Return ERetCode.rc_Ok
                        End If

                        Using expObj As New MyPDFExporter(System.IO.File.Create(sOutFile))
                            For Each layout As DxfLayout In myModel.OrderedLayouts
                                If AddLayoutToPdfExporter(expObj.GetExporterInstance(), cfg, myModel, Nothing, layout) Then
                                    nTotalFilesCreated += 1
                                End If
                            Next
                        End Using

                        If nTotalFilesCreated > 0 Then
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone()))
                        Else
                            CFileTools.RemoveFile(sOutFile)
                        End If
                    End If
                Case Else
                    ' Any other value is taken as a layout name and compared without regard to
                    ' case; if no layout matches, no page is drawn and the method returns
                    ' rc_Error.
                    Dim sLayoutName As String = CType(Me.m_LoadingSettings.GetValue("CAD.WorksheetName"), String)
                    If StartGrainCallback(m_Callback, m_cbData, 1) = False Then
                        Return ERetCode.rc_UserAbort
                    End If

                    For Each layout1 As DxfLayout In myModel.OrderedLayouts
                        ' The loop does not stop at the first match, so every layout with a
                        ' matching name gets its own file.
                        If String.Compare(layout1.Name, sLayoutName, True) = 0 Then
                            Dim eCode1 As ERetCode = ERetCode.rc_UndefinedError
                            Dim nRealSize1 As Integer = 0
                            Dim pathInfo As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sExt, , dataExchange.SaveSettings.sOutFolder, , layout1.Name)
                            Dim sOutFile1 As String = Nothing

                            If CCommon.GenerateFilePath(pathInfo, Me.m_sLogFilePath, dataExchange.mw, sOutFile1) = False Then
                                eCode1 = ERetCode.rc_Ok
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile1, 0, Date.MinValue, dataExchange.mw.Clone()))
                            Else
                                Using expObj As New MyPDFExporter(System.IO.File.Create(sOutFile1))
                                    If AddLayoutToPdfExporter(expObj.GetExporterInstance(), cfg, myModel, Nothing, layout1) Then
                                        nTotalFilesCreated += 1
                                        eCode1 = ERetCode.rc_Ok
                                    End If
                                End Using

                                If CInt(eCode1) = ERetCode.rc_Ok Then
                                    nRealSize1 = CFileTools.GetFileLength(sOutFile1)
                                End If

                                If nRealSize1 > 0 Then
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile1, nRealSize1, Date.MinValue, dataExchange.mw.Clone()))
                                Else
                                    CFileTools.RemoveFile(sOutFile1)
                                End If
                            End If
                        End If
                    Next
            End Select
        Catch ex As Exception
            CLogging.ErrorMsgToLog(Me.m_sLogFilePath, "CCadLibHelper::Export2PDF() throws an exception: '" & ex.Message & "'")

            ' WHAT: returned on failure
            Return ERetCode.rc_FileConvertingFailed
        End Try

        ' Pages drawn by any branch count here, so a run where every layout was skipped ends in
        ' rc_Error.
        If nTotalFilesCreated > 0 Then
            Return ERetCode.rc_Ok
        Else
            Return ERetCode.rc_Error
        End If
    End Function

    ' NOTE: we need this to avoid troubles with parameter modification
    Private Function ConvertFileInternal(ByRef myModel As DxfModel, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        CLogging.SpannedMsgToLog(Me.m_sLogFilePath, "CCadLibHelper::ConvertFileInternal() entry point")
        Dim output As ERetCode = ERetCode.rc_Error

        ' An extension unknown for the save settings is rejected before any export work starts.
        If IsNothing(CCommon.GetFileExt(dataExchange.SaveSettings)) Then
            Return ERetCode.rc_UnsupportedFileType
        End If

        ' The check needs the exact type, so a subclass of CPDFSaveSettings gets
        ' rc_FileFormatNotSupported.
        If dataExchange.SaveSettings.GetType() Is GetType(ITaskProc.CPDFSaveSettings) Then
            output = Export2PDF(myModel, dataExchange)
        Else
            output = ERetCode.rc_FileFormatNotSupported
        End If

        Return output
    End Function

    ''' <summary>
    ''' nPages is reset first, so a failure leaves 0 along with rc_UndefinedError.
    ''' </summary>
    Private Function CalculateTotalPagesQuantityInternal(ByRef myModel As DxfModel, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        dataExchange.nPages = 0

        Try
            Dim nTotalLayoutsLength As Integer = myModel.OrderedLayouts.Count
            ' Each layout counts as one page before the page range is applied; the sheet count
            ' then takes the duplex mode and the printer's abilities into account.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(nTotalLayoutsLength, dataExchange.sPageRange, 1)
            dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, Me.m_PrintersAbilities)

            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(Me.m_sLogFilePath, "CCadLibHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        ' WHAT: returned on failure
        Return ERetCode.rc_UndefinedError
    End Function

    ''' <summary>
    ''' Runs a worker on a freshly read model: fonts are set up first, then the progress state, then
    ''' the file is read. The worker runs only when reading succeeded, and the model is closed
    ''' whatever the result.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        CLogging.SpannedMsgToLog(Me.m_sLogFilePath, "CCadLibHelper::ProcessFile() entry point")

        ' Font folders must be registered before the file is read, and Initialize reads
        ' m_LoadingSettings, so the entry point must set that field before calling this method.
        Initialize()

        ' Progress data is rebuilt for each call, with one grain of duration 1 for the whole
        ' conversion.
        Me.m_cbData = New ITaskProc.CDataCallback
        ' NOTE: so, we are guessing here that total weight of all actions is 1.0
        Me.m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 1})

        Using objDoc As New CDocumentCallbackHolder(Me.m_Callback, Me.m_cbData)
            Dim myModel As DxfModel = Nothing
            Dim eCode As ERetCode = OpenFile(dataExchange.sFile, myModel)

            If eCode = ERetCode.rc_Ok Then
                ' The worker receives the model ByRef, so CloseDoc below disposes whatever model
                ' the worker leaves in the variable.
                eCode = fpf(myModel, dataExchange)
            End If

            ' WHAT: we must close the model for any outcome
            CloseDoc(myModel)
            ' Returning inside Using still disposes the callback holder after CloseDoc has run.
            Return eCode
        End Using

    End Function

    ''' <summary>
    ''' Stores the settings so Initialize and Export2PDF can read them, then runs the conversion
    ''' worker.
    ''' </summary>
    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Me.m_LoadingSettings = ls

        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    ''' <summary>
    ''' Same sequence as ConvertFile, but counts pages instead of exporting them.
    ''' </summary>
    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Me.m_LoadingSettings = ls

        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantityInternal)
    End Function

    ''' <summary>
    ''' The settings are stored, but printing is not handled by this helper.
    ''' </summary>
    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Me.m_LoadingSettings = ls

        Return ERetCode.rc_UnsupportedFeature
    End Function

    ''' <summary>
    ''' Only ConvertFile is advertised, from DXF or DWG to PDF; every other procedure gets
    ''' rc_UnsupportedFeature.
    ''' </summary>
    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ConvertFile
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Dxf, ITaskProc.EFileType.Dwg}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                Return ERetCode.rc_Ok
            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
    End Function

End Class
