Partial Public Class Trend
    Inherits System.Windows.Forms.UserControl

#Region " Class variables "

    ' Working values kept between calls.
    Private mi_BufFullVarID As Integer
    Private mi_XMinBufIndex As Integer
    Private mi_XMinBufOffset As Integer
    Private md_XMin As Double
    Private md_MaxLastX As Double
    Private md_StatSum As Double
    Private md_StatVisibleSum As Double
    Private md_SweepXDispMin As Double
    Private md_SweepStartValue As Double
    Private md_SweepStopValue As Double
    Private mrc_SweepLine As Rectangle
    Private mi_DispLatestBufIndex As Integer
    Private mi_XMinSlot As Integer
    Private mi_StatSlot As Integer
    Private mi_VisibleStatSlot As Integer
    Private mrc_SweepTrack As Rectangle
    Private md_VarXMin As Double
    Private md_VarLastX As Double
    Private mi_LastXVarID As Integer
    Private mi_StatBufIndex As Integer
    Private mi_StatVarID As Integer
    Private mi_SweepLoopID As Integer
    Private md_SweepXDispMax As Double
    Private mi_LatestBufIndex As Integer
    Private mrc_SweepClient As Rectangle

#End Region

#Region " Cursor mode function "

    ' The data cursor mode only work on Trend control 
    ' which is docked to the main client though all its tracks.   
    ' Now, it is only work on Trend control that is docked to the main client.
    Private Sub GetCursorX(ByVal X As Integer, ByVal Y As Integer)

        Dim rcMainClientAera As Rectangle   ' The rectangle of 1st track rectangle.
        Dim rcMainClientPAera As Rectangle  ' The rectangle of the 1st track client rectangle.
        Dim XDispRange As Double ' The value range of x display.
        Dim CursorX As Double   ' The x value of the mouth.

        ' Get the value range of the x display min and max.
        XDispRange = mi_XDisplayMax - mi_XDisplayMin

        ' Get the track rectangle and client rectangle.
        rcMainClientAera = m_Tracks.Item(0).Rect
        rcMainClientPAera = m_Tracks.Item(0).ClientRect

        If m_Orientation = Trend.enumOrientation.nHORZ Then

            If m_Direction = Trend.enumDirection.NORMAL Then

                If m_DisplayMode = Trend.enumDisplayMode.SCROLL Then

                    ' Now, the x is at the mouth position
                    CursorX = mi_XDisplayMax - XDispRange * (rcMainClientAera.Right - X) / rcMainClientAera.Width

                    ' Now, the x is at the left most position.
                    If X = rcMainClientPAera.Left + 1 Then
                        CursorX = mi_XDisplayMin
                    End If

                    ' Now, the x is at the right most position.
                    If X = rcMainClientPAera.Right - 1 Then
                        CursorX = mi_XDisplayMax
                    End If

                Else    ' Sweep mode

                    ' If the mouth position is at the left side of the sweep line,
                    ' the x value is less than the span value, vice verse.
                    If X <= mi_SweepLinePos Then

                        ' Now, the x is at the mouth position.
                        CursorX = mi_SpanValue + (mi_SweepValue - mi_SpanValue) * (X - rcMainClientAera.Left) / (mi_SweepLinePos - rcMainClientAera.Left)

                        ' Now, the x is at the left most position.
                        If X = rcMainClientPAera.Left + 1 Then
                            CursorX = mi_SpanValue
                        End If

                    Else

                        ' Now, the x is at the mouth position.
                        CursorX = mi_SpanValue - (mi_SpanValue - mi_SweepValue + XDispRange) * (rcMainClientAera.Right - X) / (rcMainClientAera.Right - mi_SweepLinePos)

                        ' Now, the x is at the right most position.
                        If X = rcMainClientPAera.Right - 1 Then
                            CursorX = mi_SpanValue
                        End If

                    End If

                End If

            Else    'REVERSE

                If m_DisplayMode = Trend.enumDisplayMode.SCROLL Then

                    ' Now, the x is at the mouth position
                    CursorX = mi_XDisplayMax - XDispRange * (X - rcMainClientAera.Left) / rcMainClientAera.Width

                    ' Now, the x is at the left most position.
                    If X = rcMainClientPAera.Left + 1 Then
                        CursorX = mi_XDisplayMax
                    End If

                    ' Now, the x is at the right most position.
                    If X = rcMainClientPAera.Right - 1 Then
                        CursorX = mi_XDisplayMin
                    End If

                Else    ' Sweep mode

                    ' If the mouth position is at the right side of the sweep line,
                    ' the x value is less than the span value, vice verse.
                    If X >= mi_SweepLinePos Then

                        ' Now, the x is at the mouth position.
                        CursorX = mi_SpanValue + (mi_SweepValue - mi_SpanValue) * (rcMainClientAera.Right - X) / (rcMainClientAera.Right - mi_SweepLinePos)

                        ' Now, the x is at the right most position.
                        If X = rcMainClientPAera.Right - 1 Then
                            CursorX = mi_SpanValue
                        End If

                    Else

                        ' Now, the x is at the mouth position.
                        CursorX = mi_SpanValue - (mi_SpanValue - mi_SweepValue + XDispRange) * (X - rcMainClientAera.Left) / (mi_SweepLinePos - rcMainClientAera.Left)

                        ' Now, the x is at the left most position.
                        If X = rcMainClientPAera.Left + 1 Then
                            CursorX = mi_SpanValue
                        End If

                    End If

                End If

            End If

        Else    ' Orientation is vertical.

            If m_Direction = Trend.enumDirection.NORMAL Then

                If m_DisplayMode = Trend.enumDisplayMode.SCROLL Then

                    ' Now, the x is at the mouth position
                    CursorX = mi_XDisplayMax - XDispRange * (rcMainClientAera.Bottom - Y) / rcMainClientAera.Height

                    ' Now, the x is at the left most position.
                    If Y = rcMainClientPAera.Top + 1 Then
                        CursorX = mi_XDisplayMin
                    End If

                    ' Now, the x is at the right most position.
                    If Y = rcMainClientPAera.Bottom - 1 Then
                        CursorX = mi_XDisplayMax
                    End If

                Else    ' Sweep mode

                    ' If the mouth position is at the left side of the sweep line,
                    ' the x value is less than the span value, vice verse.
                    If Y <= mi_SweepLinePos Then

                        ' Now, the x is at the mouth position.
                        CursorX = mi_SpanValue + (mi_SweepValue - mi_SpanValue) * (Y - rcMainClientAera.Top) / (mi_SweepLinePos - rcMainClientAera.Top)

                        ' Now, the x is at the left most position.
                        If Y = rcMainClientPAera.Top + 1 Then
                            CursorX = mi_SpanValue
                        End If

                    Else

                        ' Now, the x is at the mouth position.
                        CursorX = mi_SpanValue - (mi_SpanValue - mi_SweepValue + XDispRange) * (rcMainClientAera.Bottom - Y) / (rcMainClientAera.Bottom - mi_SweepLinePos)

                        ' Now, the x is at the right most position.
                        If Y = rcMainClientPAera.Bottom - 1 Then
                            CursorX = mi_SpanValue
                        End If

                    End If

                End If

            Else    ' REVERSE

                If m_DisplayMode = Trend.enumDisplayMode.SCROLL Then

                    ' Now, the x is at the mouth position
                    CursorX = mi_XDisplayMax - XDispRange * (Y - rcMainClientAera.Top) / rcMainClientAera.Height

                    ' Now, the x is at the left most position.
                    If Y = rcMainClientPAera.Top + 1 Then
                        CursorX = mi_XDisplayMax
                    End If

                    ' Now, the x is at the right most position.
                    If Y = rcMainClientPAera.Bottom - 1 Then
                        CursorX = mi_XDisplayMin
                    End If

                Else    ' Sweep mode

                    ' If the mouth position is at the left side of the sweep line,
                    ' the x value is less than the span value, vice verse.
                    If Y >= mi_SweepLinePos Then

                        ' Now, the x is at the mouth position.
                        CursorX = mi_SpanValue + (mi_SweepValue - mi_SpanValue) * (rcMainClientAera.Bottom - Y) / (rcMainClientAera.Bottom - mi_SweepLinePos)

                        ' Now, the x is at the left most position.
                        If Y = rcMainClientPAera.Bottom - 1 Then
                            CursorX = mi_SpanValue
                        End If

                    Else

                        ' Now, the x is at the mouth position.
                        CursorX = mi_SpanValue - (mi_SpanValue - mi_SweepValue + XDispRange) * (Y - rcMainClientAera.Top) / (mi_SweepLinePos - rcMainClientAera.Top)

                        ' Now, the x is at the right most position.
                        If Y = rcMainClientPAera.Top + 1 Then
                            CursorX = mi_SpanValue
                        End If

                    End If

                End If

            End If

        End If

        ' Data cursor is stick on mouse.
        If m_DataCursorMode = Trend.enumDataCursorMode.DATACURSOR_MOUSESTICK Then

            ' Get the data cursor x value
            mi_DataCursorX = CursorX

            If m_XDataType = Trend.enumXDataType.NORMAL Then
                m_DataCursorX = CursorX
            Else
                ' The cursor value is a log value, so get the true value.
                m_DataCursorX = 10 ^ CursorX
            End If

        Else    ' Data cursor is stick on data points.

            ' Get the data cursor x value.
            m_DataCursorX = mi_XDataBuf(GetIndexByCursorX(CursorX, 0), 0)

            If m_XDataType = Trend.enumXDataType.NORMAL Then
                ' m_DataCursorX already set to the non-log value of the point
                mi_DataCursorX = m_DataCursorX
            Else
                ' m_DataCursorX set to the non-log value of the point so convert to its log
                mi_DataCursorX = MyLog10(m_DataCursorX)
            End If
        End If

    End Sub

    ' Get the current cursor x by buffer index.
    ' Input: nCursorX - The current cursor x value.
    '        nVarID - The variable object ID.
    ' Return value - The buffer index 
    Private Function GetIndexByCursorX(ByVal nCursorX As Double, ByVal nVarID As Integer) As Integer

        Dim li_BufIndex As Integer
        Dim ld_DeltaX As Double
        Dim li_MinIndex As Integer
        Dim ld_MinDeltaX As Double
        Dim ld_ComX As Double

        ' The buffer holds raw x values while nCursorX is in display units, so a log axis compares
        ' log10 of each stored value.
        If m_XDataType > Trend.enumXDataType.NORMAL Then
            ld_ComX = MyLog10(mi_XDataBuf(0, nVarID))
        Else
            ld_ComX = mi_XDataBuf(0, nVarID)
        End If

        ld_MinDeltaX = System.Math.Abs(ld_ComX - nCursorX)

        For li_BufIndex = 1 To LatestBufIndex(nVarID)

            If m_XDataType > Trend.enumXDataType.NORMAL Then
                ld_ComX = MyLog10(mi_XDataBuf(li_BufIndex, nVarID))
            Else
                ld_ComX = mi_XDataBuf(li_BufIndex, nVarID)
            End If

            ld_DeltaX = System.Math.Abs(ld_ComX - nCursorX)

            If ld_DeltaX < ld_MinDeltaX Then
                ld_MinDeltaX = ld_DeltaX
                li_MinIndex = li_BufIndex
            End If

        Next li_BufIndex

        Return (li_MinIndex)

    End Function

