Option Strict On
Option Explicit On

''' <summary>
''' The spotlight's look. The values start at 0; SpotlightOverlay uses -1 as its
''' "nothing shown yet" sentinel.
''' </summary>
Public Enum PointerStyle
    Circle = 0
    Highlight = 1
    Magnify = 2
End Enum
