''' <summary>
''' Page orientations: Portright and Landscape get 0 and 1 implicitly, PrinterDefault is -1.
''' </summary>
Public Enum EPageOrientation
    Portright
    Landscape
    PrinterDefault = -1
End Enum
