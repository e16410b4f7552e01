''' <summary>
''' Plain holder for hard margins, printable area and paper size values.
''' </summary>
Friend Class CPageSettingsStorage
    Public HardMarginX As Single
    Public HardMarginY As Single
    Public PrintableArea As RectangleF
    Public PaperSize As Size
End Class
