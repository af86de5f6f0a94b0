''' <summary>
''' Revision markup display modes, with fixed values zero, one and two.
''' </summary>
Public Enum EMarkupMode
    wdBalloonRevisions = 0
    wdInLineRevisions = 1
    wdMixedRevisions = 2
End Enum