#End Region

#Region " Get the variables statistic value "

    ' Get latest buffer index by the variable ID.
    Private Function LatestBufIndex(ByVal nVarID As Integer) As Integer

        ' If the buffer is not full, return the index by the variable object, otherwise return buffer size - 1.
        If Not (m_Vars.Item(nVarID).m_IsBufferFull) Then
            LatestBufIndex = GetDispLatestBufIndex(nVarID)
        Else
            LatestBufIndex = m_BufferSize - 1
        End If

    End Function

    ' Get display latest buffer index by the input variabled ID.
    Private Function GetDispLatestBufIndex(ByVal nVarID As Integer) As Integer

        ' Index minus 1 is because it is already return the next index.
        mi_DispLatestBufIndex = m_Vars.Item(nVarID).m_BufIndex - 1

        ' It should not happend,
        ' If the condition is not suit in the input parameters.
        If mi_DispLatestBufIndex < 0 Then
            mi_DispLatestBufIndex = 0
        End If

        Return (mi_DispLatestBufIndex)

    End Function

    ' Return if one of the variables buffer is full.
    Private Function GetIsVarBufferFull() As Boolean

        Dim lb_IsBufferFull As Boolean

        For mi_BufFullVarID = 0 To m_Vars.Count - 1
            If m_Vars.Item(mi_BufFullVarID).m_IsBufferFull Then
                lb_IsBufferFull = True
                Exit For
            End If
        Next mi_BufFullVarID

        Return (lb_IsBufferFull)

    End Function

    ' Get the minimum x value of the single variable.
    Private Function GetXMinSingle(ByVal nVarID As Integer) As Double

        ' Returns the x of the oldest point. Before the buffer wraps, that is slot 0. Once it is
        ' full, the oldest slot is the one right after the latest write.
        If Not (m_Vars.Item(nVarID).m_IsBufferFull) Then

            ' All the sliders are not reach the right most yet.
            ' Or the scroll rond buffer is not full yet.
            mi_XMinBufIndex = 0
            mi_XMinBufOffset = 0

        Else

            ' The sliders are at the right most position or 
            ' the scroll rond buffer is full
            mi_XMinBufIndex = GetDispLatestBufIndex(nVarID) - m_BufferSize + 1
            mi_XMinBufOffset = m_BufferSize

        End If

        mi_XMinSlot = mi_XMinBufOffset + mi_XMinBufIndex

        If mi_XMinSlot > m_BufferSize - 1 Then
            mi_XMinSlot = mi_XMinSlot - m_BufferSize
        End If

        Return (mi_XDataBuf(mi_XMinSlot, nVarID))

    End Function

    ' Get the minimum x value of all the variable.
    Private Function GetXMin() As Double

        ' Default XMin.
        md_XMin = GetXMinSingle(0)

        ' GetXMinSingle works in mi_XMinBufIndex, mi_XMinBufOffset and mi_XMinSlot, not
        ' mi_XMinVarID, so this loop counter survives the call. A helper called from a loop over
        ' one of the shared working fields must not use that field.
        For mi_XMinVarID = 1 To m_Vars.Count - 1
            md_VarXMin = GetXMinSingle(mi_XMinVarID)
            If md_XMin > md_VarXMin Then
                md_XMin = md_VarXMin
            End If
        Next mi_XMinVarID

        Return (md_XMin)

    End Function

    ' Get the maximum x value of the last rounded point in all variables.
    Private Function GetMaxLastX() As Double

        ' Default LastX
        If Not (m_Pause) Then
            md_MaxLastX = m_Vars.Item(0).LastX
        Else
            md_MaxLastX = m_Vars.Item(0).m_tmpLastX
        End If

        ' Get the maximum of the latest x value in all the variables.
        For mi_LastXVarID = 1 To m_Vars.Count - 1
            If Not (m_Pause) Then
                ' Not puased.
                md_VarLastX = m_Vars.Item(mi_LastXVarID).LastX
            Else
                ' Puased.
                md_VarLastX = m_Vars.Item(mi_LastXVarID).m_tmpLastX
            End If
            If md_MaxLastX < md_VarLastX Then
                md_MaxLastX = md_VarLastX
            End If
        Next mi_LastXVarID

        ' The log is taken after the maximum is found. log10 keeps the order, so this is the same
        ' maximum in display units. ShowSweepXY compares it with mi_XDisplayMax.
        If m_XDataType > Trend.enumXDataType.NORMAL Then
            ' CONVERT TO A LOG VALUE
            md_MaxLastX = MyLog10(md_MaxLastX)
        End If

        Return (md_MaxLastX)

    End Function

    ' Get the minimum and maximum buffer index and the buffer offset of
    ' last rounded point if variables are reach the most right side.
    Private Sub GetMinMaxBufIndex(ByVal nVarID As Integer)

        ' Get display latest buffer index.
        mi_LatestBufIndex = GetDispLatestBufIndex(nVarID)

        If Not m_Vars.Item(nVarID).m_IsBufferFull Then

            ' Before the buffer wraps, slots 0 to mi_LatestBufIndex are already in time order. An
            ' empty buffer still yields the single slot 0.
            mi_MinBufIndex = 0
            mi_MaxBufIndex = mi_LatestBufIndex
            mi_BufOffset = 0

        Else

            ' Once full, the loop index runs from mi_LatestBufIndex - size + 1 to mi_LatestBufIndex
            ' and the offset adds size, so each slot is visited once, oldest to newest. With size 5
            ' and mi_LatestBufIndex 2, indices -2 to 2 become slots 3, 4, 0, 1, 2 after wrapping.
            mi_MinBufIndex = mi_LatestBufIndex - m_BufferSize + 1
            mi_MaxBufIndex = mi_LatestBufIndex
            mi_BufOffset = m_BufferSize

        End If

    End Sub

    ' Get the full statistic value of all buffer data for the input variable.
    Private Sub GetFullStatistic(ByVal nVarID As Integer)

        Dim varStatItem As VarItem

        ' Initialize the temp variables for statistic.
        md_StatSum = 0

        ' Get the minimum ahd maximum buffer index.
        GetMinMaxBufIndex(nVarID)

        varStatItem = m_Vars.Item(nVarID)

        For mi_StatBufIndex = mi_MinBufIndex To mi_MaxBufIndex

            ' The buffer index of the real allocated point.
            mi_StatSlot = mi_BufOffset + mi_StatBufIndex

            ' If the index is out of the range when the scroll buffer is full,
            ' adjust the index.
            If mi_StatSlot > m_BufferSize - 1 Then
                mi_StatSlot = mi_StatSlot - m_BufferSize
            End If

            ' Set the min and the max value in default.
            If mi_StatBufIndex = mi_MinBufIndex Then
                varStatItem.m_StatMax = mi_YDataBuf(mi_StatSlot, nVarID)
                varStatItem.m_StatMin = mi_YDataBuf(mi_StatSlot, nVarID)
                varStatItem.m_StatMaxToX = mi_XDataBuf(mi_StatSlot, nVarID)
                varStatItem.m_StatMinToX = mi_XDataBuf(mi_StatSlot, nVarID)
            Else

                ' Get the maximum value.
                If mi_YDataBuf(mi_StatSlot, nVarID) > varStatItem.m_StatMax Then
                    varStatItem.m_StatMax = mi_YDataBuf(mi_StatSlot, nVarID)
                    varStatItem.m_StatMaxToX = mi_XDataBuf(mi_StatSlot, nVarID)
                End If

                ' Get the minimum value.
                If mi_YDataBuf(mi_StatSlot, nVarID) < varStatItem.m_StatMin Then
                    varStatItem.m_StatMin = mi_YDataBuf(mi_StatSlot, nVarID)
                    varStatItem.m_StatMinToX = mi_XDataBuf(mi_StatSlot, nVarID)
                End If

            End If

            ' Get the average.
            md_StatSum = md_StatSum + mi_YDataBuf(mi_StatSlot, nVarID)

        Next mi_StatBufIndex

        ' The divisor is the point count: the buffer size when full, mi_LatestBufIndex + 1
        ' otherwise. It is never zero, since the range always holds at least one slot.
        varStatItem.m_StatAvg = md_StatSum / (mi_MaxBufIndex - mi_MinBufIndex + 1)

        varStatItem = Nothing

    End Sub

    ' Get the visible points statistic value of current display range for the input variable.
    Private Sub GetVisibleStatistic(ByVal nVarID As Integer, ByVal nXDispMin As Double, ByVal nXDispMax As Double)

        Dim li_BufIndex As Integer
        Dim li_VisiblePtCnt As Integer ' The count of the visible points.
        Dim varStatItem As VarItem

        ' If no point falls in range, max, min and average stay at the zeros set below.
        varStatItem = m_Vars.Item(nVarID)

        ' Initialize the temp statistic variables.
        varStatItem.m_StatVisibleMax = 0
        varStatItem.m_StatVisibleMin = 0
        varStatItem.m_StatVisibleAvg = 0

        md_StatVisibleSum = 0
        li_VisiblePtCnt = 0

        ' Get the minimum ahd maximum buffer index.
        GetMinMaxBufIndex(nVarID)

        For li_BufIndex = mi_MinBufIndex To mi_MaxBufIndex

            ' The buffer index of the real allocated point.
            mi_VisibleStatSlot = mi_BufOffset + li_BufIndex

            ' If the index is out of the range when the scroll buffer is full,
            ' adjust the index.
            If mi_VisibleStatSlot > m_BufferSize - 1 Then
                mi_VisibleStatSlot = mi_VisibleStatSlot - m_BufferSize
            End If

            ' The the point in current display range.
            If mi_XDataBuf(mi_VisibleStatSlot, nVarID) >= nXDispMin And _
               mi_XDataBuf(mi_VisibleStatSlot, nVarID) <= nXDispMax Then

                ' Both display limits are inclusive and are compared with the stored x values.
                md_StatVisibleSum = md_StatVisibleSum + mi_YDataBuf(mi_VisibleStatSlot, nVarID)

                If li_VisiblePtCnt = 0 Then
                    varStatItem.m_StatVisibleMax = mi_YDataBuf(mi_VisibleStatSlot, nVarID)
                    varStatItem.m_StatVisibleMin = mi_YDataBuf(mi_VisibleStatSlot, nVarID)
                Else

                    ' Get the maximum value.
                    If mi_YDataBuf(mi_VisibleStatSlot, nVarID) > varStatItem.m_StatVisibleMax Then
                        varStatItem.m_StatVisibleMax = mi_YDataBuf(mi_VisibleStatSlot, nVarID)
                    End If

                    ' Get the minimum value.
                    If mi_YDataBuf(mi_VisibleStatSlot, nVarID) < varStatItem.m_StatVisibleMin Then
                        varStatItem.m_StatVisibleMin = mi_YDataBuf(mi_VisibleStatSlot, nVarID)
                    End If

                End If

                li_VisiblePtCnt = li_VisiblePtCnt + 1
            End If

        Next li_BufIndex

        ' Get the average vivible.
        If li_VisiblePtCnt > 0 Then
            varStatItem.m_StatVisibleAvg = md_StatVisibleSum / li_VisiblePtCnt
        End If

        varStatItem = Nothing

    End Sub

