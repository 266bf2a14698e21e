Public Class DrawTests
    Private Shared ReadOnly LineColors() As Color = {Color.Red, Color.Lime, Color.Blue, Color.Orange, Color.Purple}

    ' Two tracks, a variable of each GraphType and one item of every other kind.
    Private Function FullTrend() As Trend
        Dim t As Trend = ShownTrend(2)
        t.AutoRedraw = False
        t.GraphicSmooth = 0
        t.Tracks(0).StopPos = 0.45
        t.Tracks(1).StartPos = 0.55
        For i As Integer = 0 To 4
            t.Vars.Add(New VarItem With {.TrackID = i \ 3, .GraphType = CType(i, GraphType), .LineColor = LineColors(i), .PointFillStartColor = LineColors(i), .PointFillEndColor = LineColors(i), .PointSize = 4, .DigitalX = 0.1 + i * 0.2, .DigitalY = 0.95, .DigitalColor = Color.Yellow})
        Next
        t.Vars(0).AreaFill = True
        t.Vars(0).PointFillStartColor = Color.Pink
        t.cstAllocateBuffer()
        For n As Integer = 1 To 15
            For i As Integer = 0 To 3
                t.cstAddY(i, 20 + 3 * n + 10 * i Mod 60)
            Next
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
                For Each c As Color In {Color.Pink, Color.Magenta, Color.Cyan, Color.Khaki, Color.Navy, Color.Teal, Color.Yellow, Color.SaddleBrown, Color.Blue}
                    Assert.True(CountColor(t, rcAll, c) > 0, $"{c} in orientation {nOrientation}, mode {nMode}")
                Next
            Next
        Next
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
        Dim cPlain As Color = CType(t.Image, Bitmap).GetPixel(t.Width \ 2, 8)
        t.Effect = 1
        t.cstRedraw()
        Assert.True(CType(t.Image, Bitmap).GetPixel(t.Width \ 2, 8).GetBrightness() > cPlain.GetBrightness())
        Assert.Equal(cPlain, CType(t.Image, Bitmap).GetPixel(t.Width \ 2, t.Height - 8))
    End Sub
End Class
