''' <summary>
''' Shared math and format helpers for the graphics code. They convert angles, map video formats to
''' frame sizes and back, and clamp values. They also turn a gradient angle into start and end
''' points inside a unit square or a w×h box, and turn two points back into an angle.
''' </summary>
Public Class GraphicsHelper
    Public Shared Function RadiansToDegrees(radians As Single) As Single
        ' The maths is done in Double and then narrowed to Single; for example, π radians gives
        ' 180.
        Return CType((radians * 180 / Math.PI), Single)
    End Function

    Public Shared Function DegreesToRadians(degrees As Single) As Single
        Return CType((degrees * Math.PI / 180), Single)
    End Function

    Public Shared Function GetSizeFromFormat(fmt As GraphicsFormat) As GraphicsSize
        ' Matching is done on the enum's name text. Any format whose name contains HD1080 gives
        ' 1920×1080, any containing UHD2160 gives 3840×2160, and every other format, HD720
        ' included, gives 1280×720.
        If fmt.ToString.Contains("HD1080") Then
            Return New GraphicsSize(1920, 1080)
        ElseIf fmt.ToString.Contains("UHD2160") Then
            Return New GraphicsSize(3840, 2160)
        Else
            Return New GraphicsSize(1280, 720) 'If not matched on any other set the default
        End If
    End Function

    Public Shared Function GetFormatFromSize(sz As GraphicsSize) As GraphicsFormat
        ' Only the height is checked: 720 gives HD720, 2160 gives UHD2160, and any other height
        ' (1080, or an odd size such as 1280×1024) gives HD1080.
        Select Case sz.Height
            Case 720
                Return GraphicsFormat.HD720
            Case 2160
                Return GraphicsFormat.UHD2160
            Case Else
                Return GraphicsFormat.HD1080
        End Select
    End Function

    ''' <summary>
    ''' Acts as a lower bound that also replaces NaN, so MinSingle(NaN, 0) and MinSingle(-3, 0) both
    ''' return 0.
    ''' </summary>
    Public Shared Function MinSingle(inp As Single, min As Single) As Single
        If Single.IsNaN(inp) Then
            Return min
        ElseIf inp < min Then
            Return min
        Else
            Return inp
        End If
    End Function

    ''' <summary>
    ''' Gives the start and end points (x0, y0, x2, y2) of a line at the given angle across the unit
    ''' square. For example, 0° gives xDiag √2 and p1x 0.207. This yields p0 (-0.207, 0) and p2
    ''' (1.207, 0), which the x clamps pull to {0, 0, 1, 0}.
    ''' </summary>
    Public Shared Function AngleToPoints(angle As Single) As Single()
        Dim rads As Single = GraphicsHelper.DegreesToRadians(angle)
        Dim xDiag As Single = CType((Math.Cos(rads) * Math.Sqrt(2.0F)), Single)
        Dim yDiag As Single = CType((Math.Sin(rads) * Math.Sqrt(2.0F)), Single)
        Dim p1x As Single = xDiag / 2.0F
        Dim p1y As Single = yDiag / 2.0F

        ' Subtracting 0.5 places p0 and p2 symmetrically about the square's centre: p0x = 0.5 −
        ' xDiag/2 and p2x = 0.5 + xDiag/2.
        If p1x <> 0.0F Then
            p1x -= 0.5
        End If

        If p1y <> 0.0F Then
            p1y -= 0.5
        End If

        Dim p0x As Single = -p1x
        Dim p0y As Single = -p1y
        Dim p2x As Single = xDiag - p1x
        Dim p2y As Single = yDiag - p1y
        ' The tangent repeats every 180°, so the reduced angle gives the same slope; VB's Mod
        ' keeps the sign of a negative angle.
        Dim angleRad As Single = GraphicsHelper.DegreesToRadians(angle Mod 180.0F)

        ' An end point outside 0..1 in x slides along the line to the nearest vertical edge,
        ' adjusting y by the slope; the y blocks below then do the same against the horizontal
        ' edges, using the cotangent.
        If p0x < 0 Then
            Dim offset As Single = CType((p0y - Math.Tan(angleRad) * p0x), Single)
            p0x = 0
            p0y = offset
        End If

        If p0x > 1 Then
            Dim offset As Single = CType((p0y + Math.Tan(angleRad) * (1 - p0x)), Single)
            p0x = 1
            p0y = offset
        End If

        If p2x < 0 Then
            Dim offset As Single = CType((p2y - Math.Tan(angleRad) * p2x), Single)
            p2x = 0
            p2y = offset
        End If

        If p2x > 1 Then
            Dim offset As Single = CType((p2y + Math.Tan(angleRad) * (1 - p2x)), Single)
            p2x = 1
            p2y = offset
        End If

        If p0y < 0 Then
            Dim offset As Single = CType((p0x - p0y / Math.Tan(angleRad)), Single)
            p0y = 0
            p0x = offset
        End If

        If p0y > 1 Then
            Dim offset As Single = CType((p0x + (1 - p0y) / Math.Tan(angleRad)), Single)
            p0y = 1
            p0x = offset
        End If

        If p2y < 0 Then
            Dim offset As Single = CType((p2x - p2y / Math.Tan(angleRad)), Single)
            p2y = 0
            p2x = offset
        End If

        If p2y > 1 Then
            Dim offset As Single = CType((p2x + (1 - p2y) / Math.Tan(angleRad)), Single)
            p2y = 1
            p2x = offset
        End If

        Return {p0x, p0y, p2x, p2y}
    End Function

    ''' <summary>
    ''' Limits a value to the range 0 to 1.
    ''' </summary>
    Private Shared Function Clamp(input As Single) As Single
        If input < 0 Then
            Return 0
        ElseIf input > 1.0F Then
            Return 1.0F
        End If
        Return input
    End Function

    ''' <summary>
    ''' Does the same for a w×h box, without clamping; diag holds the squared diagonal until Sqrt is
    ''' applied. For example, 0° with w 4 and h 3 gives length 5 and p1x 0.5, which yields {-0.5, 0,
    ''' 4.5, 0}.
    ''' </summary>
    Public Shared Function AngleToPoints(ByVal angle As Single, ByVal w As Single, ByVal h As Single) As Single()
        Dim rads As Single = GraphicsHelper.DegreesToRadians(angle)
        Dim diag As Single = CType((Math.Pow(w, 2) + Math.Pow(h, 2)), Single)
        Dim xDiag As Single = CType((Math.Cos(rads) * Math.Sqrt(diag)), Single)
        Dim yDiag As Single = CType((Math.Sin(rads) * Math.Sqrt(diag)), Single)
        Dim p1x As Single = xDiag / 2
        Dim p1y As Single = yDiag / 2

        If p1x <> 0.0F Then
            p1x -= w / 2
        End If

        If p1y <> 0.0F Then
            p1y -= h / 2
        End If

        Dim p0x As Single = -p1x
        Dim p0y As Single = -p1y
        Dim p2x As Single = xDiag - p1x
        Dim p2y As Single = yDiag - p1y

        Return {p0x, p0y, p2x, p2y}
    End Function

    ''' <summary>
    ''' Atan2 gives −180..180, and negatives are moved into 0..360. For example, (0, 0) to (0, −1)
    ''' gives −90, which is returned as 270.
    ''' </summary>
    Public Shared Function PointsToAngle(ByVal x0 As Single, ByVal y0 As Single, ByVal x1 As Single, ByVal y1 As Single) As Single
        Dim dX As Single = x1 - x0
        Dim ang As Single = GraphicsHelper.RadiansToDegrees(CType(Math.Atan2(y1 - y0, dX), Single))

        If ang < 0 Then
            ang += 360.0F
        End If

        Return ang
    End Function
End Class
