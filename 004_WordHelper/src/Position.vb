''' <summary>
''' Placement options, implicitly numbered zero to four in the order declared.
''' </summary>
Public Enum Position
    left
    top
    right
    bottom
    center
End Enum
