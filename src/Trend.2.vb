' Extends the trend chart control with its public data interface: sizing the sample buffers,
' appending X/Y and candle samples, reading and overwriting stored points by position, clearing
' data, reading values under the data cursor, and appearance properties. All samples live in
' parallel two-dimensional arrays indexed (slot, variable), and cstAllocateBuffer gives them one
' shared shape. Callers address points by 1-based, oldest-first position. Once a variable's ring
' buffer has wrapped, that position is mapped to a physical slot counted from the newest slot.
' Most data-changing calls then recompute statistics when enabled, update the X display unless
' paused, and repaint through cstRedrawDynamic when AutoRedraw is set.
Partial Public Class Trend
    Inherits System.Windows.Forms.UserControl

    Private mi_XMinVarID As Integer

    ''' <summary>
    ''' Shapes every sample array as m_BufferSize rows by one column per variable, and must run
    ''' again after either count changes. The first allocation starts from zeroed arrays. Later
    ''' calls use ReDim Preserve, which VB allows to change only the last dimension. With buffers
    ''' already allocated, only a change in variable count keeps the data, and a different
    ''' m_BufferSize goes to errexit.
    ''' </summary>
    Public Sub cstAllocateBuffer()
        On Error GoTo errexit

        ' A zero buffer size or an empty variable list releases every array. The data methods
        ' below test for Nothing, so they then return early.
        If m_BufferSize > 0 And m_Vars.Count > 0 Then
            If mi_YDataBuf Is Nothing Then
                ReDim mi_YDataBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_XDataBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_CandleXDateBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_CandleOpenBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_CandleCloseBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_CandleMaxBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_CandleMinBuf(m_BufferSize - 1, m_Vars.Count - 1)
            Else
                ReDim Preserve mi_YDataBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim Preserve mi_XDataBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim Preserve mi_CandleXDateBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim Preserve mi_CandleOpenBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim Preserve mi_CandleCloseBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim Preserve mi_CandleMaxBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim Preserve mi_CandleMinBuf(m_BufferSize - 1, m_Vars.Count - 1)
            End If
        Else
            ' Releasing all seven arrays together keeps them consistent, because later code checks
            ' only one or several of them for Nothing.
            mi_YDataBuf = Nothing
            mi_XDataBuf = Nothing
            mi_CandleXDateBuf = Nothing
            mi_CandleOpenBuf = Nothing
            mi_CandleCloseBuf = Nothing
            mi_CandleMaxBuf = Nothing
            mi_CandleMinBuf = Nothing
        End If

        Exit Sub

errexit:
        ' Any allocation failure is reported to the user with a message box instead of being
        ' raised to the caller.
        MsgBox("cstAllocateBuffer Function: Allocate Memory Error", MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole graph, unlike cstRedrawDynamic, which reuses the cached static layer.
    ''' </summary>
    Public Sub cstRedraw()
        DrawGraph()
    End Sub

    ''' <summary>
    ''' Builds each frame off-screen in m_Image: first the cached static layer, then the dynamic
    ''' tracks, then the glass effect, then the data cursor image. Only after that is the frame
    ''' copied to the control, so a half-drawn frame is never shown. Until both images exist, the
    ''' method does nothing.
    ''' </summary>
    Public Sub cstRedrawDynamic()
        Dim g As System.Drawing.Graphics

        If m_Image Is Nothing Then Exit Sub
        If mi_StaticImage Is Nothing Then Exit Sub

        g = System.Drawing.Graphics.FromImage(m_Image)
        SetGraphicSmooth(g, True)
        ' Copying the static layer over the whole image first erases the previous dynamic drawing,
        ' so tracks are not drawn on top of old ones.
        g.DrawImage(mi_StaticImage, 0, 0)

        If m_Tracks.Count > 0 Then
            DrawDynamic(g)
        End If

        If m_Effect > 0 Then
            DrawBackGlassEffect(g)
        End If

        ' The off-screen Graphics is released before MakeDataCursorImage runs, and the finished
        ' image is copied to the screen last.
        g.Dispose()
        g = Nothing

        If m_DataCursorMode > TREND_CURSOR.TREND_NONE Then
            MakeDataCursorImage()
        End If

        ' CreateGraphics paints straight onto the control outside a Paint event, so the picture
        ' stays only until the next normal paint.
        g = Me.CreateGraphics()
        g.DrawImage(m_Image, 0, 0)
        g.Dispose()
        g = Nothing
    End Sub

    ''' <summary>
    ''' An out-of-range ID falls back to variable 0 instead of being rejected. With no variables,
    ''' every ID becomes 0.
    ''' </summary>
    Public Sub SetMouseValueOfVarID(ByVal nVarID As Integer)
        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then
            nVarID = 0
        End If

        m_MouseValueOfVarID = nVarID
    End Sub

    ''' <summary>
    ''' Returns a variable's Y value at the data cursor's X. On log axes, both X and Y go through
    ''' MyLog10, interpolation happens in that log space, and the result is turned back with 10^.
    ''' The result is 0 when the cursor is off, the ID is out of range, no buffers exist, or an
    ''' error occurs.
    ''' </summary>
    Public Function cstCursorValue(ByVal nVarID As Integer) As Double
        Dim nLowYValue As Double
        Dim nLowXValue As Double
        Dim nHighIndex As Integer
        Dim nHighXValue As Double
        Dim nHighYValue As Double
        Dim nLowIndex As Integer
        Dim nCursorYValue As Double
        On Error GoTo errexit

        If m_DataCursorMode = TREND_CURSOR.TREND_NONE Then Exit Function

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then
            Exit Function
        End If

        If mi_YDataBuf Is Nothing Then Exit Function

        ' The lookup takes the cursor X in display units. The slot it returns serves as the low
        ' end of the interval used below.
        nLowIndex = GetIndexByCursorX(If(m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR, m_DataCursorX, MyLog10(m_DataCursorX)), nVarID)

        If m_Tracks.Item(m_Vars.Item(nVarID).TrackID).Scales.Item(m_Vars.Item(nVarID).ScaleID).DataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
            nLowYValue = mi_YDataBuf(nLowIndex, nVarID)
        Else
            nLowYValue = MyLog10(mi_YDataBuf(nLowIndex, nVarID))
        End If

        If m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
            nLowXValue = mi_XDataBuf(nLowIndex, nVarID)
            ' mi_DataCursorX holds the cursor X in the same units as nLowXValue, so the
            ' comparisons below match. It is a shared field that cstCursorCanldeValue also writes.
            mi_DataCursorX = m_DataCursorX
        Else
            nLowXValue = MyLog10(mi_XDataBuf(nLowIndex, nVarID))
            mi_DataCursorX = MyLog10(m_DataCursorX)
        End If

        ' Only multiline cursor mode interpolates. Every other mode returns the stored value of
        ' the found slot.
        If m_DataCursorMode = TREND_CURSOR.TREND_MULTILINE Then
            ' At the first slot with the cursor to its left, at the latest slot with the cursor to
            ' its right, or exactly on a sample, no neighbour is needed, so the found value is
            ' used as it is.
            If nLowIndex = 0 And mi_DataCursorX < nLowXValue Then
                nCursorYValue = nLowYValue
            ElseIf nLowIndex = LatestBufIndex(nVarID) And mi_DataCursorX > nLowXValue Then
                nCursorYValue = nLowYValue
            ElseIf mi_DataCursorX = nLowXValue Then
                nCursorYValue = nLowYValue
            Else
                ' The neighbour is taken on the cursor's side: the next slot when the cursor is
                ' right of the sample, the previous slot otherwise.
                If mi_DataCursorX > nLowXValue Then
                    nHighIndex = nLowIndex + 1
                Else
                    nHighIndex = nLowIndex - 1
                End If

                If m_Tracks.Item(m_Vars.Item(nVarID).TrackID).Scales.Item(m_Vars.Item(nVarID).ScaleID).DataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                    nHighYValue = mi_YDataBuf(nHighIndex, nVarID)
                Else
                    nHighYValue = MyLog10(mi_YDataBuf(nHighIndex, nVarID))
                End If

                If m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                    nHighXValue = mi_XDataBuf(nHighIndex, nVarID)
                Else
                    nHighXValue = MyLog10(mi_XDataBuf(nHighIndex, nVarID))
                End If

                ' GraphType 0 interpolates linearly, 1 and 2 hold a step value, and 3 uses the
                ' found sample. Any other GraphType leaves the value at 0, which becomes 1 on a
                ' log scale.
                Select Case m_Vars.Item(nVarID).GraphType
                    Case 0
                        If nHighXValue = nLowXValue Then
                            nCursorYValue = nLowYValue
                        Else
                            ' The equal-X guard above avoids dividing by zero. Example: low (10,
                            ' 2), high (20, 6), cursor 15 gives 2 + 5 * 4 / 10 = 4.
                            nCursorYValue = nLowYValue + (mi_DataCursorX - nLowXValue) * (nHighYValue - nLowYValue) / (nHighXValue - nLowXValue)
                        End If
                    Case 1, 2
                        ' In both branches the lower-indexed slot of the pair supplies the value.
                        ' Cursor right of the low sample uses the low slot; cursor left of it uses
                        ' the slot before it.
                        If mi_DataCursorX > nLowXValue Then
                            nCursorYValue = nLowYValue
                        Else
                            nCursorYValue = nHighYValue
                        End If
                    Case 3
                        nCursorYValue = nLowYValue
                End Select
            End If
        Else
            nCursorYValue = nLowYValue
        End If

        ' The log-space result is converted back to data units. Example: an interpolated 2 on a
        ' log scale gives 100.
        If m_Tracks.Item(m_Vars.Item(nVarID).TrackID).Scales.Item(m_Vars.Item(nVarID).ScaleID).DataType > TREND_DATATYPE.TREND_DATA_LINEAR Then
            nCursorYValue = 10 ^ nCursorYValue
        End If

        Return nCursorYValue

