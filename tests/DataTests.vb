''' <summary>
''' Checks how Trend stores, reads and clears data for each variable through its cst calls. Values,
''' X-Y pairs and candles go in, come back by position counted from 1, and the oldest fall out once
''' BufferSize is reached. The feeding and reading calls report 1 on success and 0 on refusal, and
''' the assertions check those results. Variables are added and BufferSize is set before
''' cstAllocateBuffer, which runs again after a variable is added. Statistics and pausing are
''' checked through the same feed-then-read path, with cstRedraw run where the shown window matters.
''' </summary>
Public Class DataTests
    ''' <summary>
    ''' TrackID = i Mod 2 alternates the variables over tracks 0 and 1, so with three variables vars
    ''' 0 and 2 share track 0.
    ''' </summary>
    Private Function TrendWithVars(ByVal nVars As Integer, Optional ByVal nBufferSize As Integer = 5) As Trend
        Dim t As Trend = ShownTrend(2)
        For i As Integer = 0 To nVars - 1
            t.Vars.Add(New VarItem With {.TrackID = i Mod 2})
        Next
        t.BufferSize = nBufferSize
        t.cstAllocateBuffer()
        Return t
    End Function

    ''' <summary>
    ''' Asserting the 1 first means a refused read fails the test instead of handing back zeros.
    ''' </summary>
    Private Function Read(ByVal t As Trend, ByVal nVarID As Integer, ByVal nPos As Integer) As Double()
        Dim X, Y As Double
        Assert.Equal(1, t.cstGetXYValueFromBuf(nVarID, nPos, X, Y))
        Return {X, Y}
    End Function

    <Fact>
    Public Sub AllocatingKeepsDataWhenVarsGrowAndBufferSizeClearsIt()
        Dim t As Trend = TrendWithVars(2)
        t.cstAddY(1, 7)
        ' Reallocating after adding a third variable keeps var 1's point {1, 7} and lets var 2
        ' take data.
        t.Vars.Add(New VarItem)
        t.cstAllocateBuffer()
        Assert.Equal({1.0, 7.0}, Read(t, 1, 1))
        Assert.Equal(1, t.cstAddY(2, 3))
        ' A new BufferSize drops the stored points, yet the buffer still accepts new ones.
        t.BufferSize = 10
        Dim X, Y As Double
        Assert.Equal(0, t.cstGetXYValueFromBuf(1, 1, X, Y))
        Assert.Equal(1, t.cstAddY(1, 3))
    End Sub

    <Fact>
    Public Sub WithoutVarsNoBufferIsAllocated()
        Dim t As Trend = ShownTrend()
        t.cstAllocateBuffer()
        Assert.Equal(0, t.cstAddY(0, 1))
    End Sub

    <Fact>
    Public Sub AddsAndReadsPoints()
        Dim t As Trend = TrendWithVars(2, 10)
        ' cstAddY numbers samples from 1, so 5, 6 and 7 land at X 1, 2 and 3.
        Assert.Equal(1, t.cstAddY(0, 5))
        Assert.Equal(1, t.cstAddYArray(0, {6.0, 7.0}))
        Assert.Equal(1, t.cstAddXY(1, 2.5, 9))
        ' Row 0 of the array holds the X values and row 1 the Y values, so var 1 gets {3, 10} and
        ' {4, 11} after {2.5, 9}.
        Assert.Equal(1, t.cstAddXYArray(1, New Double(,) {{3, 4}, {10, 11}}))
        Assert.Equal({3.0, 7.0}, Read(t, 0, 3))
        Assert.Equal({4.0, 11.0}, Read(t, 1, 3))
        ' Overwrites position 2 in place without moving the other points.
        Assert.Equal(1, t.cstSetXYValueInBuf(1, 2, 3.5, 12))
        Assert.Equal({3.5, 12.0}, Read(t, 1, 2))
        Assert.Equal(1, t.cstAddBrokenPoint(0, 2))
        t.cstClearAllBrokenPoints()
    End Sub

    <Fact>
    Public Sub DataFedBeforeTheFirstPaintIsShown()
        Dim t As Trend = NewTrend()
        Dim oTrack As New TrackItem
        oTrack.Scales.Add(New ScaleItem)
        t.Tracks.Add(oTrack)
        t.Vars.Add(New VarItem With {.LineColor = Color.Red})
        t.GraphicSmooth = 0
        t.cstAllocateBuffer()
        t.cstAddYArray(0, {10.0, 50.0, 90.0})
        ' The points were stored before the control had a parent form, and the form takes the
        ' control's size so the whole plot is drawn.
        Dim frm As New Form With {.ClientSize = t.Size}
        frm.Controls.Add(t)
        frm.Show()
        t.cstRedraw()
        ' The window stays at 0..20, and the points at X 1, 2 and 3 fall inside it.
        Assert.Equal({0.0, 20.0}, {t.XDisplayMin, t.XDisplayMax})
        Assert.True(CountColor(t, oTrack.ClientRect, Color.Red) > 0)
    End Sub

    <Fact>
    Public Sub BadVarIDsAndPositionsAreRefused()
        Dim t As Trend = TrendWithVars(1)
        Dim X, Y As Double
        t.cstAddY(0, 1)
        ' Only var 0 exists and it holds one point, so var 1, var -1, var 3, position 2 past the
        ' end and position 0 before the first are all refused.
        Assert.Equal(0, t.cstAddY(1, 1))
        Assert.Equal(0, t.cstAddXY(-1, 1, 1))
        Assert.Equal(0, t.cstAddBrokenPoint(3, 1))
        Assert.Equal(0, t.cstGetXYValueFromBuf(0, 2, X, Y))
        Assert.Equal(0, t.cstSetXYValueInBuf(0, 0, 1, 1))
    End Sub

    <Fact>
    Public Sub AFullBufferDropsTheOldestPoint()
        Dim t As Trend = TrendWithVars(1, 3)
        ' Four values into three slots drop the first one, and the rest keep their sample numbers,
        ' so position 1 reads X 2 and position 3 reads X 4.
        t.cstAddYArray(0, {1.0, 2.0, 3.0, 4.0})
        Assert.Equal({2.0, 2.0}, Read(t, 0, 1))
        Assert.Equal({4.0, 4.0}, Read(t, 0, 3))
        Dim X, Y As Double
        Assert.Equal(0, t.cstGetXYValueFromBuf(0, 4, X, Y))
    End Sub

    <Fact>
    Public Sub StoresAndReadsCandles()
        Dim t As Trend = TrendWithVars(1)
        Dim d0 As Date = #1/2/2026#
        ' After the date the arguments run open, close, high, low, as the read-back of 6, 1, 2, 3,
        ' 0 below shows.
        Assert.Equal(1, t.cstAddYCandleData(0, d0, 10, 12, 13, 9))
        Assert.Equal(1, t.cstAddXYCandleData(0, 5, d0.AddDays(1), 12, 16, 17, 11))
        ' The average is taken over the close values ending at position 2: (12 + 16) / 2 = 14.
        Assert.Equal(14.0, t.cstGetCandleAvgValue(0, 2, 2))
        Assert.Equal(1, t.cstSetCandleXYValueInBuf(0, d0.AddDays(2), 2, 6, 1, 2, 3, 0))
        Dim X, O, C, H, L As Double, D As Date
        Assert.Equal(1, t.cstGetCandleXYValueFromBuf(0, 2, X, D, O, C, H, L))
        Assert.Equal({6.0, 1.0, 2.0, 3.0, 0.0}, {X, O, C, H, L})
        Assert.Equal(d0.AddDays(2), D)
        t.DataCursorMode = 2
        ' In DataCursorMode 2 the cursor at X 1 picks the first candle, open 10 and close 12.
        t.DataCursorX = 1
        Assert.Equal(1, t.cstCursorCanldeValue(0, D, O, C, H, L))
        Assert.Equal({10.0, 12.0}, {O, C})
        ' Var 1 does not exist, and an average from position 0 gives 0.
        Assert.Equal(0, t.cstAddYCandleData(1, d0, 1, 1, 1, 1))
        Assert.Equal(0.0, t.cstGetCandleAvgValue(0, 0, 2))
        ' Once the buffer has wrapped, the average still runs back from the given position.
        For i As Integer = 1 To 5
            t.cstAddYCandleData(0, d0, 0, 10 * i, 0, 0)
        Next
        ' Five more candles overflow the five slots and leave closes 10 to 50 at positions 1 to 5.
        ' Going back three from position 4 gives (20 + 30 + 40) / 3 = 30, and going back from
        ' position 1 finds only one close, giving 10.
        Assert.Equal(30.0, t.cstGetCandleAvgValue(0, 4, 3))
        Assert.Equal(10.0, t.cstGetCandleAvgValue(0, 1, 3))
    End Sub

    <Fact>
    Public Sub ClearsVariablesTracksAndRanges()
        Dim t As Trend = TrendWithVars(3, 10)
        For i As Integer = 0 To 2
            ' Vars 0 and 2 sit on track 0 and var 1 on track 1, each with X values 1 to 4.
            t.cstAddYArray(i, {1.0, 2.0, 3.0, 4.0})
        Next
        Dim X, Y As Double
        t.cstClearVariable(0)
        Assert.Equal(0, t.cstGetXYValueFromBuf(0, 1, X, Y))
        ' Clearing track 1 empties only var 1, and var 2 keeps its fourth point.
        t.cstClearTrack(1)
        Assert.Equal(0, t.cstGetXYValueFromBuf(1, 1, X, Y))
        Assert.Equal(1, t.cstGetXYValueFromBuf(2, 4, X, Y))
        ' cstClearAfter drops points with X above 3, and cstClearBefore then drops those below 2,
        ' leaving X 2 and 3 at positions 1 and 2.
        t.cstClearAfter(3)
        Assert.Equal({3.0, 3.0}, Read(t, 2, 3))
        Assert.Equal(0, t.cstGetXYValueFromBuf(2, 4, X, Y))
        t.cstClearBefore(2)
        Assert.Equal({2.0, 2.0}, Read(t, 2, 1))
        ' Out-of-range bounds and track IDs change nothing.
        t.cstClearBefore(-5)
        t.cstClearTrack(7)
        Assert.Equal({3.0, 3.0}, Read(t, 2, 2))
        t.cstClearAll()
        Assert.Equal(0, t.cstGetXYValueFromBuf(2, 1, X, Y))
        ' A wrapped buffer keeps its order, and a variable without data stays empty.
        t = TrendWithVars(2)
        ' Seven values into five slots keep X 3 to 7. Clearing after 6 leaves 3 to 6 in order, and
        ' clearing before 4 then leaves 4, 5 and 6.
        t.cstAddYArray(0, {1.0, 2.0, 3.0, 4.0, 5.0, 6.0, 7.0})
        t.cstClearAfter(6)
        Assert.Equal({3.0, 3.0}, Read(t, 0, 1))
        Assert.Equal({6.0, 6.0}, Read(t, 0, 4))
        Assert.Equal(0, t.cstGetXYValueFromBuf(1, 1, X, Y))
        t.cstClearBefore(4)
        Assert.Equal({4.0, 4.0}, Read(t, 0, 1))
        Assert.Equal(0, t.cstGetXYValueFromBuf(0, 4, X, Y))
    End Sub

    <Fact>
    Public Sub KeepsStatisticsOfAllAndOfShownData()
        Dim t As Trend = TrendWithVars(1, 10)
        t.StatEnabled = True
        t.cstAddYArray(0, {4.0, 8.0, 2.0, 6.0})
        ' Over all the data 4, 8, 2, 6 give minimum 2 at X 3, maximum 8 at X 2 and mean 5. The
        ' window 2..4 holds 8, 2, 6, mean 16 / 3.
        t.cstSetXDisplay(2, 4)
        t.cstRedraw()
        Dim v As VarItem = t.Vars(0)
        Assert.Equal({2.0, 8.0, 5.0, 3.0, 2.0}, {v.m_StatMin, v.m_StatMax, v.m_StatAvg, v.m_StatMinToX, v.m_StatMaxToX})
        Assert.Equal({2.0, 8.0, 16.0 / 3}, {v.m_StatVisibleMin, v.m_StatVisibleMax, v.m_StatVisibleAvg})
        ' The window that follows live data counts, with nothing reading XDisplayMin first.
        t = TrendWithVars(1, 40)
        t.StatEnabled = True
        ' Thirty points run past the 20-wide window, which follows the newest X to 10..30, and the
        ' values 10 to 30 there average 20.
        For i As Integer = 1 To 30
            t.cstAddY(0, i)
        Next
        t.cstRedraw()
        v = t.Vars(0)
        Assert.Equal({10.0, 30.0, 20.0}, {v.m_StatVisibleMin, v.m_StatVisibleMax, v.m_StatVisibleAvg})
    End Sub

    <Fact>
    Public Sub DataFedWhilePausedAppearsOnResume()
        Dim t As Trend = TrendWithVars(2, 10)
        t.Vars(1).GraphType = GraphType.CANDLEBAR
        Dim d0 As Date = #1/2/2026#
        For i As Integer = 1 To 4
            t.cstAddY(0, i)
            t.cstAddYCandleData(1, d0.AddDays(i), i, i + 1, i + 2, i - 1)
        Next
        ' While paused the new point cannot be read. On resume it appears at position 5, and a
        ' candle fed afterwards lands after the two held candles, at position 7.
        t.Pause = True
        Assert.Equal(1, t.cstAddY(0, 5))
        Assert.Equal(1, t.cstAddYCandleData(1, d0.AddDays(5), 5, 6, 7, 4))
        Assert.Equal(1, t.cstAddYCandleData(1, d0.AddDays(6), 6, 7, 8, 5))
        Dim X, Y, O, C, H, L As Double, D As Date
        Assert.Equal(0, t.cstGetXYValueFromBuf(0, 5, X, Y))
        t.Pause = False
        Assert.Equal({5.0, 5.0}, Read(t, 0, 5))
        t.cstAddYCandleData(1, d0.AddDays(7), 7, 8, 9, 6)
        For i As Integer = 5 To 7
            Assert.Equal(1, t.cstGetCandleXYValueFromBuf(1, i, X, D, O, C, H, L))
            Assert.Equal(New Double() {i, i}, {X, O})
            Assert.Equal(d0.AddDays(i), D)
        Next
    End Sub
End Class