#End Region

#Region " Get the delta x and delta y of the mouse "

    ' Get delta x and delta y of the mouth event.
    Private Sub GetDeltaXY(ByVal nTrackID As Integer, ByVal nScaleID As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal nMode As Integer)

        ' Records the pointer's offset from a slider centre. nMode 0 sets only the x offset, 1
        ' only the y offset, and any other value sets both. The x offset is taken from the right
        ' slider in normal direction and from the left slider in reverse. In vertical orientation
        ' the roles of X and Y swap.
        Dim scaleItem As ScaleItem

        scaleItem = m_Tracks.Item(nTrackID).Scales.Item(nScaleID)

        If m_Orientation = Trend.enumOrientation.nHORZ Then

            ' Horizontal orientation.
            If Not (nMode = 1) Then

                ' Calculate the sliders delta x of the normal drection.
                If m_Direction = Trend.enumDirection.NORMAL Then

                    ' The sign flips with the direction. CInt rounds a .5 centre to the nearest
                    ' even pixel.
                    mi_TwoSldDeltaX = CInt(mi_rcRightSld.Left + mi_rcRightSld.Width / 2) - X

                Else

                    ' Calculate the sliders delta x of the reversed drection.
                    mi_TwoSldDeltaX = X - CInt(mi_rcLeftSld.Left + mi_rcLeftSld.Width / 2)

                End If

            End If

            If Not (nMode = 0) Then

                ' Calculate the delta y.
                If Not (scaleItem.Invert) Then
                    ' The y offset is taken from the first Y display slider of the scale. An
                    ' inverted scale flips the sign.
                    mi_TwoSldDeltaY = Y - CInt(scaleItem.rcYDisplaySld(0).Top + scaleItem.rcYDisplaySld(0).Height / 2)
                Else
                    mi_TwoSldDeltaY = CInt(scaleItem.rcYDisplaySld(0).Top + scaleItem.rcYDisplaySld(0).Height / 2) - Y
                End If

            End If

        Else

            ' Vertical orientation.
            If Not (nMode = 1) Then

                ' Calculate the sliders delta x of the normal drection.
                If m_Direction = Trend.enumDirection.NORMAL Then

                    mi_TwoSldDeltaX = CInt(mi_rcRightSld.Top + mi_rcRightSld.Height / 2) - Y

                Else

                    ' Calculate the sliders delta x of the reverse drection.
                    mi_TwoSldDeltaX = Y - CInt(mi_rcLeftSld.Top + mi_rcLeftSld.Height / 2)

                End If

            End If

            If Not (nMode = 0) Then

                ' Calculate the delta y.
                If Not (scaleItem.Invert) Then
                    mi_TwoSldDeltaY = CInt(scaleItem.rcYDisplaySld(0).Left + scaleItem.rcYDisplaySld(0).Width / 2) - X
                Else
                    mi_TwoSldDeltaY = X - CInt(scaleItem.rcYDisplaySld(0).Left + scaleItem.rcYDisplaySld(0).Width / 2)
                End If

            End If

        End If

    End Sub