errexit:

        ' Errors, such as a neighbour slot outside the array, give 0.
        Return 0
    End Function

    ''' <summary>
    ''' Copies the candle fields of the slot found under the data cursor, without interpolation, and
    ''' returns 1. On an early exit it returns 0 and leaves the outputs unchanged. On an error
    ''' partway through, fields copied before the error keep their new values.
    ''' </summary>
    Public Function cstCursorCanldeValue(ByVal nVarID As Integer, ByRef nXDate As System.DateTime, ByRef nOpen As Double, ByRef nClose As Double, ByRef nMax As Double, ByRef nMin As Double) As Integer
        Dim nIndex As Integer

        On Error GoTo errexit

        If m_DataCursorMode = TREND_CURSOR.TREND_NONE Then Exit Function

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then
            Exit Function
        End If

        If mi_CandleCloseBuf Is Nothing Then Exit Function

        If m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
            mi_DataCursorX = m_DataCursorX
        Else
            mi_DataCursorX = MyLog10(m_DataCursorX)
        End If

        ' The lookup takes the cursor X in display units, log form included.
        nIndex = GetIndexByCursorX(mi_DataCursorX, nVarID)
        nXDate = mi_CandleXDateBuf(nIndex, nVarID)
        nOpen = mi_CandleOpenBuf(nIndex, nVarID)
        nClose = mi_CandleCloseBuf(nIndex, nVarID)
        nMax = mi_CandleMaxBuf(nIndex, nVarID)
        nMin = mi_CandleMinBuf(nIndex, nVarID)

        cstCursorCanldeValue = 1
        Exit Function

errexit:
    End Function

    ''' <summary>
    ''' Appends a candle whose X comes from advancing the variable's LastX by DeltaX, so successive
    ''' calls are evenly spaced. Statistics are not recomputed here.
    ''' </summary>
    Public Function cstAddYCandleData(ByVal nVarID As Integer, ByVal nXDate As System.DateTime, ByVal nOpen As Double, ByVal nClose As Double, ByVal nMax As Double, ByVal nMin As Double) As Integer
        On Error GoTo errexit

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then Exit Function
        If mi_CandleXDateBuf Is Nothing Then Exit Function
        If mi_CandleOpenBuf Is Nothing Then Exit Function
        If mi_CandleCloseBuf Is Nothing Then Exit Function
        If mi_CandleMaxBuf Is Nothing Then Exit Function
        If mi_CandleMinBuf Is Nothing Then Exit Function

        ' Example: LastX 5 with DeltaX 1 stores the candle at X 6 and leaves LastX at 6.
        m_Vars.Item(nVarID).LastX = m_Vars.Item(nVarID).LastX + m_Vars.Item(nVarID).DeltaX

        SaveCandleDataToBuf(nVarID, m_Vars.Item(nVarID).LastX, nXDate, nOpen, nClose, nMax, nMin)

        If Not m_Pause Then
            SetUpdateXDisplay()
        End If

        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If

        cstAddYCandleData = 1
        Exit Function

errexit:
    End Function

    ''' <summary>
    ''' Appends a candle at an X chosen by the caller. LastX is not changed, so a later
    ''' cstAddYCandleData continues from the old LastX.
    ''' </summary>
    Public Function cstAddXYCandleData(ByVal nVarID As Integer, ByVal nXData As Double, ByVal nXDate As System.DateTime, ByVal nOpen As Double, ByVal nClose As Double, ByVal nMax As Double, ByVal nMin As Double) As Integer
        On Error GoTo errexit

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then Exit Function
        If mi_CandleXDateBuf Is Nothing Then Exit Function
        If mi_CandleOpenBuf Is Nothing Then Exit Function
        If mi_CandleCloseBuf Is Nothing Then Exit Function
        If mi_CandleMaxBuf Is Nothing Then Exit Function
        If mi_CandleMinBuf Is Nothing Then Exit Function

        SaveCandleDataToBuf(nVarID, nXData, nXDate, nOpen, nClose, nMax, nMin)

        If Not m_Pause Then
            SetUpdateXDisplay()
        End If

        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If

        cstAddXYCandleData = 1
        Exit Function

errexit:
    End Function

    ''' <summary>
    ''' Averages close values over up to nNum positions ending at the 1-based position nBufIndex,
    ''' which must lie in 1..m_BufferSize. The result is 0 on rejected input or error.
    ''' </summary>
    Public Function cstGetCandleAvgValue(ByVal nVarID As Integer, ByVal nBufIndex As Integer, ByVal nNum As Integer) As Double
        Dim nSum As Double
        Dim i As Integer
        Dim nDataNum As Integer
        Dim nRealBufIndex As Integer
        On Error GoTo errexit

        If mi_CandleCloseBuf Is Nothing Then cstGetCandleAvgValue = 0 : Exit Function

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then
            cstGetCandleAvgValue = 0
            Exit Function
        End If

        If nBufIndex < 1 Or nBufIndex > m_BufferSize Then
            cstGetCandleAvgValue = 0
            Exit Function
        End If

        nBufIndex = nBufIndex - 1

        If m_Vars.Item(nVarID).m_IsBufferFull = False Then
            nRealBufIndex = nBufIndex
        Else
            ' The two m_BufferSize terms cancel, leaving newest slot + 1 + position, wrapped once.
            ' Example: size 100 and newest slot 40 give position 1 → slot 41, position 60 → 100 →
            ' slot 0, position 100 → 140 → slot 40.
            nRealBufIndex = GetDispLatestBufIndex(nVarID) - m_BufferSize + 1 + nBufIndex + m_BufferSize
            If nRealBufIndex > m_BufferSize - 1 Then nRealBufIndex = nRealBufIndex - m_BufferSize
        End If

        ' Walks backwards through the positions, across the wrap of the slots, and stops at the
        ' first position. Example: position 3 with nNum 5 averages positions 3, 2 and 1 and
        ' divides by 3.
        For i = 0 To nNum - 1
            If nBufIndex - i >= 0 Then
                ' Adding m_BufferSize before Mod keeps the slot non-negative, because VB's Mod
                ' keeps the sign of the dividend. Example: real slot 1 and i = 3 give (-2 + 100)
                ' Mod 100 = 98.
                nSum = nSum + mi_CandleCloseBuf((nRealBufIndex - i + m_BufferSize) Mod m_BufferSize, nVarID)
                nDataNum = nDataNum + 1
            End If
        Next
        ' With nNum of 0 or less, nothing is summed, and 0 / 0 on Doubles gives NaN rather than an
        ' error.
        cstGetCandleAvgValue = nSum / nDataNum
        Exit Function

errexit:
    End Function

    ''' <summary>
    ''' Overwrites the candle fields and X of an existing point, in place at a 1-based, oldest-first
    ''' position no greater than the count held. Y values, statistics and the display are not
    ''' touched. The X written is the same X that the X/Y data uses.
    ''' </summary>
    Public Function cstSetCandleXYValueInBuf(ByVal nVarID As Integer, ByVal nXDate As System.DateTime, ByVal nBufIndex As Integer, ByVal X As Double, ByVal nOpen As Double, ByVal nClose As Double, ByVal nMax As Double, ByVal nMin As Double) As Integer
        Dim nRealBufIndex As Integer

        On Error GoTo errexit

        If mi_YDataBuf Is Nothing Then Exit Function

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then
            Exit Function
        End If

        If nBufIndex < 1 Or nBufIndex > m_Vars.Item(nVarID).CurrentBufIndex Then
            Exit Function
        End If

        nBufIndex = nBufIndex - 1

        If m_Vars.Item(nVarID).m_IsBufferFull = False Then
            nRealBufIndex = nBufIndex
        Else
            nRealBufIndex = GetDispLatestBufIndex(nVarID) - m_BufferSize + 1 + nBufIndex + m_BufferSize
            If nRealBufIndex > m_BufferSize - 1 Then nRealBufIndex = nRealBufIndex - m_BufferSize
        End If

        mi_CandleXDateBuf(nRealBufIndex, nVarID) = nXDate
        mi_CandleOpenBuf(nRealBufIndex, nVarID) = nOpen
        mi_CandleCloseBuf(nRealBufIndex, nVarID) = nClose
        mi_CandleMaxBuf(nRealBufIndex, nVarID) = nMax
        mi_CandleMinBuf(nRealBufIndex, nVarID) = nMin
        mi_XDataBuf(nRealBufIndex, nVarID) = X

        cstSetCandleXYValueInBuf = 1
        Exit Function

