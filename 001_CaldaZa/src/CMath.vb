''' <summary>
''' Number conversions the PDF and image code needs.
''' </summary>
Friend Class CMath

    ''' <summary>
    ''' The same 32 bits read as a signed number, e.g. a palette entry &amp;HFF000000 gives -16777216.
    ''' </summary>
    Public Shared Function Uint2Int(ByVal src As UInteger) As Integer
        Return BitConverter.ToInt32(BitConverter.GetBytes(src), 0)
    End Function

End Class
