''' <summary>
''' Output file formats, with fixed values from zero to three.
''' </summary>
Public Enum WordFileFormat
    Pdf = 0
    PdfA = 1
    Xps = 2
    Doc = 3
End Enum