errexit:

    End Function

    ''' <summary>
    ''' Reads back the point written by cstSetCandleXYValueInBuf, using the same position-to-slot
    ''' mapping. It returns 1 on success and 0 on rejection or error.
    ''' </summary>
    Public Function cstGetCandleXYValueFromBuf(ByVal nVarID As Integer, ByVal nBufIndex As Integer, ByRef X As Double, ByRef nXDate As System.DateTime, ByRef nOPen As Double, ByRef nClose As Double, ByRef nMax As Double, ByRef nMin As Double) As Integer
        Dim nRealBufIndex As Integer

        On Error GoTo errexit

        If mi_CandleCloseBuf Is Nothing Then Exit Function

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then
            Exit Function
        End If

        If nBufIndex < 1 Or nBufIndex > m_Vars.Item(nVarID).CurrentBufIndex Then
            Exit Function
        End If

        nBufIndex = nBufIndex - 1

        If m_Vars.Item(nVarID).m_IsBufferFull = False Then
            nRealBufIndex = nBufIndex
        Else
            nRealBufIndex = GetDispLatestBufIndex(nVarID) - m_BufferSize + 1 + nBufIndex + m_BufferSize
            If nRealBufIndex > m_BufferSize - 1 Then nRealBufIndex = nRealBufIndex - m_BufferSize
        End If

        nXDate = mi_CandleXDateBuf(nRealBufIndex, nVarID)
        nOPen = mi_CandleOpenBuf(nRealBufIndex, nVarID)
        nClose = mi_CandleCloseBuf(nRealBufIndex, nVarID)
        nMax = mi_CandleMaxBuf(nRealBufIndex, nVarID)
        nMin = mi_CandleMinBuf(nRealBufIndex, nVarID)
        X = mi_XDataBuf(nRealBufIndex, nVarID)

        cstGetCandleXYValueFromBuf = 1
        Exit Function

