''' <summary>
''' Redraws Trends and checks with CountColor whether a given color appears inside a rectangle, so
''' that each kind of graph and decoration is shown where it belongs. FullTrend builds one Trend
''' with every graph type and one item of each other kind, mostly in colors of their own, so one
''' redraw can be checked color by color in both orientations and both display modes. The other
''' tests build smaller Trends to check track fallback, the glass effect, placement on a log scale,
''' area fill from a set point and the cut at the sweep line.
''' </summary>
Public Class DrawTests
    Private Shared ReadOnly LineColors() As Color = {Color.Red, Color.Lime, Color.Blue, Color.Orange, Color.Purple}

    ' Two tracks, a variable of each GraphType and one item of every other kind.
    Private Function FullTrend() As Trend
        Dim t As Trend = ShownTrend(2)
        t.AutoRedraw = False
        t.GraphicSmooth = 0
        ' The gap between 0.45 and 0.55 keeps the two tracks apart, so a color counted in one
        ' track's ClientRect cannot come from the other track.
        t.Tracks(0).StopPos = 0.45
        t.Tracks(1).StartPos = 0.55
        For i As Integer = 0 To 4
            ' i \ 3 puts vars 0 to 2 on track 0 and vars 3 and 4 on track 1. Casting i gives each
            ' of the five GraphType values once, and DigitalX spaces the readouts at 0.1, 0.3,
            ' 0.5, 0.7 and 0.9.
            t.Vars.Add(New VarItem With {.TrackID = i \ 3, .GraphType = CType(i, GraphType), .LineColor = LineColors(i), .PointFillStartColor = LineColors(i), .PointFillEndColor = LineColors(i), .PointSize = 4, .DigitalX = 0.1 + i * 0.2, .DigitalY = 0.95, .DigitalColor = Color.Yellow})
        Next
        t.Vars(0).AreaFill = True
        ' A pink fill start color tells the area fill apart from the red line of var 0.
        t.Vars(0).PointFillStartColor = Color.Pink
        t.cstAllocateBuffer()
        For n As Integer = 1 To 15
            For i As Integer = 0 To 3
                ' Mod binds after the multiplication, so 10 * i Mod 60 is 10 * i for i up to 3.
                ' Values run from 23 at n = 1, i = 0 up to 95 at n = 15, i = 3.
                t.cstAddY(i, 20 + 3 * n + 10 * i Mod 60)
            Next
            ' The close is 40 + n for odd n and 40 for even n, so later even candles close below
            ' their open: for example, n = 12 opens at 42 and closes at 40.
            t.cstAddYCandleData(4, #1/1/2026#, 30 + n, 40 + n * (n Mod 2), 60, 20)
        Next
        t.Legends.Add(New LegendItem With {.X = 0.02, .Y = 0.02, .Width = 20, .Height = 10, .FillStartColor = Color.Magenta, .Text = "Var"})
        t.Captions.Add(New CaptionItem With {.X = 0.5, .Y = 0.01, .Text = "Caption", .TextColor = Color.Cyan, .TextFont = New Font("Arial", 14, FontStyle.Bold)})
        t.XBands.Add(New BandItem With {.TrackID = 1, .XStart = 2, .XStop = 4, .FillStartColor = Color.Khaki, .FillEndColor = Color.Khaki})
        t.Annotations.Add(New AnnotationItem With {.TrackID = 0, .XValue = 3, .YValue = 80, .Text = "Note", .TextColor = Color.White, .BackFillStartColor = Color.Navy, .BackFillEndColor = Color.Navy})
        t.Marks.Add(New MarkItem With {.TrackID = 1, .XValue = 12, .YValue = 50, .Shape = MarkShape.Diamond, .FillStartColor = Color.Teal, .FillEndColor = Color.Teal})
        ' An out-of-range track falls back to track 0.
        t.Annotations.Add(New AnnotationItem With {.TrackID = 9, .XValue = 5, .YValue = 50, .Text = "Moved"})
        t.DigitalStyle = 1
        t.BorderWidth = 5
        t.BorderColor = Color.SaddleBrown
        t.BorderMode = 1
        Return t
    End Function

    <Fact>
    Public Sub DrawsEveryPartInBothOrientationsAndModes()
        Dim t As Trend = FullTrend()
        For Each nOrientation As Integer In {0, 1}
            For Each nMode As Integer In {0, 1}
                t.Orientation = nOrientation
                t.DisplayMode = nMode
                t.cstRedraw()
                Dim rcAll As New Rectangle(0, 0, t.Width, t.Height)
                ' VShowXYDataSingle has no candlestick branch, so candles show only when horizontal.
                For i As Integer = 0 To 4 - nOrientation
                    Assert.True(CountColor(t, t.Tracks(i \ 3).ClientRect, LineColors(i)) > 0, $"var {i} in orientation {nOrientation}, mode {nMode}")
                Next
                ' Most of these colors belong to one item each: the pink area fill, magenta
                ' legend, cyan caption, khaki band, navy annotation, teal mark, yellow readouts
                ' and brown border.
                For Each c As Color In {Color.Pink, Color.Magenta, Color.Cyan, Color.Khaki, Color.Navy, Color.Teal, Color.Yellow, Color.SaddleBrown, Color.Blue}
                    Assert.True(CountColor(t, rcAll, c) > 0, $"{c} in orientation {nOrientation}, mode {nMode}")
                Next
            Next
        Next
        ' Reading TrackID after drawing shows that the fallback to track 0 is written back into
        ' the annotation.
        Assert.Equal(0, t.Annotations(1).TrackID)
    End Sub

    <Fact>
    Public Sub AVariableOnAMissingTrackFallsBackToTheLastTrack()
        Dim t As Trend = ShownTrend(2)
        t.GraphicSmooth = 0
        t.Tracks(0).StopPos = 0.45
        t.Tracks(1).StartPos = 0.55
        For i As Integer = 0 To 2
            t.Vars.Add(New VarItem With {.LineColor = LineColors(i)})
        Next
        ' Var 1 names track 7 of only two tracks, and the test expects it on track 1, while vars 0
        ' and 2 keep the default track 0.
        t.Vars(1).TrackID = 7
        t.cstAllocateBuffer()
        For n As Integer = 1 To 10
            For i As Integer = 0 To 2
                t.cstAddY(i, 5 * n + 20 * i)
            Next
        Next
        For Each nOrientation As Integer In {0, 1}
            t.Orientation = nOrientation
            t.cstRedraw()
            For i As Integer = 0 To 2
                Assert.True(CountColor(t, t.Tracks(If(i = 1, 1, 0)).ClientRect, LineColors(i)) > 0, $"var {i} in orientation {nOrientation}")
            Next
        Next
    End Sub

    <Fact>
    Public Sub TheGlassEffectLightensTheTop()
        Dim t As Trend = FullTrend()
        t.cstRedraw()
        ' Pixels are sampled at mid-width, 8 pixels from the top and 8 from the bottom, and the
        ' glass is expected to lighten the first and leave the second unchanged.
        Dim cPlain As Color = CType(t.Image, Bitmap).GetPixel(t.Width \ 2, 8)
        t.Effect = 1
        t.cstRedraw()
        Assert.True(CType(t.Image, Bitmap).GetPixel(t.Width \ 2, 8).GetBrightness() > cPlain.GetBrightness())
        Assert.Equal(cPlain, CType(t.Image, Bitmap).GetPixel(t.Width \ 2, t.Height - 8))
        ' With a data cursor the frame is shown from the pre-cursor snapshot, glass and all.
        t.DataCursorMode = 1
        t.cstRedraw()
        Assert.True(CType(t.Image, Bitmap).GetPixel(t.Width \ 2, 8).GetBrightness() > cPlain.GetBrightness())
    End Sub

    <Fact>
    Public Sub MarksAndAnnotationsSitOnTheirOwnTrackAndScale()
        Dim t As Trend = ShownTrend(2)
        t.GraphicSmooth = 0
        t.Tracks(0).StopPos = 0.45
        t.Tracks(1).StartPos = 0.55
        ' With its scales cleared, track 1 gives the marks and annotations placed on it nothing to
        ' be drawn against.
        t.Tracks(1).Scales.Clear()
        Dim oScale As ScaleItem = t.Tracks(0).Scales(0)
        oScale.DataType = 1
        oScale.Min = 1 : oScale.DisplayMin = 1
        oScale.Max = 1000 : oScale.DisplayMax = 1000
        ' Items on the track without scales are skipped; those after them are still drawn.
        t.Marks.Add(New MarkItem With {.XValue = 5, .YValue = 10, .FillStartColor = Color.Teal, .FillEndColor = Color.Teal})
        t.Marks.Add(New MarkItem With {.TrackID = 1, .XValue = 5, .YValue = 10})
        t.Marks.Add(New MarkItem With {.XValue = 12, .YValue = 100, .Shape = MarkShape.RightArrow, .Width = 60, .Height = 12, .BorderWidth = 0, .FillStartColor = Color.Olive, .FillEndColor = Color.Olive})
        t.Annotations.Add(New AnnotationItem With {.XValue = 15, .YValue = 10, .Text = "Log", .BackFillStartColor = Color.Navy, .BackFillEndColor = Color.Navy})
        t.Annotations.Add(New AnnotationItem With {.TrackID = 1, .XValue = 15, .YValue = 10, .Text = "None"})
        t.Annotations.Add(New AnnotationItem With {.XValue = 5, .YValue = 300, .Text = "After", .BackFillStartColor = Color.Maroon, .BackFillEndColor = Color.Maroon})
        t.cstRedraw()
        ' 10 on a 1..1000 log scale lies a third of the way up.
        Dim rc As Rectangle = t.Tracks(0).Rect
        ' The band is 16 pixels tall and centred a third of the way up from the bottom; on a
        ' 300-pixel track it spans Bottom - 108 to Bottom - 92.
        Dim rcLog As New Rectangle(rc.Left, rc.Bottom - rc.Height \ 3 - 8, rc.Width, 16)
        Assert.True(CountColor(t, rcLog, Color.Teal) > 0)
        Assert.True(CountColor(t, rcLog, Color.Navy) > 0)
        ' The maroon annotation comes after the skipped items and must still appear; 300 lies
        ' about 0.83 of the way up the log scale.
        Assert.True(CountColor(t, rc, Color.Maroon) > 0)
        ' A wide arrow keeps its shaft inside its 60 x 12 box.
        Dim nOlive As Integer = CountColor(t, rc, Color.Olive)
        Assert.True(nOlive > 0)
        ' The bound of 60 * 12 \ 2 = 360 pixels is half of the 720-pixel box.
        Assert.True(nOlive < 60 * 12 \ 2)
    End Sub

    <Fact>
    Public Sub AnAreaFillGrowsFromItsSetPointOnALogScale()
        Dim t As Trend = ShownTrend()
        t.GraphicSmooth = 0
        Dim oScale As ScaleItem = t.Tracks(0).Scales(0)
        oScale.DataType = 1
        oScale.Min = 1 : oScale.DisplayMin = 1
        oScale.Max = 1000 : oScale.DisplayMax = 1000
        t.Vars.Add(New VarItem With {.AreaFill = True, .SetPointValue = 10, .PointFillStartColor = Color.Pink, .PointFillEndColor = Color.Pink})
        t.cstAllocateBuffer()
        t.cstAddYArray(0, Enumerable.Repeat(100.0, 20).ToArray())
        ' The fill lies between 10 and 100, a third and two thirds of the way up or across.
        For Each nOrientation As Integer In {0, 1}
            t.Orientation = nOrientation
            t.cstRedraw()
            Dim rc As Rectangle = t.Tracks(0).ClientRect
            ' Halfway up lies between the set point at a third and the data at two thirds, so it
            ' must be filled. A fifth from the top, four fifths up, lies beyond 100 and must not
            ' be filled. In the vertical orientation the same checks use columns, the outer one a
            ' fifth in from the right.
            Dim rcMiddle As Rectangle = If(nOrientation = 0, New Rectangle(rc.Left, rc.Top + rc.Height \ 2, rc.Width, 1), New Rectangle(rc.Left + rc.Width \ 2, rc.Top, 1, rc.Height))
            Dim rcOuter As Rectangle = If(nOrientation = 0, New Rectangle(rc.Left, rc.Top + rc.Height \ 5, rc.Width, 1), New Rectangle(rc.Right - rc.Width \ 5, rc.Top, 1, rc.Height))
            Assert.True(CountColor(t, rcMiddle, Color.Pink) > 0, $"orientation {nOrientation}")
            Assert.Equal(0, CountColor(t, rcOuter, Color.Pink))
        Next
    End Sub

    <Fact>
    Public Sub SweepModeCutsTheNewestPointAtTheSweepLine()
        For Each nOrientation As Integer In {0, 1}
            Dim t As Trend = ShownTrend()
            t.GraphicSmooth = 0
            t.Orientation = nOrientation
            t.DisplayMode = 1
            t.Vars.Add(New VarItem With {.PointShape = 1, .PointSize = 12, .PointBorderWidth = 0, .PointFillStartColor = Color.Lime})
            t.cstAllocateBuffer()
            t.cstAddYArray(0, Enumerable.Repeat(50.0, 10).ToArray())
            t.cstRedraw()
            ' mi_SweepLinePos is read by reflection as the sweep line's pixel along X.
            Dim nSweep As Integer = Field(t, "mi_SweepLinePos")
            Dim rc As Rectangle = t.Tracks(0).ClientRect
            ' The 20-pixel strip starts one pixel past the sweep line, so a 12-pixel point centred
            ' on the line would reach 6 pixels into it unless cut.
            Dim rcAfter As Rectangle = If(nOrientation = 0, New Rectangle(nSweep + 1, rc.Top, 20, rc.Height), New Rectangle(rc.Left, nSweep + 1, rc.Width, 20))
            Assert.True(CountColor(t, rc, Color.Lime) > 0)
            Assert.Equal(0, CountColor(t, rcAfter, Color.Lime))
        Next
    End Sub
End Class
