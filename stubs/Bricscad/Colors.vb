' Stand-in for the CAD host's API (not the host): colours and transparency.

Namespace Teigha.Colors

    ''' <summary>How a colour is given.</summary>
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    ''' <summary>An entity or layer colour: ByLayer (index 256), ByBlock (0), an ACI index 1..255 or a true colour.</summary>
    Public Class Color
        Private _index As Short
        Private _rgb As System.Drawing.Color

        Private Sub New()
        End Sub

        ''' <summary>The colour from a method and an ACI index (ByLayer → 256, ByBlock → 0).</summary>
        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Dim c As New Color
            Select Case method
                Case ColorMethod.ByLayer : c._index = 256
                Case ColorMethod.ByBlock : c._index = 0
                Case Else : c._index = index
            End Select
            c._rgb = AciToRgb(c._index)
            Return c
        End Function

        ''' <summary>A true colour.</summary>
        Public Shared Function FromColor(c As System.Drawing.Color) As Color
            Dim res As New Color With {._rgb = System.Drawing.Color.FromArgb(c.R, c.G, c.B)}
            res._index = NearestAci(c.R, c.G, c.B)
            Return res
        End Function

        ''' <summary>256 = ByLayer, 0 = ByBlock, 1..255 ACI (nearest ACI for a true colour).</summary>
        Public ReadOnly Property ColorIndex As Short
            Get
                Return _index
            End Get
        End Property

        ''' <summary>The RGB value (ACI table for index colours; white for ByLayer/ByBlock).</summary>
        Public ReadOnly Property ColorValue As System.Drawing.Color
            Get
                Return _rgb
            End Get
        End Property

        ''' <summary>ACI 1..9 standard; 10..249 a fixed hue/shade table; 250..255 greys.</summary>
        Private Shared Function AciToRgb(index As Integer) As System.Drawing.Color
            Select Case index
                Case 1 : Return System.Drawing.Color.FromArgb(255, 0, 0)
                Case 2 : Return System.Drawing.Color.FromArgb(255, 255, 0)
                Case 3 : Return System.Drawing.Color.FromArgb(0, 255, 0)
                Case 4 : Return System.Drawing.Color.FromArgb(0, 255, 255)
                Case 5 : Return System.Drawing.Color.FromArgb(0, 0, 255)
                Case 6 : Return System.Drawing.Color.FromArgb(255, 0, 255)
                Case 8 : Return System.Drawing.Color.FromArgb(128, 128, 128)
                Case 9 : Return System.Drawing.Color.FromArgb(192, 192, 192)
                Case 10 To 249
                    ' 24 hues of 15 degrees, 10 shades each (even: full saturation, odd: pale; darker per pair).
                    Dim hue = ((index \ 10) - 1) * 15.0
                    Dim shade = index Mod 10
                    Dim value = 1.0 - (shade \ 2) * 0.2
                    Dim sat = If(shade Mod 2 = 0, 1.0, 0.5)
                    Return Hsv(hue, sat, value)
                Case 250 To 255
                    Dim g = CInt(51 + (index - 250) * 40.8)
                    Return System.Drawing.Color.FromArgb(g, g, g)
                Case Else
                    Return System.Drawing.Color.FromArgb(255, 255, 255)
            End Select
        End Function

        Private Shared Function Hsv(h As Double, s As Double, v As Double) As System.Drawing.Color
            Dim c = v * s
            Dim x = c * (1 - Math.Abs((h / 60) Mod 2 - 1))
            Dim m = v - c
            Dim r, g, b As Double
            Select Case CInt(Math.Floor(h / 60)) Mod 6
                Case 0 : r = c : g = x : b = 0
                Case 1 : r = x : g = c : b = 0
                Case 2 : r = 0 : g = c : b = x
                Case 3 : r = 0 : g = x : b = c
                Case 4 : r = x : g = 0 : b = c
                Case Else : r = c : g = 0 : b = x
            End Select
            Return System.Drawing.Color.FromArgb(CInt((r + m) * 255), CInt((g + m) * 255), CInt((b + m) * 255))
        End Function

        Private Shared Function NearestAci(r As Integer, g As Integer, b As Integer) As Short
            Dim best As Short = 7
            Dim bestD = Double.MaxValue
            For i As Short = 1 To 255
                Dim c = AciToRgb(i)
                Dim d = CDbl(c.R - r) ^ 2 + CDbl(c.G - g) ^ 2 + CDbl(c.B - b) ^ 2
                If d < bestD Then bestD = d : best = i
            Next
            Return best
        End Function
    End Class

    ''' <summary>A transparency value given by its alpha (0 = fully transparent, 255 = opaque).</summary>
    Public Structure Transparency
        Private ReadOnly _alpha As Byte

        Public Sub New(alpha As Byte)
            _alpha = alpha
        End Sub

        Friend ReadOnly Property Alpha As Byte
            Get
                Return _alpha
            End Get
        End Property
    End Structure

End Namespace