errexit:

    End Function

    ''' <summary>
    ''' Appends one Y value at the next evenly spaced X, found as LastX + DeltaX.
    ''' </summary>
    Public Function cstAddY(ByVal nVarID As Integer, ByVal nYValue As Double) As Integer
        On Error GoTo errexit

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then Exit Function
        If mi_YDataBuf Is Nothing Then Exit Function

        m_Vars.Item(nVarID).LastX = m_Vars.Item(nVarID).LastX + m_Vars.Item(nVarID).DeltaX

        ' The order is save, statistics, X display, then repaint, so the repaint sees the updated
        ' data and ranges.
        SaveDataToBuf(nVarID, m_Vars.Item(nVarID).LastX, nYValue)

        If m_StatEnabled Then
            GetFullStatistic(nVarID)
        End If

        If Not m_Pause Then
            SetUpdateXDisplay()
        End If

        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If

        cstAddY = 1
        Exit Function
errexit:
    End Function

    ''' <summary>
    ''' Gives each element of the array the next evenly spaced X, whatever the array's lower bound.
    ''' Statistics, display and repaint run once after the whole batch. An empty array stores
    ''' nothing but still returns 1.
    ''' </summary>
    Public Function cstAddYArray(ByVal nVarID As Integer, ByRef nYArray() As Double) As Integer
        Dim nLBound As Integer
        Dim nUBound As Integer
        Dim i As Integer
        On Error GoTo errexit

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then Exit Function
        If mi_YDataBuf Is Nothing Then Exit Function

        nLBound = LBound(nYArray, 1)
        nUBound = UBound(nYArray, 1)

        For i = nLBound To nUBound
            m_Vars.Item(nVarID).LastX = m_Vars.Item(nVarID).LastX + m_Vars.Item(nVarID).DeltaX
            SaveDataToBuf(nVarID, m_Vars.Item(nVarID).LastX, nYArray(i))
        Next

        If m_StatEnabled Then
            GetFullStatistic(nVarID)
        End If

        If Not m_Pause Then
            SetUpdateXDisplay()
        End If

        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If

        cstAddYArray = 1
        Exit Function
