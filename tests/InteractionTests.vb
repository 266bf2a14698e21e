''' <summary>
''' Drives a shown Trend with simulated mouse and key input and checks how its X window, Y scale
''' window, track sizes and data cursor respond, along with the events they raise. FedTrend supplies
''' 20 samples on y = 5x, so each value read can be checked against the X it was taken at, and
''' XPixel turns X values into mouse positions. Slider rectangles are read from non-public fields by
''' reflection. Each drag is a Down, a Move and usually an Up, with values read between the steps.
''' </summary>
Public Class InteractionTests
    ' A Trend with X from 0 to 20 shown whole and one variable fed 20 points, y = 5x.
    Private Function FedTrend(Optional ByVal nTracks As Integer = 1) As Trend
        Dim t As Trend = ShownTrend(nTracks)
        t.Vars.Add(New VarItem)
        t.cstAllocateBuffer()
        ' cstAddY numbers the samples, so they sit at X 1 to 20 with y from 5 to 100.
        For i As Integer = 1 To 20
            t.cstAddY(0, 5 * i)
        Next
        t.cstRedraw()
        Return t
    End Function

    ' The pixel of X value v along the last track, or along the slider bar when nRange is XMax.
    Private Function XPixel(ByVal t As Trend, ByVal v As Double, Optional ByVal nRange As Double = 20) As Integer
        Dim rc As Rectangle = t.Tracks(t.Tracks.Count - 1).Rect
        ' For a track at left 50 that is 400 wide, v = 4 over 20 gives 50 + 400 * 4 / 20 = 130.
        Return CInt(rc.Left + rc.Width * v / nRange)
    End Function

    Private Function Centre(ByVal rc As Rectangle) As Point
        Return New Point(rc.Left + rc.Width \ 2, rc.Top + rc.Height \ 2)
    End Function

    <Fact>
    Public Sub SetsTheXDisplayWindow()
        Dim t As Trend = FedTrend()
        Assert.Equal(1, t.cstSetXDisplay(5, 10))
        Assert.Equal({5.0, 10.0}, {t.XDisplayMin, t.XDisplayMax})
        ' A reversed window and a negative start are both refused and leave 5..10 in place.
        Assert.Equal(0, t.cstSetXDisplay(10, 5))
        Assert.Equal(0, t.cstSetXDisplay(-1, 5))
        ' Setting XDisplayMax alone keeps the minimum.
        t.XDisplayMax = 15
        Assert.Equal({5.0, 15.0}, {t.XDisplayMin, t.XDisplayMax})
    End Sub

    <Fact>
    Public Sub DraggingTheXSlidersMovesTheWindow()
        Dim t As Trend = FedTrend()
        Dim nPans As Integer
        AddHandler t.cstPan, Sub() nPans += 1
        Dim pt As Point = Centre(CType(Field(t, "mi_rcLeftSld"), Rectangle))
        ' Pressing the left slider's centre and moving to the pixel of X 4 sets XDisplayMin to 4,
        ' checked to whole units.
        Mouse(t, "Down", MouseButtons.Left, pt.X, pt.Y)
        Mouse(t, "Move", MouseButtons.Left, XPixel(t, 4), pt.Y)
        Mouse(t, "Up", MouseButtons.Left, XPixel(t, 4), pt.Y)
        Assert.Equal(4.0, t.XDisplayMin, 0)
        pt = Centre(CType(Field(t, "mi_rcRightSld"), Rectangle))
        Mouse(t, "Down", MouseButtons.Left, pt.X, pt.Y)
        ' Moving the right slider to X 14 makes the window 4..14, which is 10 wide.
        Mouse(t, "Move", MouseButtons.Left, XPixel(t, 14), pt.Y)
        Assert.Equal(14.0, t.XDisplayMax, 0)
        ' Between the sliders both move and the window keeps its width.
        Mouse(t, "Down", MouseButtons.Left, XPixel(t, 10), pt.Y)
        Mouse(t, "Move", MouseButtons.Left, XPixel(t, 12), pt.Y)
        Assert.Equal(10.0, t.XDisplayMax - t.XDisplayMin, 6)
        Assert.Equal(16.0, t.XDisplayMax, 0)
        ' Three drags with one Move each raised cstPan three times.
        Assert.Equal(3, nPans)
    End Sub

    <Fact>
    Public Sub PanningAndPageKeysMoveTheWindow()
        Dim t As Trend = FedTrend()
        t.cstSetXDisplay(10, 20)
        Dim rc As Rectangle = t.Tracks(0).ClientRect
        Mouse(t, "Down", MouseButtons.Right, XPixel(t, 16), rc.Top + 20)
        ' The right-button drag moves the window so that its maximum goes from 20 to 16.
        Mouse(t, "Move", MouseButtons.Right, XPixel(t, 12), rc.Top + 20)
        Assert.Equal(16.0, t.XDisplayMax, 0)
        Mouse(t, "Up", MouseButtons.Right, XPixel(t, 12), rc.Top + 20)
        t.EnablePanning = False
        ' With EnablePanning off, the same drag leaves the window where it was.
        Mouse(t, "Down", MouseButtons.Right, XPixel(t, 16), rc.Top + 20)
        Mouse(t, "Move", MouseButtons.Right, XPixel(t, 12), rc.Top + 20)
        Assert.Equal(16.0, t.XDisplayMax, 0)
        t.DataCursorMode = 2
        t.cstSetXDisplay(10, 20)
        ' In DataCursorMode 2 the left press sets the cursor, and PageUp and PageDown then step
        ' the window by its width of 10.
        Mouse(t, "Down", MouseButtons.Left, XPixel(t, 15), rc.Top + 20)
        Invoke(t, "OnKeyDown", New KeyEventArgs(Keys.PageUp))
        Assert.Equal({0.0, 10.0}, {t.XDisplayMin, t.XDisplayMax})
        Invoke(t, "OnKeyDown", New KeyEventArgs(Keys.PageDown))
        Assert.Equal({10.0, 20.0}, {t.XDisplayMin, t.XDisplayMax})
        ' Feeding and the sliders move the shown window; the keys start from it, unread.
        For i As Integer = 21 To 40
            t.cstAddY(0, 5 * i)
        Next
        ' Feeding up to X 40 has slid the window to 30..40, so PageUp gives 20..30.
        Mouse(t, "Down", MouseButtons.Left, XPixel(t, 15), rc.Top + 20)
        Invoke(t, "OnKeyDown", New KeyEventArgs(Keys.PageUp))
        Assert.Equal({20.0, 30.0}, {t.XDisplayMin, t.XDisplayMax})
        Dim pt As Point = Centre(CType(Field(t, "mi_rcLeftSld"), Rectangle))
        ' Pressing at X 25 on the 0..40 slider bar, between the sliders of 20..30, and moving to
        ' 30 shifts the window by 5 to 25..35.
        Mouse(t, "Down", MouseButtons.Left, XPixel(t, 25, 40), pt.Y)
        Mouse(t, "Move", MouseButtons.Left, XPixel(t, 30, 40), pt.Y)
        Mouse(t, "Up", MouseButtons.Left, XPixel(t, 30, 40), pt.Y)
        Mouse(t, "Down", MouseButtons.Left, XPixel(t, 5), rc.Top + 20)
        ' End moves the cursor to the last sample inside 25..35, so either 34 or 35 is accepted.
        Invoke(t, "OnKeyDown", New KeyEventArgs(Keys.End))
        Assert.InRange(t.DataCursorX, 34, 35)
        Invoke(t, "OnKeyDown", New KeyEventArgs(Keys.PageUp))
        ' PageUp steps back one width from 25..35, giving 15..25.
        Assert.Equal(15.0, t.XDisplayMin, 0)
    End Sub

    <Fact>
    Public Sub DraggingTheYSlidersMovesTheScaleWindow()
        Dim t As Trend = FedTrend()
        Dim oScale As ScaleItem = t.Tracks(0).Scales(0)
        Dim rc As Rectangle = t.Tracks(0).Rect
        ' rcYDisplaySld holds a scale's slider rectangles, read by reflection; the first one is
        ' dragged to set DisplayMax.
        Dim pt As Point = Centre(CType(GetType(ScaleItem).GetField("rcYDisplaySld", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oScale), Rectangle())(0))
        Mouse(t, "Down", MouseButtons.Left, pt.X, pt.Y)
        ' Mid-height maps to 50 on the 0..100 scale, and the lower end stays at 0.
        Mouse(t, "Move", MouseButtons.Left, pt.X, rc.Top + rc.Height \ 2)
        Mouse(t, "Up", MouseButtons.Left, pt.X, rc.Top + rc.Height \ 2)
        Assert.Equal(50.0, oScale.DisplayMax, 0)
        Assert.Equal(0.0, oScale.DisplayMin)
        ' Between the two sliders both move together.
        Mouse(t, "Down", MouseButtons.Left, pt.X, rc.Top + rc.Height * 3 \ 4)
        Mouse(t, "Move", MouseButtons.Left, pt.X, rc.Top + rc.Height \ 4)
        Assert.Equal(50.0, oScale.DisplayMax - oScale.DisplayMin, 6)
        Assert.Equal(100.0, oScale.DisplayMax, 0)
        ' A hidden slider cannot be dragged.
        oScale.SliderVisible = False
        ' With SliderVisible off, a drag across the whole height changes nothing.
        Mouse(t, "Down", MouseButtons.Left, pt.X, rc.Top)
        Mouse(t, "Move", MouseButtons.Left, pt.X, rc.Bottom)
        Assert.Equal(100.0, oScale.DisplayMax, 0)
    End Sub

    <Fact>
    Public Sub AScaleOnPartOfItsTrackIsReadAndDraggedOverThatPart()
        Dim t As Trend = FedTrend()
        Dim oScale As ScaleItem = t.Tracks(0).Scales(0)
        ' StartPos 0.5 puts the scale on the lower half of the track, so its band starts halfway
        ' down.
        oScale.StartPos = 0.5
        oScale.DisplayMax = 50
        t.cstRedraw()
        Dim rc As Rectangle = t.Tracks(0).Rect
        Dim nTop As Integer = rc.Top + CInt(rc.Height / 2), nHeight As Integer = rc.Bottom - nTop
        ' The middle of that band is half of 0..50, read back as the string "25.0".
        Assert.Equal("25.0", Invoke(t, "GetMouseYValueStr", 0, rc.Left + 50, nTop + nHeight \ 2))
        ' Between the two sliders the window moves as far as the pointer over the band.
        Dim pt As Point = Centre(CType(GetType(ScaleItem).GetField("rcYDisplaySld", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oScale), Rectangle())(0))
        ' A quarter of the band is a quarter of the 0..100 range, 25, so 0..50 becomes 25..75.
        Mouse(t, "Down", MouseButtons.Left, pt.X, nTop + nHeight * 3 \ 4)
        Mouse(t, "Move", MouseButtons.Left, pt.X, nTop + nHeight \ 2)
        Assert.Equal(75.0, oScale.DisplayMax, 0)
        Assert.Equal(50.0, oScale.DisplayMax - oScale.DisplayMin, 6)
    End Sub

    <Fact>
    Public Sub DraggingASeparatorResizesTheTracks()
        Dim t As Trend = FedTrend(2)
        t.TrackSeparation = 0.1
        t.cstRedraw()
        Dim nResized As Integer
        AddHandler t.cstTrackResized, Sub() nResized += 1
        ' nGap is the middle of the gap between the tracks and nSep is its width.
        Dim nGap As Integer = (t.Tracks(0).Rect.Bottom + t.Tracks(1).Rect.Top) \ 2
        Dim nSep As Integer = t.Tracks(1).Rect.Top - t.Tracks(0).Rect.Bottom
        Dim X As Integer = t.Tracks(0).Rect.Left + 50
        Mouse(t, "Down", MouseButtons.Left, X, nGap)
        Mouse(t, "Move", MouseButtons.Left, X, nGap + 30)
        Mouse(t, "Up", MouseButtons.Left, X, nGap + 30)
        Assert.Equal(1, nResized)
        ' The gap keeps its width.
        Assert.Equal(nGap + 30 - nSep / 2, t.Tracks(0).Rect.Bottom, 0)
        Assert.Equal(nSep, t.Tracks(1).Rect.Top - t.Tracks(0).Rect.Bottom)
        ' With EnableTrackSizing off, a second drag raises no event.
        t.EnableTrackSizing = False
        Mouse(t, "Down", MouseButtons.Left, X, nGap + 30)
        Mouse(t, "Move", MouseButtons.Left, X, nGap)
        Assert.Equal(1, nResized)
    End Sub

    <Fact>
    Public Sub TheDataCursorFollowsMouseAndKeys()
        Dim t As Trend = FedTrend()
        Dim nHeard As New List(Of Double)
        AddHandler t.cstDataCursorChanged, Sub(x) nHeard.Add(x)
        ' Before DataCursorMode is set, the cursor value reads 0.
        Assert.Equal(0.0, t.cstCursorValue(0))
        t.GraphicSmooth = 0
        t.DataCursorMode = 1
        Dim rc As Rectangle = t.Tracks(0).ClientRect
        ' In DataCursorMode 1 the cursor sits where the mouse was pressed and its value is
        ' interpolated on y = 5x, while the missing var 4 gives 0.
        Mouse(t, "Down", MouseButtons.Left, XPixel(t, 7.5), rc.Top + 20)
        Assert.Equal(7.5, t.DataCursorX, 1)
        Assert.Equal(5 * t.DataCursorX, t.cstCursorValue(0), 6)
        Assert.Equal(0.0, t.cstCursorValue(4))
        ' The line and its value window are drawn.
        Assert.True(CountColor(t, rc, Color.SpringGreen) > 0)
        Assert.True(CountColor(t, New Rectangle(0, 0, t.Width, t.Height), Color.LightYellow) > 0)
        t.DataCursorMode = 2
        ' DataCursorMode 2 snaps to a sample, so 9.2 lands on 9 with value 45. Right then steps to
        ' 10, and Home goes to the first sample at 1.
        Mouse(t, "Move", MouseButtons.Left, XPixel(t, 9.2), rc.Top + 20)
        Assert.Equal(9.0, t.DataCursorX)
        Assert.Equal(45.0, t.cstCursorValue(0))
        Invoke(t, "OnKeyDown", New KeyEventArgs(Keys.Right))
        Assert.Equal(10.0, t.DataCursorX)
        Invoke(t, "OnKeyDown", New KeyEventArgs(Keys.Home))
        Assert.Equal(1.0, t.DataCursorX)
        ' The press, the move and the two keys each raised cstDataCursorChanged, the last one with
        ' X 1.
        Assert.Equal(4, nHeard.Count)
        Assert.Equal(1.0, nHeard(3))
        ' A cursor turned off, resized and on again leaves no old line behind.
        t.DataCursorMode = 0
        t.Size = New Size(600, 300)
        t.DataCursorMode = 1
        rc = t.Tracks(0).ClientRect
        ' The line is pressed near the right edge and then moved left, and the strip it left
        ' behind must hold no SpringGreen.
        Mouse(t, "Down", MouseButtons.Left, rc.Right - 20, rc.Top + 20)
        Mouse(t, "Move", MouseButtons.Left, rc.Left + 20, rc.Top + 20)
        Assert.Equal(0, CountColor(t, New Rectangle(rc.Right - 30, rc.Top + 40, 20, rc.Height - 40), Color.SpringGreen))
    End Sub

    <Fact>
    Public Sub TheCursorFindsItsSampleOnALogXAxis()
        Dim t As Trend = ShownTrend()
        t.Vars.Add(New VarItem)
        t.Vars.Add(New VarItem With {.GraphType = GraphType.CANDLEBAR})
        t.cstAllocateBuffer()
        t.XDataType = 1
        For i As Integer = 0 To 3
            ' With XDataType 1 the samples sit at X 1, 10, 100 and 1000 with values 1 to 4. The
            ' cursor at 10 therefore finds the second sample, value 2 and open 2.
            t.cstAddXY(0, 10 ^ i, i + 1)
            t.cstAddXYCandleData(1, 10 ^ i, #1/1/2026#, i + 1, 0, 0, 0)
        Next
        t.DataCursorMode = 2
        t.DataCursorX = 10
        Assert.Equal(2.0, t.cstCursorValue(0))
        Dim O, C, H, L As Double, D As Date
        Assert.Equal(1, t.cstCursorCanldeValue(1, D, O, C, H, L))
        Assert.Equal(2.0, O)
        ' The keys step from the sample the cursor is on.
        Dim rc As Rectangle = t.Tracks(0).ClientRect
        Mouse(t, "Down", MouseButtons.Left, rc.Left + 5, rc.Top + 20)
        Mouse(t, "Up", MouseButtons.Left, rc.Left + 5, rc.Top + 20)
        t.DataCursorX = 10
        ' Left steps from 10 to the sample at 1, and End gives 10 rather than the last stored X of
        ' 1000.
        Invoke(t, "OnKeyDown", New KeyEventArgs(Keys.Left))
        Assert.Equal(1.0, t.DataCursorX, 6)
        Invoke(t, "OnKeyDown", New KeyEventArgs(Keys.End))
        Assert.Equal(10.0, t.DataCursorX, 6)
    End Sub
End Class