#End Region

#Region " Show data "

    ' Clear both compressed and non compressed x, y data buffers.
    Private Sub ClearAllBuf()

        Dim varItem As VarItem

        ' Clear the x, y data buffers.
        On Error GoTo errexit:

        ' ReDim without Preserve drops all buffered points and zero-fills the arrays, indexed as
        ' slot by variable. A zero size or an empty variable list leaves them Nothing, which
        ' ShowXYData checks before the statistics.
        If m_BufferSize > 0 And m_Vars.Count > 0 Then
            ReDim mi_YDataBuf(m_BufferSize - 1, m_Vars.Count - 1)
            ReDim mi_XDataBuf(m_BufferSize - 1, m_Vars.Count - 1)
            ReDim mi_CandleXDateBuf(m_BufferSize - 1, m_Vars.Count - 1)     ' Candlestick
            ReDim mi_CandleOpenBuf(m_BufferSize - 1, m_Vars.Count - 1)
            ReDim mi_CandleCloseBuf(m_BufferSize - 1, m_Vars.Count - 1)
            ReDim mi_CandleMaxBuf(m_BufferSize - 1, m_Vars.Count - 1)
            ReDim mi_CandleMinBuf(m_BufferSize - 1, m_Vars.Count - 1)
        Else
            mi_YDataBuf = Nothing
            mi_XDataBuf = Nothing
            mi_CandleXDateBuf = Nothing
            mi_CandleOpenBuf = Nothing
            mi_CandleCloseBuf = Nothing
            mi_CandleMaxBuf = Nothing
            mi_CandleMinBuf = Nothing
        End If

        ' Initialize the variable state of the non compressed data buffer.
        For Each varItem In m_Vars

            varItem.m_StatAvg = 0
            varItem.m_StatMax = 0
            varItem.m_StatMin = 0
            varItem.m_StatMaxToX = 0
            varItem.m_StatMinToX = 0
            varItem.m_StatVisibleAvg = 0
            varItem.m_StatVisibleMax = 0
            varItem.m_StatVisibleMin = 0
            varItem.m_IsBufferFull = False
            varItem.m_BufIndex = 0

        Next varItem