errexit:
    End Function

    ''' <summary>
    ''' Appends one point at an X chosen by the caller. LastX is not changed.
    ''' </summary>
    Public Function cstAddXY(ByVal nVarID As Integer, ByVal nXData As Double, ByVal nYData As Double) As Integer
        On Error GoTo errexit

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then Exit Function
        If mi_YDataBuf Is Nothing Then Exit Function

        SaveDataToBuf(nVarID, nXData, nYData)

        If m_StatEnabled Then
            GetFullStatistic(nVarID)
        End If

        If Not m_Pause Then
            SetUpdateXDisplay()
        End If

        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If

        cstAddXY = 1
        Exit Function
errexit:
    End Function

    ''' <summary>
    ''' Row 0 holds X and row 1 holds Y, with one column per point, which is why the bounds come
    ''' from dimension 2. Each column is saved in order, and the follow-up work runs once at the
    ''' end.
    ''' </summary>
    Public Function cstAddXYArray(ByVal nVarID As Integer, ByRef nXYArray(,) As Double) As Integer
        Dim nLBound As Integer
        Dim nUBound As Integer
        Dim i As Integer
        On Error GoTo errexit

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then Exit Function
        If mi_YDataBuf Is Nothing Then Exit Function

        nLBound = LBound(nXYArray, 2)
        nUBound = UBound(nXYArray, 2)

        For i = nLBound To nUBound
            SaveDataToBuf(nVarID, nXYArray(0, i), nXYArray(1, i))
        Next

        If m_StatEnabled Then
            GetFullStatistic(nVarID)
        End If

        If Not m_Pause Then
            SetUpdateXDisplay()
        End If

        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If

        cstAddXYArray = 1
        Exit Function
