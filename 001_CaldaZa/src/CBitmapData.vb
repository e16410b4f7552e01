' Pairs a Bitmap with a file extension string and releases the bitmap when the pair is disposed.
Imports System.Drawing
Imports System.Drawing.Imaging

Class CBitmapData
    Implements IDisposable

    Public bmpImage As Bitmap = Nothing
    Public sFileExt As String = Nothing

    Public Sub New(bmp As Bitmap, ext As String)
        bmpImage = bmp
        sFileExt = ext
    End Sub
    ''' <summary>
    ''' Setting the field to Nothing makes a second Dispose call do nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not (IsNothing(bmpImage)) Then
            bmpImage.Dispose()
            bmpImage = Nothing
        End If
    End Sub
End Class