' Any error above lands here and skips the remaining state resets.
errexit:

    End Sub

    ' Show the x, y data point of variaables in the mode of scroll or sweep.
    Private Sub ShowXYData(ByVal g As Graphics)

        ' Nothing is drawn in design mode or when there are no variables.
        If m_Vars.Count > 0 And Not (Me.DesignMode) Then

            If m_DisplayMode = Trend.enumDisplayMode.SCROLL Then
                ShowScrollXY(g)     ' Show the x, y data point of variaables in the mode of scroll.
            Else
                ShowSweepXY(g)      ' Show the x, y data point of variaables in the mode of sweep.
            End If

            If m_StatEnabled Then

                If Not (mi_YDataBuf Is Nothing) Then

                    ' Visible statistics are recomputed on every paint, after drawing, over
                    ' m_XDisplayMin to m_XDisplayMax, brought up to date from the shown window first
                    ' and converted back after, so that a paint leaves the X fields as it found them.
                    X_Convert(False)
                    For mi_StatVarID = 0 To m_Vars.Count - 1
                        GetVisibleStatistic(mi_StatVarID, m_XDisplayMin, m_XDisplayMax)
                    Next mi_StatVarID
                    X_Convert(True)

                End If

            End If

        End If

    End Sub

    ' Show the x, y data point of variaables in the mode of scroll.
    Private Sub ShowScrollXY(ByVal g As Graphics)

        Dim li_VarID As Integer

        For li_VarID = 0 To m_Vars.Count - 1

            If m_Orientation = Trend.enumOrientation.nHORZ Then
                HShowXYDataSingle(g, li_VarID, mi_XDisplayMin, mi_XDisplayMax, mi_XDisplayMin, mi_XDisplayMax)
            Else
                VShowXYDataSingle(g, li_VarID, mi_XDisplayMin, mi_XDisplayMax, mi_XDisplayMin, mi_XDisplayMax)
            End If

        Next li_VarID

    End Sub

    ' Show the x, y data point of variaables in the mode of sweep.
    Private Sub ShowSweepXY(ByVal g As Graphics)

        ' Draws the current page in front of the sweep line, then draws the previous page behind
        ' it once the latest x reaches the display max. The span, sweep value and line position
        ' stored here are read later by GetCursorX.
        Dim br As SolidBrush

        '---------------- Calculate the pixel coordinate of the sweep line-------------
        ' Calculate the span value.
        mi_SpanValue = (mi_XDisplayMax - mi_InitXMin) / (mi_XDisplayMax - mi_XDisplayMin)

        ' Get the integer of mi_SpanValue.
        If Fix(mi_SpanValue) < mi_SpanValue Then
            mi_SpanValue = mi_InitXMin + Fix(mi_SpanValue) * (mi_XDisplayMax - mi_XDisplayMin)
        Else
            mi_SpanValue = mi_InitXMin + (Fix(mi_SpanValue) - 1) * (mi_XDisplayMax - mi_XDisplayMin)
        End If
        '-------------------------------------------------------------------------------


        '************** First Shot: Draw All Value Before The Sweep Line *************
        ' Set the min x value of the value before the sweep line.
        md_SweepXDispMin = mi_SpanValue

        ' Set the max x value of the value before the sweep line.
        md_SweepXDispMax = md_SweepXDispMin + (mi_XDisplayMax - mi_XDisplayMin)

        ' Get the latest sweep x value.
        md_SweepStartValue = md_SweepXDispMin

        ' Get the max value of the latest x of all variables.
        md_SweepStopValue = GetMaxLastX()

        ' Compare the latest x to the right side of x display max.
        If md_SweepStopValue >= mi_XDisplayMax Then md_SweepStopValue = mi_XDisplayMax

        For mi_SweepLoopID = 0 To m_Vars.Count - 1

            If m_Orientation = Trend.enumOrientation.nHORZ Then
                HShowXYDataSingle(g, mi_SweepLoopID, md_SweepXDispMin, md_SweepXDispMax, md_SweepStartValue, md_SweepStopValue)
            Else
                VShowXYDataSingle(g, mi_SweepLoopID, md_SweepXDispMin, md_SweepXDispMax, md_SweepStartValue, md_SweepStopValue)
            End If

        Next mi_SweepLoopID
        '*************************************************************************

        If md_SweepStopValue = mi_XDisplayMax Then
            '************ Second Shot: Draw All Value After The Sweep Line ***********
            ' Set the max x value of the value after the sweep line.
            md_SweepXDispMax = mi_SpanValue

            ' Set the min x value of the value after the sweep line.
            md_SweepXDispMin = md_SweepXDispMax - (mi_XDisplayMax - mi_XDisplayMin)

            ' Get the latest sweep x value.
            md_SweepStartValue = mi_XDisplayMax - (mi_XDisplayMax - mi_XDisplayMin)

            ' Initialize the latest x equals to the max x.
            md_SweepStopValue = md_SweepXDispMax

            For mi_SweepLoopID = 0 To m_Vars.Count - 1

                If m_Orientation = Trend.enumOrientation.nHORZ Then
                    HShowXYDataSingle(g, mi_SweepLoopID, md_SweepXDispMin, md_SweepXDispMax, md_SweepStartValue, md_SweepStopValue)
                Else
                    VShowXYDataSingle(g, mi_SweepLoopID, md_SweepXDispMin, md_SweepXDispMax, md_SweepStartValue, md_SweepStopValue)
                End If

            Next mi_SweepLoopID
            '*************************************************************************
        End If

        ' Set the min x value of the value before the sweep line.
        md_SweepXDispMin = mi_SpanValue

        ' Set the max x value of the value before the sweep line.
        md_SweepXDispMax = md_SweepXDispMin + (mi_XDisplayMax - mi_XDisplayMin)

        ' Get the max value of the latest x of all variables.
        mi_SweepValue = GetMaxLastX()

        ' Compare the latest x to the right side of x display max.
        If mi_SweepValue >= mi_XDisplayMax Then mi_SweepValue = mi_XDisplayMax

        ' Get the div rectangle.
        mrc_SweepTrack = m_Tracks.Item(0).Rect

        ' Get the track client rectangle.
        mrc_SweepClient = m_Tracks.Item(0).ClientRect


        ' Change the pixel cordinate of the x to the traditional x coordinate to draw the sweep line.
        If m_Orientation = Trend.enumOrientation.nHORZ Then

            ' Calculate the value of the sweep line x coordinate.
            If m_Direction = Trend.enumDirection.NORMAL Then
                ' The track rectangle maps the page span to span + range onto its width, centred
                ' by half the line width. With Left 10, Width 200, span 200, range 100, sweep 250
                ' and line width 2: 10 + 200 * 0.5 - 1 = 109.
                mrc_SweepLine.X = CInt(mrc_SweepTrack.Left + mrc_SweepTrack.Width * (mi_SweepValue - md_SweepXDispMin) / (md_SweepXDispMax - md_SweepXDispMin) - m_SweepLineWidth / 2)
            Else
                mrc_SweepLine.X = CInt(mrc_SweepTrack.Right - mrc_SweepTrack.Width * (mi_SweepValue - md_SweepXDispMin) / (md_SweepXDispMax - md_SweepXDispMin) - m_SweepLineWidth / 2)
            End If

            ' the sweep line x is on the left side of the track left side.
            If mrc_SweepLine.Left < mrc_SweepClient.Left Then
                mrc_SweepLine.X = mrc_SweepClient.Left
            End If

            ' the sweep line x is on the right side of the track right side.
            If mrc_SweepLine.Left > mrc_SweepClient.Right - m_SweepLineWidth Then
                mrc_SweepLine.X = mrc_SweepClient.Right - m_SweepLineWidth
            End If

            mrc_SweepLine.Width = m_SweepLineWidth

            ' Set the pixel coordinate of the sweep line.
            mi_SweepLinePos = mrc_SweepLine.Left
        Else

            ' Calculate the value of the sweep line y coordinate.
            If m_Direction = Trend.enumDirection.NORMAL Then
                mrc_SweepLine.Y = CInt(mrc_SweepTrack.Top + mrc_SweepTrack.Height * (mi_SweepValue - md_SweepXDispMin) / (md_SweepXDispMax - md_SweepXDispMin) - m_SweepLineWidth / 2)
            Else
                mrc_SweepLine.Y = CInt(mrc_SweepTrack.Bottom - mrc_SweepTrack.Height * (mi_SweepValue - md_SweepXDispMin) / (md_SweepXDispMax - md_SweepXDispMin) - m_SweepLineWidth / 2)
            End If

            ' the sweep line y is on the top side of the track top.
            If mrc_SweepLine.Top < mrc_SweepClient.Top Then
                mrc_SweepLine.Y = mrc_SweepClient.Top
            End If

            ' the sweep line y is on the bottom side of the track bottom.
            If mrc_SweepLine.Top > mrc_SweepClient.Bottom - m_SweepLineWidth Then
                mrc_SweepLine.Y = mrc_SweepClient.Bottom - m_SweepLineWidth
            End If

            mrc_SweepLine.Height = m_SweepLineWidth

            ' Set the pixel coordinate of the sweep line.
            mi_SweepLinePos = mrc_SweepLine.Top

        End If

        br = New SolidBrush(m_SweepLineColor)

        ' Draw all the sweep lines.
        For mi_SweepLoopID = 0 To m_Tracks.Count - 1

            ' Get the track client rectangle.
            mrc_SweepClient = m_Tracks.Item(mi_SweepLoopID).ClientRect
            If m_Orientation = Trend.enumOrientation.nHORZ Then
                mrc_SweepLine.Y = mrc_SweepClient.Top
                mrc_SweepLine.Height = mrc_SweepClient.Height
            Else
                mrc_SweepLine.X = mrc_SweepClient.Left
                mrc_SweepLine.Width = mrc_SweepClient.Width
            End If

            ' Draw all the sweep line
            g.FillRectangle(br, mrc_SweepLine)

        Next mi_SweepLoopID

        If Not br Is Nothing Then
            br.Dispose()
            br = Nothing
        End If

    End Sub
#End Region

End Class