errexit:
    End Function

    ''' <summary>
    ''' Clears the data of every variable through ClearAllBuf and repaints when AutoRedraw is on.
    ''' </summary>
    Public Sub cstClearAll()
        ClearAllBuf()
        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the ID is out of range or no buffers are allocated.
    ''' </summary>
    Public Sub cstClearVariable(ByVal nVarID As Integer)
        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then
            Exit Sub
        End If

        If mi_YDataBuf Is Nothing Then Exit Sub

        MyClearVar(nVarID)

        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If
    End Sub

    ''' <summary>
    ''' Clears every variable whose TrackID matches, then repaints once.
    ''' </summary>
    Public Sub cstClearTrack(ByVal nTrackID As Integer)
        Dim i As Integer
        If nTrackID < 0 Or nTrackID > m_Tracks.Count - 1 Then
            Exit Sub
        End If

        If mi_YDataBuf Is Nothing Then Exit Sub

        For i = 0 To m_Vars.Count - 1
            If m_Vars.Item(i).TrackID = nTrackID Then
                MyClearVar(i)
            End If
        Next

        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If
    End Sub
    ''' <summary>
    ''' Zeroes every slot of the variable's X, Y and candle price arrays and its statistics. It also
    ''' resets the write position and the wrap flag, so the variable counts as holding no points.
    ''' </summary>
    Private Sub MyClearVar(ByVal nVarID As Integer)
        Dim i As Integer
        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then
            Exit Sub
        End If
        For i = 0 To m_BufferSize - 1
            mi_YDataBuf(i, nVarID) = 0
            mi_XDataBuf(i, nVarID) = 0
            mi_CandleOpenBuf(i, nVarID) = 0
            mi_CandleCloseBuf(i, nVarID) = 0
            mi_CandleMaxBuf(i, nVarID) = 0
            mi_CandleMinBuf(i, nVarID) = 0
        Next

        m_Vars.Item(nVarID).m_StatAvg = 0
        m_Vars.Item(nVarID).m_StatMax = 0
        m_Vars.Item(nVarID).m_StatMin = 0
        m_Vars.Item(nVarID).m_StatMaxToX = 0
        m_Vars.Item(nVarID).m_StatMinToX = 0
        m_Vars.Item(nVarID).m_StatVisibleAvg = 0
        m_Vars.Item(nVarID).m_StatVisibleMax = 0
        m_Vars.Item(nVarID).m_StatVisibleMin = 0

        ' With the full flag cleared, the position-based accessors treat slots as oldest-first
        ' from 0 again.
        m_Vars.Item(nVarID).m_IsBufferFull = False
        m_Vars.Item(nVarID).m_BufIndex = 0

    End Sub

    ''' <summary>
    ''' Removes, for every variable, the points whose X is greater than X. It copies the buffers,
    ''' clears everything and re-adds the kept points. X must lie within m_XMin..m_XMax, or nothing
    ''' happens.
    ''' </summary>
    Public Sub cstClearAfter(ByVal X As Double)
        Dim i As Integer
        Dim j As Integer
        Dim nDataNum() As Integer, nStart() As Integer, k As Integer
        Dim nXBuf(,) As Double
        Dim nYBuf(,) As Double

        On Error GoTo errexit

        If X < m_XMin Or X > m_XMax Then Exit Sub
        If mi_YDataBuf Is Nothing Then Exit Sub

        nXBuf = mi_XDataBuf
        nYBuf = mi_YDataBuf

        ReDim nDataNum(m_Vars.Count - 1)
        ReDim nStart(m_Vars.Count - 1)

        ' The count of points held and, once the ring buffer has wrapped, the slot of the oldest.
        For i = 0 To m_Vars.Count - 1
            nDataNum(i) = m_Vars.Item(i).CurrentBufIndex
            If m_Vars.Item(i).m_IsBufferFull Then nStart(i) = m_Vars.Item(i).m_BufIndex Mod m_BufferSize
        Next

        ' The counts are read before clearing so each variable's old extent is still
        ' known.
        ClearAllBuf()

        For i = 0 To m_Vars.Count - 1
            ' Each variable is rebuilt by re-adding the kept points from the oldest on, so
            ' indexes and statistics are derived again. Points exactly at X are kept. Only X/Y
            ' pairs are re-added, not candle values.
            For j = 0 To nDataNum(i) - 1
                ' Walks from the oldest slot around the ring. Example: start slot 40 with size 100
                ' and j 70 gives slot 10.
                k = (nStart(i) + j) Mod m_BufferSize
                If nXBuf(k, i) <= X Then
                    SaveDataToBuf(i, nXBuf(k, i), nYBuf(k, i))
                End If
            Next

            If m_StatEnabled Then
                GetFullStatistic(i)
            End If
        Next

        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If

        Exit Sub
errexit:
    End Sub

    ''' <summary>
    ''' Mirror of cstClearAfter: keeps only points with X at or above X, including points exactly at
    ''' X, and again re-adds only X/Y pairs.
    ''' </summary>
    Public Sub cstClearBefore(ByVal X As Double)
        Dim i As Integer
        Dim j As Integer
        Dim nDataNum() As Integer, nStart() As Integer, k As Integer
        Dim nXBuf(,) As Double
        Dim nYBuf(,) As Double

        On Error GoTo errexit

        If X < m_XMin Or X > m_XMax Then Exit Sub

        If mi_YDataBuf Is Nothing Then Exit Sub

        nXBuf = mi_XDataBuf
        nYBuf = mi_YDataBuf

        ReDim nDataNum(m_Vars.Count - 1)
        ReDim nStart(m_Vars.Count - 1)

        ' The count of points held and, once the ring buffer has wrapped, the slot of the oldest.
        For i = 0 To m_Vars.Count - 1
            nDataNum(i) = m_Vars.Item(i).CurrentBufIndex
            If m_Vars.Item(i).m_IsBufferFull Then nStart(i) = m_Vars.Item(i).m_BufIndex Mod m_BufferSize
        Next

        ClearAllBuf()
        For i = 0 To m_Vars.Count - 1
            For j = 0 To nDataNum(i) - 1
                k = (nStart(i) + j) Mod m_BufferSize
                If nXBuf(k, i) >= X Then
                    SaveDataToBuf(i, nXBuf(k, i), nYBuf(k, i))
                End If
            Next

            If m_StatEnabled Then
                GetFullStatistic(i)
            End If

        Next

        If m_AutoRedraw Then
            cstRedrawDynamic()
        End If

        Exit Sub
