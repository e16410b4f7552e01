''' <summary>
''' Raster and metafile images read by GDI+: counts their colour and gray pages (frames).
''' </summary>
Friend Class CGDIImageHelper
    Inherits CHelperCallbackBase

    Private m_sHelperFolder As String = Nothing
    Private m_sLogFilePath As String = Nothing
    Private m_PrintersAbilities As CPrintersAbilities = Nothing

    Public Sub New(ByVal sHelperFolder As String, ByVal cb As ITaskProc.TPCallback, ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
        m_sHelperFolder = sHelperFolder
        m_Callback = cb
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' True when more than minColorPercent percent of the pixels are coloured, i.e. their red,
    ''' green and blue parts differ by more than a small tolerance.
    ''' </summary>
    Public Shared Function IsColorBitmap(ByVal bmp As Bitmap, ByVal minColorPercent As Decimal) As Boolean
        Const nTolerance As Integer = 8
        Dim rc As New Rectangle(0, 0, bmp.Width, bmp.Height)
        If rc.Width = 0 OrElse rc.Height = 0 Then Return False
        Using bmp32 As New Bitmap(rc.Width, rc.Height, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp32)
                g.DrawImage(bmp, rc)
            End Using
            Dim bd As Imaging.BitmapData = bmp32.LockBits(rc, Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
            Dim px(bd.Stride * bd.Height - 1) As Byte
            Runtime.InteropServices.Marshal.Copy(bd.Scan0, px, 0, px.Length)
            bmp32.UnlockBits(bd)
            Dim nColor As Long = 0
            For y As Integer = 0 To rc.Height - 1
                Dim i As Integer = y * bd.Stride
                For x As Integer = 0 To rc.Width - 1
                    Dim b As Integer = px(i), g As Integer = px(i + 1), r As Integer = px(i + 2)
                    If Math.Max(r, Math.Max(g, b)) - Math.Min(r, Math.Min(g, b)) > nTolerance Then nColor += 1
                    i += 4
                Next
            Next
            Return nColor * 100D / (CLng(rc.Width) * rc.Height) > minColorPercent
        End Using
    End Function

    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_cbData = New ITaskProc.CDataCallback
        m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.GetColorPageCount, .duration = 1D})
        Try
            Using fs As System.IO.Stream = System.IO.File.OpenRead(dataExchange.sFile), img As Image = Image.FromStream(fs)
                Dim dim0 As New Imaging.FrameDimension(If(img.FrameDimensionsList.Any(), img.FrameDimensionsList(0), Imaging.FrameDimension.Page.Guid))
                Dim nFrames As Integer = Math.Max(1, img.GetFrameCount(dim0))
                If Not StartGrainCallback(m_Callback, m_cbData, nFrames) Then Return ERetCode.rc_UserAbort
                For nPage As Integer = 1 To nFrames
                    If Not CCommon.IsPageInRange(nPage, dataExchange.sPageRange, nFrames) Then Continue For
                    If Not StartPageCallback(m_Callback, m_cbData, nPage) Then Return ERetCode.rc_UserAbort
                    If nFrames > 1 Then img.SelectActiveFrame(dim0, nPage - 1)
                    Using bmp As New Bitmap(img)
                        If IsColorBitmap(bmp, dataExchange.minColorPixelPercentThresold) Then
                            dataExchange.nColorPages += 1
                        Else
                            dataExchange.nGrayPages += 1
                        End If
                    End Using
                Next
            End Using
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGDIImageHelper::CalculateColorPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
        Return ERetCode.rc_Ok
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetColorPageCount
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Wmf, ITaskProc.EFileType.Png, ITaskProc.EFileType.Bmp,
                                                                                   ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Gif}
                Return ERetCode.rc_Ok
        End Select
        Return ERetCode.rc_UnsupportedFeature
    End Function

End Class
