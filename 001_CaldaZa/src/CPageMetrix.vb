''' <summary>
''' Holds a rotation angle with a document rectangle and a page rectangle, each rebuilt from the
''' coordinates passed to the constructor.
''' </summary>
Friend Class CPageMetrix
    Public m_RotAngle As Integer = 0
    Public m_docRect As New RectangleF
    Public m_pageRect As New RectangleF
    Public Sub New(rot As Integer, rcDoc As RectangleF, rcPage As RectangleF)
        m_RotAngle = rot
        m_docRect = New RectangleF(rcDoc.X, rcDoc.Y, rcDoc.Width, rcDoc.Height)
        m_pageRect = New RectangleF(rcPage.X, rcPage.Y, rcPage.Width, rcPage.Height)
    End Sub
End Class
