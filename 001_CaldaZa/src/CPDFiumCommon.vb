' Shared helpers that turn GDI+ bitmaps and GP image wrappers into Pdfium bitmaps, remove
' unreferenced objects and dangling references from a PDF's object tables, add link and watermark
' annotations with generated appearance streams, and render pages to images. Image conversion
' picks a Pdfium format and palette with GetPdfFormat or GetPdfFormat_GP, converts to 24bpp when
' no format matches, and then wraps the pixel buffer in a PdfBitmap. KeepPixelOwner ties a source
' Bitmap's lifetime to that PdfBitmap through one shared weak table. Text annotations are built in
' a fixed order: GetAnnotsArray, then CreateEmptyAppearance, then
' AppearanceStreamToPageObjectsCollection, then GenerateAppearance.
#If OCR Then
Imports Patagames.Ocr
Imports Patagames.Ocr.Enums
#End If

Imports CaldaZa.CMath
Imports CaldaZa.CCommon
Imports system.Drawing
Imports System.Drawing.Drawing2D
Imports system.Drawing.Imaging
Imports Patagames.Pdf.Net.BasicTypes
Imports Patagames.Pdf.Enums
Imports Patagames.Pdf
Imports Patagames.Pdf.Net
Imports GPInterfaceNET
Imports System.Runtime.InteropServices
Imports System.IO, System.Text
Imports System.Reflection
Imports System.Globalization