errexit:
    End Sub

    ''' <summary>
    ''' Sets the visible X window, which must lie inside the full X range with min ≤ max; an equal
    ''' min and max is accepted. It then converts the X mapping and updates the X slider, returning
    ''' 1 on success and 0 otherwise.
    ''' </summary>
    Public Function cstSetXDisplay(ByVal nDisplayMin As Double, ByVal nDisplayMax As Double) As Integer
        If nDisplayMin > nDisplayMax Or nDisplayMin < m_XMin Or nDisplayMax > m_XMax Then
            Exit Function
        End If

        m_XDisplayMin = nDisplayMin
        m_XDisplayMax = nDisplayMax

        X_Convert(True)
        SetXDisplaySld()

        cstSetXDisplay = 1
    End Function
    ''' <summary>
    ''' Overwrites X and Y of an existing point at a 1-based, oldest-first position no greater than
    ''' the count held. Statistics are not recomputed and nothing is repainted.
    ''' </summary>
    Public Function cstSetXYValueInBuf(ByVal nVarID As Integer, ByVal nBufIndex As Integer, ByVal X As Double, ByVal Y As Double) As Integer
        Dim nRealBufIndex As Integer
        On Error GoTo errexit

        If mi_YDataBuf Is Nothing Then Exit Function

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then
            Exit Function
        End If

        If nBufIndex < 1 Or nBufIndex > m_Vars.Item(nVarID).CurrentBufIndex Then
            Exit Function
        End If

        nBufIndex = nBufIndex - 1

        If m_Vars.Item(nVarID).m_IsBufferFull = False Then
            nRealBufIndex = nBufIndex
        Else
            nRealBufIndex = GetDispLatestBufIndex(nVarID) - m_BufferSize + 1 + nBufIndex + m_BufferSize
            If nRealBufIndex > m_BufferSize - 1 Then nRealBufIndex = nRealBufIndex - m_BufferSize
        End If

        mi_YDataBuf(nRealBufIndex, nVarID) = Y
        mi_XDataBuf(nRealBufIndex, nVarID) = X

        cstSetXYValueInBuf = 1
        Exit Function

errexit:
    End Function
    ''' <summary>
    ''' Reads X and Y at a 1-based, oldest-first position, using the same slot mapping as the
    ''' setter. On rejection, X and Y are left unchanged and 0 is returned.
    ''' </summary>
    Public Function cstGetXYValueFromBuf(ByVal nVarID As Integer, ByVal nBufIndex As Integer, ByRef X As Double, ByRef Y As Double) As Integer
        Dim nRealBufIndex As Integer

        On Error GoTo errexit

        If mi_YDataBuf Is Nothing Then Exit Function

        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then
            Exit Function
        End If

        If nBufIndex < 1 Or nBufIndex > m_Vars.Item(nVarID).CurrentBufIndex Then
            Exit Function
        End If

        nBufIndex = nBufIndex - 1

        If m_Vars.Item(nVarID).m_IsBufferFull = False Then
            nRealBufIndex = nBufIndex
        Else
            nRealBufIndex = GetDispLatestBufIndex(nVarID) - m_BufferSize + 1 + nBufIndex + m_BufferSize
            If nRealBufIndex > m_BufferSize - 1 Then nRealBufIndex = nRealBufIndex - m_BufferSize
        End If
        Y = mi_YDataBuf(nRealBufIndex, nVarID)
        X = mi_XDataBuf(nRealBufIndex, nVarID)

        cstGetXYValueFromBuf = 1
        Exit Function
errexit:
    End Function
    ''' <summary>
    ''' Appends a (variable, X) entry, growing the array by one per call. Entries stay in call
    ''' order, duplicates are kept, and nothing is repainted.
    ''' </summary>
    Public Function cstAddBrokenPoint(ByVal nVarID As Integer, ByVal X As Double) As Integer
        Dim i As Integer
        i = 0
        If nVarID < 0 Or nVarID > m_Vars.Count - 1 Then Exit Function
        If mi_BrokenPoints Is Nothing Then
            ReDim mi_BrokenPoints(0)
        Else
            i = mi_BrokenPoints.GetUpperBound(0) + 1
            ReDim Preserve mi_BrokenPoints(i)
        End If

        mi_BrokenPoints(i).VarID = nVarID
        mi_BrokenPoints(i).X = X
        cstAddBrokenPoint = 1
    End Function

    ''' <summary>
    ''' Drops every entry; the next cstAddBrokenPoint starts a new one-element array.
    ''' </summary>
    Public Sub cstClearAllBrokenPoints()
        mi_BrokenPoints = Nothing
    End Sub

    ''' <summary>
    ''' Setting true makes the back colour Transparent, and setting false resets it to the system
    ''' control colour, so any custom BackColor is replaced either way. The control refreshes
    ''' regardless of AutoRedraw.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)> _
    Public Property BackTransparent() As Boolean
        Get
            Return m_BackTransparent
        End Get
        Set(ByVal Value As Boolean)
            If m_BackTransparent = Value Then Exit Property
            m_BackTransparent = Value


            If m_BackTransparent Then
                Me.BackColor = System.Drawing.Color.Transparent
            Else
                Me.BackColor = System.Drawing.SystemColors.Control
            End If

            Me.Refresh()
        End Set
    End Property


    ''' <summary>
    ''' Accepts only 0 to 2. Invalid or unchanged values are ignored silently.
    ''' </summary>
    <System.ComponentModel.DefaultValue(2)> _
    Public Property GraphicSmooth() As Integer
        Get
            Return m_GraphicSmooth
        End Get
        Set(ByVal Value As Integer)
            If m_GraphicSmooth = Value Then Exit Property
            If Value < 0 Or Value > 2 Then Exit Property

            m_GraphicSmooth = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Accepts 0 or 1. Any value above 0 makes cstRedrawDynamic draw the glass effect over each
    ''' frame.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)> _
    Public Property Effect() As Integer
        Get
            Return m_Effect
        End Get
        Set(ByVal Value As Integer)
            If m_Effect = Value Then Exit Property
            If Value < 0 Or Value > 1 Then Exit Property

            m_Effect = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property
    ''' <summary>
    ''' Turning the flag on refreshes at once, so changes made while it was off appear. Turning it
    ''' off does not repaint.
    ''' </summary>
    <System.ComponentModel.DefaultValue(True)> _
    Public Property AutoRedraw() As Boolean
        Get
            Return m_AutoRedraw
        End Get
        Set(ByVal Value As Boolean)
            If m_AutoRedraw = Value Then Exit Property

            m_AutoRedraw = Value

            If Value = True Then
                Me.Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Accepts 0 to 7. Other values are ignored without any error.
    ''' </summary>
    <System.ComponentModel.DefaultValue(4)> _
    Public Property BorderGradientMode() As Integer
        Get
            Return m_BorderGradientMode
        End Get
        Set(ByVal Value As Integer)
            If m_BorderGradientMode = Value Then Exit Property
            If Value < 0 Or Value > 7 Then Exit Property

            m_BorderGradientMode = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property


    ''' <summary>
    ''' Accepts 0 to 2; out-of-range values leave the current shape.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)> _
    Public Property BorderShape() As Integer
        Get
            Return m_BorderShape
        End Get
        Set(ByVal Value As Integer)
            If m_BorderShape = Value Then Exit Property
            If Value < 0 Or Value > 2 Then Exit Property

            m_BorderShape = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Accepts 0 to 2; out-of-range values leave the current mode.
    ''' </summary>
    <System.ComponentModel.DefaultValue(2)> _
    Public Property BorderMode() As Integer
        Get
            Return m_BorderMode
        End Get
        Set(ByVal Value As Integer)
            If m_BorderMode = Value Then Exit Property
            If Value < 0 Or Value > 2 Then Exit Property

            m_BorderMode = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property


    ''' <summary>
    ''' Color equality also compares how the colour was named, so an equal ARGB value given another
    ''' way still counts as a change and refreshes.
    ''' </summary>
    Public Property BorderColor() As System.Drawing.Color
        Get
            Return m_BorderColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_BorderColor = Value Then Exit Property

            m_BorderColor = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property

    Public Property BorderLight() As System.Drawing.Color
        Get
            Return m_BorderLight
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_BorderLight = Value Then Exit Property

            m_BorderLight = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property


    Public Property BorderShadow() As System.Drawing.Color
        Get
            Return m_BorderShadow
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_BorderShadow = Value Then Exit Property

            m_BorderShadow = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property


    ''' <summary>
    ''' Accepts 0 to 1000; values outside that range are ignored.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)> _
    Public Property BorderWidth() As Integer
        Get
            Return m_BorderWidth
        End Get
        Set(ByVal Value As Integer)
            If m_BorderWidth = Value Then Exit Property
            If Value < 0 Or Value > 1000 Then Exit Property

            m_BorderWidth = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Accepts only 1 or 2, so 0 is rejected.
    ''' </summary>
    <System.ComponentModel.DefaultValue(1)> _
    Public Property OutLineStyle() As Integer
        Get
            Return m_OutLineStyle
        End Get
        Set(ByVal Value As Integer)
            If m_OutLineStyle = Value Then Exit Property
            If Value < 1 Or Value > 2 Then Exit Property

            m_OutLineStyle = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property

    <System.ComponentModel.DefaultValue(2)> _
    Public Property InLineStyle() As Integer
        Get
            Return m_InLineStyle
        End Get
        Set(ByVal Value As Integer)
            If m_InLineStyle = Value Then Exit Property
            If Value < 1 Or Value > 2 Then Exit Property

            m_InLineStyle = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Accepts 0 to 1000; values outside that range are ignored.
    ''' </summary>
    <System.ComponentModel.DefaultValue(10)> _
    Public Property OutLineWidth() As Integer
        Get
            Return m_OutLineWidth
        End Get
        Set(ByVal Value As Integer)
            If m_OutLineWidth = Value Then Exit Property
            If Value < 0 Or Value > 1000 Then Exit Property

            m_OutLineWidth = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Accepts 0 to 1000; values outside that range are ignored.
    ''' </summary>
    <System.ComponentModel.DefaultValue(6)> _
    Public Property InLineWidth() As Integer
        Get
            Return m_InLineWidth
        End Get
        Set(ByVal Value As Integer)
            If m_InLineWidth = Value Then Exit Property
            If Value < 0 Or Value > 1000 Then Exit Property

            m_InLineWidth = Value
            If m_AutoRedraw Then Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Passes straight through to the base class. BackTransparent writes through this property.
    ''' </summary>
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.BackColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the designer; it always reads Nothing and ignores any assignment.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Shadows Property BackgroundImage() As System.Drawing.Image
        Get
            Return Nothing
        End Get
        Set(ByVal value As System.Drawing.Image)
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the designer; it always reads Color.Empty and ignores any assignment.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Shadows Property ForeColor() As System.Drawing.Color
        Get
            Return Color.Empty
        End Get
        Set(ByVal Value As System.Drawing.Color)
        End Set
    End Property

End Class
