Option Strict On
Option Explicit On
Imports System.Drawing

''' <summary>
''' The live spotlight settings that SpotlightOverlay.Apply reads. The defaults equal the
''' overlay's own defaults.
''' </summary>
Public Class AppSettings
    Public Property Style As PointerStyle = PointerStyle.Circle

    Public Property CircleDiameter As Integer = 34
    Public Property CircleFill As Color = Color.FromArgb(255, 255, 214, 0)
    ''' <summary>0..100 percent of the fill colour's alpha.</summary>
    Public Property CircleFillOpacity As Integer = 100
    Public Property CircleOutline As Color = Color.Black
    Public Property CircleOutlineWidth As Single = 3.0F

    Public Property HighlightDiameter As Integer = 220
    Public Property HighlightEdgeSoftness As Integer = 12
    Public Property HighlightDim As Color = Color.Black
    ''' <summary>0..100 percent of the dim colour's alpha.</summary>
    Public Property HighlightDimOpacity As Integer = 55

    Public Property MagnifyDiameter As Integer = 260
    Public Property MagnifyZoom As Double = 2.0
    Public Property MagnifyOutline As Color = Color.Black
    Public Property MagnifyOutlineWidth As Single = 3.0F
End Class