Friend Class CPDFiumCommon

    ' Holds each GDI+ image for as long as the PdfBitmap built on its pixel memory is reachable.
    Private Shared ReadOnly _pixelOwners As New System.Runtime.CompilerServices.ConditionalWeakTable(Of PdfBitmap, Bitmap)

    ''' <summary>
    ''' Only the converting paths call this, and each registers a PdfBitmap just once.
    ''' ConditionalWeakTable.Add throws if the key is already present, so registering the same
    ''' PdfBitmap twice would fail. A Nothing bitmap is skipped.
    ''' </summary>
    Private Shared Sub KeepPixelOwner(pdfBmp As PdfBitmap, owner As Bitmap)
        If pdfBmp IsNot Nothing Then
            _pixelOwners.Add(pdfBmp, owner)
        End If
    End Sub

    ''' <summary>
    ''' Estimates how many rows of width w fit into a fixed memory budget. The low byte of the
    ''' format value is used as bits per pixel. Example: w=1000 with a 32-bit format gives a row
    ''' size of CInt(0.5 + 32031*4/32) = 4004 bytes, and 0.75 * 2^30 / 4004 rounds to 201125 rows. A
    ''' zero or negative side returns 0.
    ''' </summary>
    Public Shared Function GetMaxImageHeight(w As Integer, h As Integer, fmt As BitmapFormats) As Integer
        If w <= 0 Or h <= 0 Then
            Return 0
        End If
        ' Bit width is padded by 31 before dividing by 8 (written as *4/32), and the +0.5 rounds
        ' the byte count.
        Dim ln_size As Integer = CInt(0.5 + (w * (fmt And 255) + 31) * 4 / 32)
        Return CInt(0.75 * (1073741824 / ln_size))
    End Function

    ''' <summary>
    ''' Returns an empty array when the image has no palette entries, because Dim palette(-1)
    ''' creates a zero-length array.
    ''' </summary>
    Public Shared Function GetPalette(image As Bitmap) As Integer()
        Dim colorQty As Int32 = image.Palette.Entries.Length
        Dim palette(colorQty - 1) As Integer
        For i = 0 To colorQty - 1
            Dim clr As Drawing.Color = image.Palette.Entries.GetValue(i)
            palette(i) = clr.ToArgb
        Next
        Return palette
    End Function

    ''' <summary>
    ''' Only the value 33620232 reads 256 entries. Every other pixel type reads 2, which matches the
    ''' two 1bpp cases in GetPdfFormat_GP, the only other caller.
    ''' </summary>
    Public Shared Function GetPalette_GP(gpImg As GPInterfaceNET.GPImageWrapper) As Integer()
        Dim colorQty As Int32 = If((gpImg.Info.pixelType = 33620232UI), 256, 2)
        Dim palette(colorQty - 1) As Integer
        For i = 0 To colorQty - 1
            ' Each unsigned palette entry is reinterpreted through Uint2Int, because
            ' PdfBitmap.Palette takes signed integers.
            palette(i) = Uint2Int(gpImg.Info.pal(i))
        Next
        Return palette
    End Function

    ''' <summary>
    ''' Supported GDI+ formats map one-to-one, and premultiplied ARGB is treated as plain ARGB. A
    ''' palette is filled only for the two indexed formats. Any other format (4bpp, 16bpp, 48bpp and
    ''' so on) yields FXDIB_Invalid, and callers then convert the image to 24bpp.
    ''' </summary>
    Public Shared Sub GetPdfFormat(image As Bitmap, ByRef pdfFormat As BitmapFormats, ByRef palette As Integer())
        palette = Nothing
        Select Case image.PixelFormat
            Case PixelFormat.Format1bppIndexed
                pdfFormat = BitmapFormats.FXDIB_1bppRgb
                palette = GetPalette(image)

            Case PixelFormat.Format8bppIndexed
                pdfFormat = BitmapFormats.FXDIB_8bppRgb
                palette = GetPalette(image)

            Case PixelFormat.Format24bppRgb
                pdfFormat = BitmapFormats.FXDIB_Rgb

            Case PixelFormat.Format32bppArgb, PixelFormat.Format32bppPArgb
                pdfFormat = BitmapFormats.FXDIB_Argb

            Case PixelFormat.Format32bppRgb
                pdfFormat = BitmapFormats.FXDIB_Rgb32

            Case Else
                pdfFormat = BitmapFormats.FXDIB_Invalid
        End Select
    End Sub

    ''' <summary>
    ''' Same contract as GetPdfFormat, keyed on the GP wrapper's numeric pixel type. The two values
    ''' on the first Case both map to the 1bpp format.
    ''' </summary>
    Public Shared Sub GetPdfFormat_GP(gpImg As GPInterfaceNET.GPImageWrapper, ByRef pdfFormat As BitmapFormats, ByRef palette As Integer())
        palette = Nothing

        Select Case gpImg.Info.pixelType
            Case 16843009UI, 33620225UI
                pdfFormat = BitmapFormats.FXDIB_1bppRgb
                palette = GetPalette_GP(gpImg)

            Case 33620232UI
                pdfFormat = BitmapFormats.FXDIB_8bppRgb
                palette = GetPalette_GP(gpImg)

            Case 50397960UI
                pdfFormat = BitmapFormats.FXDIB_Rgb

            Case 2197881864UI
                pdfFormat = BitmapFormats.FXDIB_Argb

            Case 1124140040UI
                pdfFormat = BitmapFormats.FXDIB_Rgb32

            Case Else
                pdfFormat = BitmapFormats.FXDIB_Invalid
        End Select
    End Sub

    ''' <summary>
    ''' The PdfBitmap receives the locked buffer's address and stride, so gdiImg must stay alive as
    ''' long as the result is used. Callers that create their own source image pair the two through
    ''' KeepPixelOwner. The palette is applied only when one was supplied, so RGB and ARGB formats
    ''' keep the bitmap's default.
    ''' </summary>
    Public Shared Function GDIBitmap2PDFBitmap(gdiImg As Bitmap, pdfFormat As BitmapFormats, pal As Integer()) As PdfBitmap
        Dim bd As System.Drawing.Imaging.BitmapData = gdiImg.LockBits(New System.Drawing.Rectangle(0, 0, gdiImg.Width, gdiImg.Height), Imaging.ImageLockMode.ReadOnly, gdiImg.PixelFormat)
        Dim pdfBmp As New PdfBitmap(gdiImg.Width, gdiImg.Height, pdfFormat, bd.Scan0, bd.Stride)
        gdiImg.UnlockBits(bd)
        If (Not IsNothing(pal)) Then
            pdfBmp.Palette = pal
        End If
        Return pdfBmp
    End Function

    ''' <summary>
    ''' rc is preset to rc_InternalError, so if GetPageBitmapData throws, the caller's rc already
    ''' reports failure while the exception propagates. There is no Catch. Finally disposes the GP
    ''' bitmap data on every path, including the early return.
    ''' </summary>
    Public Shared Function GDIBitmap2PDFBitmap_GP(gpImg As GPInterfaceNET.GPImageWrapper, ByRef rc As ERetCode, pdfFormat As BitmapFormats, pal As Integer()) As PdfBitmap
        Dim pdfBmp As PdfBitmap = Nothing
        Dim bd As GPInterfaceNET.GpBitmapData = New GpBitmapData
        rc = ERetCode.rc_InternalError
        Try
            rc = gpImg.GetPageBitmapData(bd)
            If (rc <> ERetCode.rc_Ok) Then
                Return Nothing
            End If
            pdfBmp = New PdfBitmap(bd.Width, bd.Height, pdfFormat, bd.Scan0, bd.Stride)

            If (Not IsNothing(pal)) Then
                pdfBmp.Palette = pal
            End If

        Finally
            bd?.Dispose()
        End Try

        Return pdfBmp
    End Function

    ''' <summary>
    ''' When the pixel type is unsupported, the wrapper is converted in place to 24bpp and the
    ''' palette stays Nothing. On the direct path, rc is set only by GDIBitmap2PDFBitmap_GP.
    ''' </summary>
    Public Shared Function CreateBitmap_GP(gpImg As GPInterfaceNET.GPImageWrapper, ByRef rc As ERetCode) As PdfBitmap
        Dim pdfFormat As BitmapFormats = BitmapFormats.FXDIB_Invalid
        Dim palette As Integer() = Nothing

        GetPdfFormat_GP(gpImg, pdfFormat, palette)

        If (pdfFormat = BitmapFormats.FXDIB_Invalid) Then
            rc = gpImg.ConvertColorspace(Imaging.PixelFormat.Format24bppRgb)
            If (rc <> ERetCode.rc_Ok) Then
                Return Nothing
            End If
            pdfFormat = BitmapFormats.FXDIB_Rgb
        End If

        Return GDIBitmap2PDFBitmap_GP(gpImg, rc, pdfFormat, palette)
    End Function

    Public Shared Function CreateBitmap(gdiImg As Bitmap) As PdfBitmap
        Dim pdfFormat As BitmapFormats = BitmapFormats.FXDIB_Invalid
        Dim palette As Integer() = Nothing

        GetPdfFormat(gdiImg, pdfFormat, palette)

        ' An unsupported format goes through a GP colorspace conversion into a new 24bpp Bitmap,
        ' and the format is then read again from that copy. The converted copy has no other owner,
        ' so it is registered as the PdfBitmap's pixel owner. On the direct path, the caller keeps
        ' ownership of gdiImg.
        If (pdfFormat = BitmapFormats.FXDIB_Invalid) Then
            Dim rc As ERetCode = ERetCode.rc_UndefinedError
            Dim bmp As Bitmap = GPInterfaceNET.GPInterface.ConvertColorspaceViaGP(gdiImg, rc, PixelFormat.Format24bppRgb)
            If (rc <> ERetCode.rc_Ok) Then
                bmp?.Dispose()
                Return Nothing
            End If
            GetPdfFormat(bmp, pdfFormat, palette)
            Dim convBmp As PdfBitmap = GDIBitmap2PDFBitmap(bmp, pdfFormat, palette)
            KeepPixelOwner(convBmp, bmp)
            Return convBmp
        End If
        Return GDIBitmap2PDFBitmap(gdiImg, pdfFormat, palette)
    End Function

    ''' <summary>
    ''' Removes references to object number referTo from a single referrer. Type checks use exact
    ''' runtime types, so subclasses of these PDF types fall through. Exceptions are written to the
    ''' console and swallowed, so the caller cannot tell whether anything was removed.
    ''' </summary>
    Public Shared Sub RemoveRefs(lst As PdfIndirectList, cross As PdfCrossReferenceTable, referredBy As PdfTypeBase, referTo As Integer)
        Try
            Dim TRref As Type = referredBy.GetType

            If TRref = GetType(PdfTypeArray) Then
                Dim arr As PdfTypeArray = referredBy
                ' Walks the array backwards, so RemoveAt does not shift the indices still to be
                ' visited.
                For i = arr.Count - 1 To 0 Step -1
                    If arr(i).GetType = GetType(PdfTypeIndirect) Then
                        If TryCast(arr(i), PdfTypeIndirect).Number = referTo Then
                            arr.RemoveAt(i)
                        End If
                    End If
                Next
                Return
            End If

            If TRref = GetType(PdfTypeDictionary) Then
                Dim dict As PdfTypeDictionary = referredBy
                For Each kv In dict.Keys
                    If dict(kv).GetType = GetType(PdfTypeIndirect) Then
                        If TryCast(dict(kv), PdfTypeIndirect).Number = referTo Then
                            dict.Remove(kv)
                        End If
                    End If
                Next
                Return
            End If

            ' When the referrer is itself an indirect reference, the object it points to
            ' (obj.Number, not referTo) is removed from both the indirect list and the
            ' cross-reference table.
            If TRref = GetType(PdfTypeIndirect) Then
                Dim obj As PdfTypeIndirect = TryCast(referredBy, PdfTypeIndirect)
                Dim index As Integer = obj.Number
                lst.Remove(index)
                cross.Remove(index)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An object counts as unused when the reference collection has no entry for its number. Such
    ''' objects are dropped from both the indirect list and the cross-reference table. Any exception
    ''' returns False, and the count then holds only the removals made before the failure.
    ''' </summary>
    Public Shared Function RemoveUnusedObjects(pdfDoc As PdfDocument, ByRef nRemovedObjectsQty As Integer) As Boolean
        nRemovedObjectsQty = 0
        Try
            Dim cross As PdfCrossReferenceTable = PdfCrossReferenceTable.FromPdfDocument(pdfDoc)
            Dim ilist As PdfIndirectList = PdfIndirectList.FromPdfDocument(pdfDoc)
            Dim prfObjColl As PdfRefObjectsCollection = PdfRefObjectsCollection.FromPdfDocument(pdfDoc)
            ' Or evaluates all three checks, which is harmless here because they are plain null
            ' tests.
            If IsNothing(cross) Or IsNothing(ilist) Or IsNothing(prfObjColl) Then
                Return False
            End If

            For Each itm As PdfCrossRefItem In cross
                If IsNothing(prfObjColl.GetBy(itm.ObjectNumber)) Then
                    ilist.Remove(itm.ObjectNumber)
                    cross.Remove(itm.ObjectNumber)
                    nRemovedObjectsQty += 1
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' For each reference whose target object is missing (ReferTo is Nothing), RemoveRefs strips
    ''' that object number from every container that refers to it.
    ''' </summary>
    Public Shared Function RemovingLostReferences(pdfDoc As PdfDocument, ByRef nRemovedRefsQty As Integer) As Boolean
        nRemovedRefsQty = 0
        Try
            Dim cross As PdfCrossReferenceTable = PdfCrossReferenceTable.FromPdfDocument(pdfDoc)
            Dim ilist As PdfIndirectList = PdfIndirectList.FromPdfDocument(pdfDoc)
            Dim prfObjColl As PdfRefObjectsCollection = PdfRefObjectsCollection.FromPdfDocument(pdfDoc)
            For Each refObj As REFOBJ In prfObjColl
                If (IsNothing(refObj.ReferTo)) Then
                    Dim invalidRef As Integer = refObj.ObjectNumber
                    For Each refBy As PdfTypeBase In refObj.ReferredBy
                        RemoveRefs(ilist, cross, refBy, invalidRef)
                    Next
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Spaces are removed and the name is lowercased before matching, so "Courier Bold" becomes
    ''' "courierbold" and maps to CourierBold. Nothing, plain "Arial", and unknown names such as
    ''' "Times New Roman" all return Arial.
    ''' </summary>
    Public Shared Function FontNameToPdfiulID(sFontName As String) As FontStockNames
        If IsNothing(sFontName) Then
            Return FontStockNames.Arial
        End If

        Dim fn = sFontName.Replace(" ", "").ToLower
        Select Case fn
            Case "arialbold"
                Return FontStockNames.ArialBold
            Case "arialboldoblique"
                Return FontStockNames.ArialBoldOblique
            Case "arialoblique"
                Return FontStockNames.ArialOblique

            Case "courier"
                Return FontStockNames.Courier
            Case "courierbold"
                Return FontStockNames.CourierBold
            Case "courierboldoblique"
                Return FontStockNames.CourierBoldOblique
            Case "courieroblique"
                Return FontStockNames.CourierOblique

            Case "helvetica"
                Return FontStockNames.Helvetica
            Case "helveticabold"
                Return FontStockNames.HelveticaBold
            Case "helveticaboldoblique"
                Return FontStockNames.HelveticaBoldOblique
            Case "helveticaoblique"
                Return FontStockNames.HelveticaOblique

            Case "timesroman"
                Return FontStockNames.TimesRoman
            Case "timesbold"
                Return FontStockNames.TimesBold
            Case "timesbolditalic"
                Return FontStockNames.TimesBoldItalic
            Case "timesitalic"
                Return FontStockNames.TimesItalic

            Case "symbol"
                Return FontStockNames.Symbol
            Case "zapfdingbats"
                Return FontStockNames.ZapfDingbats
            Case Else
                Return FontStockNames.Arial
        End Select
    End Function

    ''' <summary>
    ''' Creates an empty /Annots array when the page has none, so callers can always append to the
    ''' result.
    ''' </summary>
    Public Shared Function GetAnnotsArray(pg As PdfPage) As PdfTypeArray
        If Not pg.Dictionary.ContainsKey("Annots") Then
            pg.Dictionary("Annots") = PdfTypeArray.Create()
        End If
        Return pg.Dictionary("Annots").As(Of PdfTypeArray)()
    End Function

    ''' <summary>
    ''' Pdfium returns the box as left, bottom, right, top, while FS_RECTF is built as left, top,
    ''' right, bottom, so the arguments are reordered here. The Nothing argument is passed for the
    ''' page object's bounding-box query.
    ''' </summary>
    Public Shared Function BoundingBox(pageObject As PdfPageObject) As FS_RECTF
        Dim left, top, right, bottom As Single
        Pdfium.FPDFPageObj_GetBBox(pageObject.Handle, Nothing, left, bottom, right, top)
        Return New FS_RECTF(left, top, right, bottom)
    End Function

    ''' <summary>
    ''' Union of the bounding boxes of every element, and each element must be a PdfPageObject. The
    ''' extremes start inverted, so an empty collection returns left=Single.MaxValue and
    ''' right=Single.MinValue.
    ''' </summary>
    Public Shared Function CalcBBox(collection As IEnumerable) As FS_RECTF
        Dim left As Single = Single.MaxValue
        Dim right As Single = Single.MinValue
        Dim bottom As Single = Single.MaxValue
        Dim top As Single = Single.MinValue
        For Each obj In collection
            Dim b As FS_RECTF = BoundingBox(TryCast(obj, PdfPageObject))
            left = Math.Min(left, b.left)
            right = Math.Max(right, b.right)
            top = Math.Max(top, b.top)
            bottom = Math.Min(bottom, b.bottom)
        Next
        Return New FS_RECTF(left, top, right, bottom)
    End Function

    ''' <summary>
    ''' Writes the rectangle in PDF order: left, bottom, right, top.
    ''' </summary>
    Public Shared Function RectToArray(rc As FS_RECTF) As PdfTypeArray
        Dim arr As PdfTypeArray = PdfTypeArray.Create()
        arr.Add(PdfTypeNumber.Create(rc.left))
        arr.Add(PdfTypeNumber.Create(rc.bottom))
        arr.Add(PdfTypeNumber.Create(rc.right))
        arr.Add(PdfTypeNumber.Create(rc.top))
        Return arr
    End Function

    ''' <summary>
    ''' Writes the six matrix coefficients in PDF order: a, b, c, d, e, f.
    ''' </summary>
    Public Shared Function MatrixToArray(mx As FS_MATRIX) As PdfTypeArray
        Dim arr As PdfTypeArray = PdfTypeArray.Create()
        arr.Add(PdfTypeNumber.Create(mx.a))
        arr.Add(PdfTypeNumber.Create(mx.b))
        arr.Add(PdfTypeNumber.Create(mx.c))
        arr.Add(PdfTypeNumber.Create(mx.d))
        arr.Add(PdfTypeNumber.Create(mx.e))
        arr.Add(PdfTypeNumber.Create(mx.f))
        Return arr
    End Function

    ''' <summary>
    ''' Serializes the page objects into the stream's content and turns the stream into a Form
    ''' XObject. The union bounding box of the objects becomes both its BBox and the widget's Rect,
    ''' so any Rect the caller set earlier is replaced. mx becomes the form's Matrix.
    ''' </summary>
    Public Shared Sub GenerateAppearance(mode As AppearanceStreamModes,
                                         objColl As PdfPageObjectsCollection,
                                         strm As PdfTypeStream,
                                         pdfDoc As PdfDocument,
                                         widget As PdfTypeDictionary,
                                         mx As FS_MATRIX)
        Pdfium.FPDF_GenerateContentToStream(pdfDoc.Handle, objColl.Handle, strm.Handle, IntPtr.Zero)
        Dim rect As FS_RECTF = CalcBBox(objColl)
        strm.Dictionary("BBox") = RectToArray(rect)
        strm.Dictionary("Type") = PdfTypeName.Create("XObject")
        strm.Dictionary("Subtype") = PdfTypeName.Create("Form")
        strm.Dictionary("FormType") = PdfTypeNumber.Create(1)
        strm.Dictionary("Matrix") = MatrixToArray(mx)
        widget("Rect") = RectToArray(rect)
    End Sub

    Public Shared Function CreateEmptyAppearance(mode As AppearanceStreamModes, widget As PdfTypeDictionary, list As PdfIndirectList) As PdfTypeStream
        ' Only the normal, down and rollover appearances are accepted, and any other mode throws
        ' ArgumentException.
        If (mode <> AppearanceStreamModes.Normal And mode <> AppearanceStreamModes.Down And mode <> AppearanceStreamModes.Rollover) Then
            Throw New ArgumentException()
        End If

        If Not widget.ContainsKey("AP") Then
            widget("AP") = PdfTypeDictionary.Create()
        End If
        Dim dictAP As PdfTypeDictionary = widget("AP").As(Of PdfTypeDictionary)()
        ' The new stream is registered in the indirect list first, because the /AP entry stores it
        ' by object number under N, D or R.
        Dim strm As PdfTypeStream = PdfTypeStream.Create()
        strm.InitEmpty()
        Dim strmNumber As Integer = list.Add(strm)
        Select Case mode
            Case AppearanceStreamModes.Normal
                dictAP.SetIndirectAt("N", list, strmNumber)
            Case AppearanceStreamModes.Down
                dictAP.SetIndirectAt("D", list, strmNumber)
            Case AppearanceStreamModes.Rollover
                dictAP.SetIndirectAt("R", list, strmNumber)
        End Select
        Return strm
    End Function

    ''' <summary>
    ''' Calls a non-public instance constructor of PdfPageObjectsCollection that takes a document
    ''' and two native handles. Activator throws MissingMethodException if no such constructor
    ''' exists.
    ''' </summary>
    Public Shared Function CreatePdfPageObjectsCollection(ByVal pdfDoc As PdfDocument, ByVal resDict As IntPtr, ByVal strm As IntPtr) As PdfPageObjectsCollection
        Dim bf As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim ci As CultureInfo = CultureInfo.InvariantCulture
        Dim args(2) As Object
        args(0) = pdfDoc : args(1) = resDict : args(2) = strm
        Return CType(Activator.CreateInstance(GetType(PdfPageObjectsCollection), bf, Nothing, args, ci), PdfPageObjectsCollection)
    End Function

    ''' <summary>
    ''' The page's Resources handle is passed along with the stream, and IntPtr.Zero is passed when
    ''' the page has no Resources entry.
    ''' </summary>
    Public Shared Function AppearanceStreamToPageObjectsCollection(pg As PdfPage, strm As PdfTypeStream) As PdfPageObjectsCollection
        Dim resDict As IntPtr = IntPtr.Zero
        If pg.Dictionary.ContainsKey("Resources") Then
            resDict = pg.Dictionary("Resources").Handle
        End If
        Return CreatePdfPageObjectsCollection(pg.Document, resDict, strm.Handle)
    End Function

    ''' <summary>
    ''' Builds a Link annotation that opens url. Border [0 0 0] sets a zero border width, so no
    ''' border is drawn. The dictionary is registered as an indirect object before a reference to it
    ''' is appended to /Annots.
    ''' </summary>
    Public Shared Sub AddLinkAnnotation(pg As PdfPage, rect As FS_RECTF, url As String)
        Dim list As PdfIndirectList = PdfIndirectList.FromPdfDocument(pg.Document)
        Dim arrAnnots As PdfTypeArray = GetAnnotsArray(pg)

        Dim widget As PdfTypeDictionary = PdfTypeDictionary.Create()
        widget("Type") = PdfTypeName.Create("Annot")
        widget("Subtype") = PdfTypeName.Create("Link")
        widget.SetRectAt("Rect", rect)
        Dim border As PdfTypeArray = PdfTypeArray.Create()
        border.Add(PdfTypeNumber.Create(0))
        border.Add(PdfTypeNumber.Create(0))
        border.Add(PdfTypeNumber.Create(0))
        widget("Border") = border
        Dim dictAction As PdfTypeDictionary = PdfTypeDictionary.Create()
        dictAction("S") = PdfTypeName.Create("URI")
        dictAction("URI") = PdfTypeString.Create(url, False, False)
        widget("A") = dictAction
        list.Add(widget)
        arrAnnots.AddIndirect(list, widget)
    End Sub

    ''' <summary>
    ''' When no matrix is given, the identity matrix is used. The widget's final Rect comes from the
    ''' text object's bounds in GenerateAppearance, not from rect.
    ''' </summary>
    Public Shared Sub AddTextAnnotation(pg As PdfPage, txtObject As PdfTextObject, rect As FS_RECTF, Optional mx As FS_MATRIX = Nothing)
        If IsNothing(mx) Then
            mx = New FS_MATRIX()
            mx.SetIdentity()
        End If
        Dim list As PdfIndirectList = PdfIndirectList.FromPdfDocument(pg.Document)
        Dim arrAnnots As PdfTypeArray = GetAnnotsArray(pg)

        Dim widget As PdfTypeDictionary = PdfTypeDictionary.Create()
        widget("Type") = PdfTypeName.Create("Annot")
        widget("Subtype") = PdfTypeName.Create("Watermark")
        widget.SetRectAt("Rect", rect)
        ' The annotation flags combine Print (4), ReadOnly (&H40) and Locked (&H80), giving 196.
        widget("F") = PdfTypeNumber.Create(CSng(4 + &H40 + &H80))
        ' The empty appearance stream must exist before the objects collection can be built over
        ' it, and the text object must be added before GenerateAppearance serializes the
        ' collection.
        Dim strm As PdfTypeStream = CreateEmptyAppearance(AppearanceStreamModes.Normal, widget, list)
        Dim objColl As PdfPageObjectsCollection = AppearanceStreamToPageObjectsCollection(pg, strm)
        objColl.Add(txtObject)
        GenerateAppearance(AppearanceStreamModes.Normal, objColl, strm, pg.Document, widget, mx)
        list.Add(widget)
        arrAnnots.AddIndirect(list, widget)
    End Sub

    ''' <summary>
    ''' Drawing2D.Matrix.Elements holds m11, m12, m21, m22, dx, dy, in the same order as the WPF
    ''' matrix fields.
    ''' </summary>
    Public Shared Function Drawing2DMatrixToWindowsMediaMatrix(src As Drawing2D.Matrix) As System.Windows.Media.Matrix
        Return New System.Windows.Media.Matrix With {
            .M11 = src.Elements(0),
            .M12 = src.Elements(1),
            .M21 = src.Elements(2),
            .M22 = src.Elements(3),
            .OffsetX = src.Elements(4),
            .OffsetY = src.Elements(5)
           }
    End Function

    ''' <summary>
    ''' Accepts both positive and negative forms of each quarter turn, so -90 gives Rotate270. Any
    ''' other value, such as 45 or 360, gives Normal.
    ''' </summary>
    Public Shared Function RotAngle2Enum(nRotAngle As Integer) As PageRotate
        Select Case nRotAngle
            Case 90, -270
                Return PageRotate.Rotate90
            Case 180, -180
                Return PageRotate.Rotate180
            Case 270, -90
                Return PageRotate.Rotate270

            Case Else
                Return PageRotate.Normal

        End Select
    End Function

    Public Shared Function Enum2RotAngle(pr As PageRotate) As Integer
        Select Case pr
            Case PageRotate.Normal
                Return 0
            Case PageRotate.Rotate90
                Return 90
            Case PageRotate.Rotate180
                Return 180
            Case PageRotate.Rotate270
                Return 270
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Returns the rotation that undoes pr: 90 and 270 swap, while 0 and 180 map to themselves.
    ''' </summary>
    Public Shared Function InvertRotation(pr As PageRotate) As PageRotate
        Select Case pr
            Case PageRotate.Normal
                Return PageRotate.Normal
            Case PageRotate.Rotate90
                Return PageRotate.Rotate270
            Case PageRotate.Rotate180
                Return PageRotate.Rotate180
            Case PageRotate.Rotate270
                Return PageRotate.Rotate90
            Case Else
                Return PageRotate.Normal
        End Select
    End Function

    ''' <summary>
    ''' When the ARGB row budget from GetMaxImageHeight covers the target height, the page is
    ''' rendered into an intermediate PdfBitmap over a white fill and drawn onto winBmp. Otherwise
    ''' it renders straight into the Graphics after a white fill. Any exception returns False.
    ''' </summary>
    Public Shared Function RengderPageGDI(pg As PdfPage, rndFlags As RenderFlags, winBmp As Bitmap) As Boolean
        Try
            Using gr As Graphics = Graphics.FromImage(winBmp)
                Dim pg_width As Integer = winBmp.Width
                Dim pg_Height As Integer = winBmp.Height
                If (GetMaxImageHeight(pg_width, pg_Height, BitmapFormats.FXDIB_Argb) >= pg_Height) Then
                    Using bmp As New PdfBitmap(pg_width, pg_Height, False, False)
                        bmp.FillRect(0, 0, pg_width, pg_Height, FS_COLOR.White)
                        pg.Render(bmp, 0, 0, pg_width, pg_Height, PageRotate.Normal, rndFlags)
                        gr.DrawImage(bmp.Image, New Point(0, 0))
                    End Using
                    Return True
                End If
                gr.FillRectangle(Brushes.White, New Rectangle(0, 0, pg_width, pg_Height))
                pg.Render(gr, New Point(0, 0), New Size(pg_width, pg_Height), PageRotate.Normal, rndFlags)
                Return True
            End Using
        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' The bitmap size comes from PDF2Pixels applied to the page size and nResolution. 24bpp always
    ''' maps to FXDIB_Rgb, so CreateBitmap wraps gdiImg directly and does not register an owner. The
    ''' KeepPixelOwner call below is therefore the only registration. On a render failure the image
    ''' is disposed and Nothing is returned.
    ''' </summary>
    Public Shared Function PDFPage2Image(pdfiumPage As PdfPage, nResolution As Integer, thmbPageWidth As Decimal, thmbPageHeight As Decimal) As PdfBitmap
        Dim pdfImg As PdfBitmap = Nothing

        Dim width As Int32 = PDF2Pixels(pdfiumPage.Width, nResolution)
        Dim height As Int32 = PDF2Pixels(pdfiumPage.Height, nResolution)

        Dim gdiImg As New Bitmap(width, height, PixelFormat.Format24bppRgb)

        If (RengderPageGDI(pdfiumPage, RenderFlags.FPDF_ANNOT Or RenderFlags.FPDF_LCD_TEXT Or RenderFlags.FPDF_RENDER_FORCEHALFTONE, gdiImg)) Then
            gdiImg.SetResolution(nResolution, nResolution)
            pdfImg = CreateBitmap(gdiImg)
            KeepPixelOwner(pdfImg, gdiImg)
        Else
            gdiImg.Dispose()
        End If

        Return pdfImg
    End Function

    ''' <summary>
    ''' Adds a closed four-corner path filled with clr to the page. The last point repeats the first
    ''' and sets CloseFigure.
    ''' </summary>
    Public Shared Sub InsertRect(pdfiumPage As PdfPage, x1 As Single, y1 As Single, x2 As Single, y2 As Single, clr As FS_COLOR)
        Dim pathObj As PdfPathObject = PdfPathObject.Create(FillModes.Alternate, False)
        pathObj.FillColor = clr
        pathObj.Path.Add(New FS_PATHPOINTF(x1, y1, PathPointFlags.MoveTo))
        pathObj.Path.Add(New FS_PATHPOINTF(x2, y1, PathPointFlags.LineTo))
        pathObj.Path.Add(New FS_PATHPOINTF(x2, y2, PathPointFlags.LineTo))
        pathObj.Path.Add(New FS_PATHPOINTF(x1, y2, PathPointFlags.LineTo))
        pathObj.Path.Add(New FS_PATHPOINTF(x1, y1, PathPointFlags.LineTo Or PathPointFlags.CloseFigure))
        pdfiumPage.PageObjects.Add(pathObj)
    End Sub

    ''' <summary>
    ''' Corners are normalized first, then four filled strips of width borderWeight are drawn inside
    ''' the rectangle. Example: (0,0)-(100,50) with weight 2 gives a left strip at x 0..2, a top
    ''' strip at y 48..50, a right strip at x 98..100 and a bottom strip at y 0..2. The strips
    ''' overlap at the corners.
    ''' </summary>
    Public Shared Sub InsertFrameRect(pdfiumPage As PdfPage, x1 As Single, y1 As Single, x2 As Single, y2 As Single, clr As FS_COLOR, borderWeight As Single)
        Dim xx1 As Single
        Dim xx2 As Single
        Dim yy1 As Single
        Dim yy2 As Single
        xx1 = Math.Min(x1, x2)
        xx2 = Math.Max(x1, x2)
        yy1 = Math.Min(y1, y2)
        yy2 = Math.Max(y1, y2)
        InsertRect(pdfiumPage, xx1, yy1, xx1 + borderWeight, yy2, clr)
        InsertRect(pdfiumPage, xx1, yy2, xx2, yy2 - borderWeight, clr)
        InsertRect(pdfiumPage, xx2, yy2, xx2 - borderWeight, yy1, clr)
        InsertRect(pdfiumPage, xx2, yy1, xx1, yy1 + borderWeight, clr)
    End Sub

    ''' <summary>
    ''' Return Nothing in a Decimal function yields 0, so a missing page reports a width of 0.
    ''' </summary>
    Public Shared Function GetPageWidth(pdfiumPage As PdfPage) As Decimal
        If IsNothing(pdfiumPage) Then
            Return Nothing
        End If

        Return pdfiumPage.Width
    End Function

    ''' <summary>
    ''' As with GetPageWidth, a missing page reports a height of 0.
    ''' </summary>
    Public Shared Function GetPageHeight(pdfiumPage As PdfPage) As Decimal
        If IsNothing(pdfiumPage) Then
            Return Nothing
        End If

        Return pdfiumPage.Height
    End Function

End Class
