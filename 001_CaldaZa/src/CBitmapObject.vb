''' <summary>
''' A rendered page (PNG) read from a stream, for drawing on the printer's graphics. GetImage gives
''' a new Image each call; the caller disposes it.
''' </summary>
Friend Class CBitmapObject
    Implements IDisposable

    Private m_Bitmap As Drawing.Bitmap = Nothing

    Public Sub New(ByVal strm As IO.Stream)
        m_Bitmap = New Drawing.Bitmap(strm)
    End Sub

    Public Function GetImage() As Drawing.Image
        If IsNothing(m_Bitmap) Then Return Nothing
        Return New Drawing.Bitmap(m_Bitmap)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(m_Bitmap) Then
            m_Bitmap.Dispose()
            m_Bitmap = Nothing
        End If
    End Sub

End Class

''' <summary>
''' A rendered page (EMF) read from a stream; the metafile keeps text and lines as vectors.
''' </summary>
Friend Class CMetaFileObject
    Implements IDisposable

    Private m_Stream As IO.MemoryStream = Nothing

    Public Sub New(ByVal strm As IO.Stream)
        m_Stream = New IO.MemoryStream()
        strm.Position = 0
        strm.CopyTo(m_Stream)
    End Sub

    Public Function GetImage() As Drawing.Image
        If IsNothing(m_Stream) Then Return Nothing
        m_Stream.Position = 0
        Return New Drawing.Imaging.Metafile(m_Stream)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(m_Stream) Then
            m_Stream.Dispose()
            m_Stream = Nothing
        End If
    End Sub

End Class
