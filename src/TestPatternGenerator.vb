Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports IO = System.IO

''' <summary>
''' Renders the built-in test patterns into a .bmp so they can flow through the
''' normal image imports as a media type.
''' </summary>
Public Module TestPatternGenerator

    ' Color bars: the top ~2/3 holds seven color bars, a thin strip below holds
    ' the reverse bars, and the bottom band has navy blocks at both ends, white
    ' between them and three near-black blocks in the center.
    Public Function GenerateColorBars(outputPath As String, width As Integer, height As Integer) As Boolean
        ' 24bpp has no alpha channel, so every pixel is opaque.
        Using bmp As New Bitmap(width, height, PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(bmp)
                Dim barColors() As Color = {Color.White, Color.Yellow, Color.Cyan,
                                            Color.Lime, Color.Magenta, Color.Red, Color.Blue}
                Dim reverseBarColors() As Color = {Color.Blue, Color.Black, Color.Magenta,
                                                   Color.Black, Color.Cyan, Color.Black, Color.White}
                ' barWidth is the width divided by 7, rounded up. At width 320 that is 46, and 7 x
                ' 46 = 322, so the last bar is clipped by 2 px.
                Dim barCount = barColors.Length

                ' Bar width is rounded up so the bars cover the full width
                Dim barWidth = CInt(Math.Ceiling(width / barCount))
                ' Example for height 240: the colour bars take 161 rows, the strip 19, and the
                ' bottom band starts at row 180 and is 60 rows tall.
                Dim topBarsHeight = CInt(Math.Round(height * 0.67))            ' ~2/3 for the color bars
                Dim reverseBarsHeight = Math.Max(CInt(Math.Round(height * 0.08)), 1) ' ~8% for the reverse bars (min 1)
                Dim bottomBarsTop = topBarsHeight + reverseBarsHeight             ' the bottom bars start here
                Dim bottomBarsHeight = Math.Max(height - bottomBarsTop, 1)    ' the rest of the panel

                For i = 0 To barCount - 1
                    ' Color strip
                    Using b As New SolidBrush(barColors(i))
                        g.FillRectangle(b, i * barWidth, 0, barWidth, topBarsHeight)
                    End Using
                    ' Reverse strip
                    Using b As New SolidBrush(reverseBarColors(i))
                        g.FillRectangle(b, i * barWidth, topBarsHeight, barWidth, reverseBarsHeight)
                    End Using
                Next

                ' Bottom band: navy blocks of 2/7 of the width at both ends,
                ' white in between.
                Dim navy = Color.FromArgb(255, 10, 10, 60)
                ' At width 320 each navy block is 91 px. The white area then runs from 91 to 229.
                Dim blockWidth = Math.Max(CInt(Math.Round(CDbl(width) * 2 / 7)), 1)
                Dim nearBlackBlockWidth = Math.Max(CInt(Math.Round(CDbl(width) / 3 / 3)), 1)

                Using b As New SolidBrush(navy)
                    g.FillRectangle(b, 0, bottomBarsTop, blockWidth, bottomBarsHeight)
                    g.FillRectangle(b, width - blockWidth, bottomBarsTop, blockWidth, bottomBarsHeight)
                End Using
                Using b As New SolidBrush(Color.White)
                    ' The Max guards against a negative width on very narrow images where the two
                    ' navy blocks overlap.
                    g.FillRectangle(b, blockWidth, bottomBarsTop, Math.Max(width - 2 * blockWidth, 0), bottomBarsHeight)
                End Using

                ' Three near-black blocks, centered on the middle of the width
                Dim blocksStart = (width \ 2) - CInt(Math.Round(1.5 * nearBlackBlockWidth))
                ' Each block is width / 9 wide and the three are centred as a group. At width 320
                ' a block is 36 px, the group starts at 160 - 54 = 106 and ends at 214. Left to
                ' right the grey levels are 5, 0 and 20.
                Dim intensities() As Integer = {5, 0, 20}
                For i As Integer = 0 To 2
                    Using b As New SolidBrush(Color.FromArgb(255, intensities(i), intensities(i), intensities(i)))
                        g.FillRectangle(b, blocksStart + i * nearBlackBlockWidth, bottomBarsTop,
                                        nearBlackBlockWidth, bottomBarsHeight)
                    End Using
                Next
            End Using

            SaveBmp(bmp, outputPath)
        End Using
        Return True
    End Function

    ' Classic TV circle/cross, with four colored markers and an 8-step gray scale
    Public Function GenerateClassicTv(outputPath As String, width As Integer, height As Integer) As Boolean
        Using bmp As New Bitmap(width, height, PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(bmp)
                ' Antialiasing smooths the circle's edge. The filled rectangles stay axis-aligned.
                g.SmoothingMode = SmoothingMode.AntiAlias

                Using b As New SolidBrush(Color.FromArgb(255, 210, 210, 210))
                    g.FillRectangle(b, 0, 0, width, height)
                End Using

                ' A grayscale strip along the bottom.
                Dim grayscaleHeight = Math.Max(CInt(Math.Round(height * 0.12)), 8)
                ' For height 240 the strip is 29 rows (never fewer than 8), leaving a 211-row main
                ' body.
                Dim mainBodyHeight = Math.Max(height - grayscaleHeight, 1)

                ' The circle/cross, centered between the top and the grayscale strip.
                ' Square area, 72% of the shorter side as the circle's diameter.
                Dim circleDiameter = Math.Max(CInt(Math.Round(Math.Min(width, mainBodyHeight) * 0.72)), 16)
                ' At 320x240 the diameter is round(211 x 0.72) = 152 (never below 16), giving a
                ' circle at (84, 29).
                Dim circleLeft = (width - circleDiameter) \ 2
                Dim circleTop = (mainBodyHeight - circleDiameter) \ 2
                Dim circleRect = New Rectangle(circleLeft, circleTop, circleDiameter, circleDiameter)

                ' Thin outline, no fill, with a cross through the center.
                Using pen As New Pen(Color.Black, Math.Max(CSng(Math.Min(width, height)) / 200.0F, 2.0F))
                    ' The pen is 1/200 of the shorter side, and never thinner than 2 px.
                    g.DrawEllipse(pen, circleRect)
                    g.DrawLine(pen, width \ 2, circleTop, width \ 2, circleTop + circleDiameter)
                    g.DrawLine(pen, circleLeft, mainBodyHeight \ 2, circleLeft + circleDiameter, mainBodyHeight \ 2)
                End Using

                ' Colored squares above, right of, below and left of the circle.
                Dim cornerSize = Math.Max(CInt(Math.Min(width, height) / 12), 10)
                ' At 320x240 each marker is CInt(240 / 12) = 20 px, and never smaller than 10.
                Dim cornerHalf = cornerSize \ 2
                Dim centerX = width \ 2
                Dim centerY = mainBodyHeight \ 2
                Dim cornerMargin As Integer = Math.Max(cornerSize \ 3, 4)

                ' Each marker is clamped so it stays inside the image, or inside the main body for
                ' the bottom marker, when the circle nearly fills the space.
                DrawCornerMarker(g, Color.Red, centerX - cornerHalf, Math.Max(circleTop - cornerMargin - cornerSize, 0), cornerSize) ' top
                DrawCornerMarker(g, Color.Lime, Math.Min(circleLeft + circleDiameter + cornerMargin, width - cornerSize), centerY - cornerHalf, cornerSize) ' right
                DrawCornerMarker(g, Color.FromArgb(255, 40, 90, 220), centerX - cornerHalf, Math.Min(circleTop + circleDiameter + cornerMargin, mainBodyHeight - cornerSize), cornerSize) ' bottom
                DrawCornerMarker(g, Color.Yellow, Math.Max(circleLeft - cornerMargin - cornerSize, 0), centerY - cornerHalf, cornerSize) ' left

                ' 8-step gray scale across the full width, in the bottom strip
                Dim stepGap = Math.Max(CInt(Math.Round(width * 0.01)), 1)
                ' There are nine gaps, one before each of the eight steps and one after the last.
                ' At width 320 the gap is 3 and each step is 37, so the last step ends exactly at
                ' 320.
                Dim stepWidth = Math.Max(CInt(Math.Round((width - stepGap * 9) / 8.0)), 1)
                For i As Integer = 0 To 7
                    ' Step 0 is black and step 7 is 255.
                    Dim v As Integer = CInt(Math.Round(i * 255 / 7))
                    Dim stepX = stepGap + i * (stepWidth + stepGap)
                    Using b As New SolidBrush(Color.FromArgb(255, v, v, v))
                        ' The steps are inset by one gap at the top and bottom of the strip.
                        g.FillRectangle(b, stepX, mainBodyHeight + stepGap, stepWidth, Math.Max(grayscaleHeight - 2 * stepGap, 1))
                    End Using
                Next
            End Using

            SaveBmp(bmp, outputPath)
        End Using
        Return True
    End Function

    Private Sub DrawCornerMarker(g As Graphics, color As Color, x As Integer, y As Integer, size As Integer)
        Using b As New SolidBrush(color)
            g.FillRectangle(b, x, y, size, size)
        End Using
    End Sub

    Private Sub SaveBmp(bmp As Bitmap, outputPath As String)
        Dim dir = IO.Path.GetDirectoryName(outputPath)
        ' A bare file name has no directory part, so nothing is created. CreateDirectory does
        ' nothing if the folder already exists.
        If Not String.IsNullOrEmpty(dir) Then IO.Directory.CreateDirectory(dir)
        bmp.Save(outputPath, ImageFormat.Bmp)
    End Sub

End Module
