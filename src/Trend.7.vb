' Draws one variable's XY samples from a ring buffer onto its track of this user control, and
' draws candlestick glyphs for the candle graph type. HShowXYDataSingle resolves the variable's
' track and scale, clamping IDs that are out of range. It clips drawing to the slice of the track
' between the start and stop X values, maps samples to pixels and walks consecutive sample pairs,
' drawing each pair according to the variable's graph type. It calls GetMinMaxBufIndex first and
' then reads mi_MinBufIndex, mi_MaxBufIndex and mi_BufOffset together with the X, Y and candle
' buffers the class keeps. DrawCandleBar is called from the CANDLEBAR case, and every pen, brush
' and path made during a call is disposed before it returns.
Partial Public Class Trend
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Draws variable nVarID between nXDispMin and nXDispMax; nStartValue and nStopValue narrow the
    ''' clip to a sub-range of X, and when they equal the display limits the whole track client
    ''' rectangle is used.
    ''' </summary>
    Private Sub HShowXYDataSingle(ByVal g As Graphics, ByVal nVarID As Integer, ByVal nXDispMin As Double, ByVal nXDispMax As Double, ByVal nStartValue As Double, ByVal nStopValue As Double)
        ' These Static locals keep their values per instance between calls, but the code sets each
        ' one before it is read, so nothing depends on a previous call.
        Static m_nHMin As Double
        Static m_nHMax As Double
        Static nGraphType As Integer
        Static nLineColor As Color
        Static bAreaFill As Boolean
        Static fSetPointValue As Double
        Static bInvert As Boolean
        Static nDataType As Integer
        Static nLineWidth As Integer
        Static y_fillarea As Integer
        Static nPointShape As Integer
        Static nPointSize As Integer
        Static nPointBorderWidth As Integer
        Static nPointGradientMode As Integer
        Static nPointShadowWidth As Integer
        Static nPointStartColor As Color
        Static nPointEndColor As Color
        Static nPointBorderColor As Color
        Static m_nXDispRange As Double
        Static m_nYDispRange As Double
        Static m_rcClient As Rectangle
        Static m_PolyPts(3) As Point
        Static x0 As Integer
        Static y0 As Integer
        Static x_next As Integer
        Static y_next As Integer
        Static rcTrack As Rectangle
        Static m_rcData As Rectangle
        Static nData As Double
        Static nData2 As Double
        Static nNext As Double
        Static nNext2 As Double
        Static nCurOffset As Integer
        Static nDataTop As Integer
        Static nCurOffset1 As Integer
        Static nDataBottom As Integer
        Static m_nTrackID As Integer
        Static m_rcClientRect As Rectangle
        Static m_nScaleID As Integer

        ' The Dim locals below start at their defaults on each call, so bCurVisible, bCurBrokenX
        ' and bSpansArea are False during the first loop pass.
        Dim bCurBrokenVar As Boolean
        Dim myBrush As SolidBrush
        Dim myLeftPen As Pen
        Dim myMiddlePen As Pen
        Dim myMiddlePenShadow As Pen
        Dim bNextVisible As Boolean
        Dim myRectF As Rectangle
        Dim myRectFF As Rectangle
        Dim myGradientPathF As New System.Drawing.Drawing2D.GraphicsPath()

        Dim y_open As Integer
        Dim y_close As Integer
        Dim y_high As Integer
        Dim y_low As Integer
        Dim bRising As Boolean

        Dim bCurBrokenX As Boolean
        Dim bCurVisible As Boolean

        Dim bSpansForward As Boolean
        Dim bSpansBackward As Boolean
        Dim bSpansArea As Boolean

        ' Nothing is drawn if the track has no scales, the variable has no samples yet, or it is
        ' hidden; the scale-count test keeps the clamp to Scales.Count - 1 below from producing
        ' -1.
        If (m_Tracks.Item(Math.Min(m_Vars.Item(nVarID).TrackID, m_Tracks.Count - 1)).Scales.Count = 0) Then Exit Sub
        If (m_Vars.Item(nVarID).m_BufIndex = 0) Then Exit Sub
        If (m_Vars.Item(nVarID).Visible = False) Then Exit Sub

        ' This is the X span in data units that all horizontal pixel mappings divide by.
        m_nXDispRange = nXDispMax - nXDispMin

        ' A track or scale ID beyond the last one is clamped to the last, so a variable never
        ' indexes past the lists.
        m_nTrackID = m_Vars.Item(nVarID).TrackID
        If (m_nTrackID >= m_Tracks.Count) Then
            m_nTrackID = m_Tracks.Count - 1
        End If
        m_nScaleID = m_Vars.Item(nVarID).ScaleID
        If (m_nScaleID >= m_Tracks.Item(m_nTrackID).Scales.Count) Then
            m_nScaleID = m_Tracks.Item(m_nTrackID).Scales.Count - 1
        End If

        rcTrack = m_Tracks.Item(m_nTrackID).Rect
        m_rcClientRect = m_Tracks.Item(m_nTrackID).ClientRect
        m_rcClient = m_rcClientRect
        ' For a sub-range, the pixel X of each limit is mapped in the same way as the samples. For
        ' example, with L2R, track Left 100 and Width 400, X range 0..100, start 25 and stop 75: X
        ' = 500 - 400*75/100 = 200 and Width = 500 - 400*25/100 - 200 = 200.
        If (nStartValue <> nXDispMin) Or (nStopValue <> nXDispMax) Then
            If m_Direction = DisplayDirection.L2R Then
                m_rcClient.X = rcTrack.Right - rcTrack.Width * (nXDispMax - nStartValue) / m_nXDispRange
                m_rcClient.Width = rcTrack.Right - rcTrack.Width * (nXDispMax - nStopValue) / m_nXDispRange - m_rcClient.Left
            Else
                m_rcClient.X = rcTrack.Left + rcTrack.Width * (nXDispMax - nStopValue) / m_nXDispRange
                m_rcClient.Width = rcTrack.Left + rcTrack.Width * (nXDispMax - nStartValue) / m_nXDispRange - m_rcClient.X
            End If

            ' The sub-range is trimmed to the track client rectangle on both sides so the clip
            ' never reaches outside it.
            If m_rcClient.Left < m_rcClientRect.Left Then m_rcClient.Width = m_rcClient.Right - m_rcClientRect.Left : m_rcClient.X = m_rcClientRect.Left
            If m_rcClient.Right > m_rcClientRect.Right Then m_rcClient.Width = m_rcClientRect.Right - m_rcClient.Left
        End If


        ' Every shape drawn below is clipped to this rectangle; ResetClip at the end removes the
        ' clip.
        g.SetClip(m_rcClient)

        m_rcData = rcTrack
        ' StartPos and StopPos are fractions of the track height, so a scale can occupy a
        ' horizontal band of the track; the swap keeps nDataTop above nDataBottom even when the
        ' fractions are given in reverse.
        nDataTop = rcTrack.Top + CInt(m_Tracks.Item(m_nTrackID).Scales.Item(m_nScaleID).StartPos * rcTrack.Height)
        nDataBottom = rcTrack.Top + CInt(m_Tracks.Item(m_nTrackID).Scales.Item(m_nScaleID).StopPos * rcTrack.Height)
        If nDataTop > nDataBottom Then
            Swap(nDataTop, nDataBottom)
        End If
        m_rcData.Y = nDataTop
        m_rcData.Height = nDataBottom - nDataTop

        With m_Tracks.Item(m_nTrackID).Scales.Item(m_nScaleID)
            nDataType = .DataType
            bInvert = .Invert
            ' For a scale that is not NONLOG, the limits pass through MyLog10, and every Y value
            ' below does the same so that they all stay in the same units.
            If nDataType = ScaleDataType.NONLOG Then
                m_nHMin = .DisplayMin
                m_nHMax = .DisplayMax
            Else
                m_nHMin = MyLog10(.DisplayMin)
                m_nHMax = MyLog10(.DisplayMax)
            End If
            m_nYDispRange = m_nHMax - m_nHMin
        End With

        With m_Vars.Item(nVarID)
            nGraphType = .GraphType
            nLineColor = .LineColor
            bAreaFill = .AreaFill
            fSetPointValue = .SetPointValue
            nLineWidth = .LineWidth
            nPointShape = .PointShape
            nPointSize = .PointSize
            nPointStartColor = .PointFillStartColor
            nPointEndColor = .PointFillEndColor
            nPointGradientMode = .PointGradientMode
            nPointBorderWidth = .PointBorderWidth
            nPointBorderColor = .PointBorderColor
            nPointShadowWidth = .PointShadowWidth

            ' The solid brush uses the point start colour and serves both the plain area fill and
            ' the bar fill.
            myBrush = New SolidBrush(nPointStartColor)

            ' A width of 0 still gets a 1-pixel pen, but connecting lines are drawn only when
            ' nLineWidth > 0.
            myLeftPen = New Pen(nLineColor, If(nLineWidth > 0, nLineWidth, 1))

            myMiddlePen = New Pen(nPointBorderColor, nPointBorderWidth)
            ' The shadow pen is black with alpha 96, the same translucent colour used for every
            ' marker shadow.
            myMiddlePenShadow = New Pen(Color.FromArgb(96, System.Drawing.Color.Black), nPointBorderWidth)
        End With

        ' y_fillarea is the baseline for area fills and bars: the set point's Y position,
        ' clamped into the data rectangle. On a log scale the set point is in decades too.
        If nDataType <> ScaleDataType.NONLOG Then fSetPointValue = MyLog10(fSetPointValue)
        ' Non-inverted, the Y mapping puts HMax at the top; inverted puts it at the bottom. For
        ' example, with top 50, height 200, range 0..100 and set point 25, the baseline is 50 +
        ' 75*200/100 = 200.
        If Not bInvert Then
            y_fillarea = m_rcData.Top + (m_nHMax - fSetPointValue) * m_rcData.Height / m_nYDispRange
        Else
            y_fillarea = m_rcData.Bottom - (m_nHMax - fSetPointValue) * m_rcData.Height / m_nYDispRange
        End If

        ' A set point outside the scale range would otherwise place fills outside the band, so the
        ' baseline is clamped to its top or bottom edge.
        If y_fillarea < m_rcData.Top Then y_fillarea = m_rcData.Top
        If y_fillarea > m_rcData.Bottom Then y_fillarea = m_rcData.Bottom

        ' Only when the variable is broken is IsBrokenX checked per sample; otherwise bCurBrokenX
        ' stays False for the whole call.
        bCurBrokenVar = IsBrokenVar(nVarID)

        GetMinMaxBufIndex(nVarID)

        ' Each pass pairs the current sample (buffer position i-1) with the next one (position i);
        ' the first pass has no current sample and only places the next one.
        For i As Integer = mi_MinBufIndex To mi_MaxBufIndex
            ' The buffer is circular: for example, with m_BufferSize 1000, mi_BufOffset 995 and i
            ' 10, the offset 1004 wraps to 4.
            nCurOffset = mi_BufOffset + i - 1 'Current X Offset
            If nCurOffset > m_BufferSize - 1 Then nCurOffset = nCurOffset - m_BufferSize

            If i > mi_MinBufIndex Then
                If m_XDataType = enumXDataType.NORMAL Then
                    nData = mi_XDataBuf(nCurOffset, nVarID)
                Else
                    nData = MyLog10(mi_XDataBuf(nCurOffset, nVarID))
                End If

                If nDataType = ScaleDataType.NONLOG Then
                    nData2 = mi_YDataBuf(nCurOffset, nVarID)
                Else
                    nData2 = MyLog10(mi_YDataBuf(nCurOffset, nVarID))
                End If

                ' A sample is visible when its X lies inside the display limits, both ends
                ' included.
                bCurVisible = (nData >= nXDispMin) And (nData <= nXDispMax)
                If bCurBrokenVar Then
                    ' A broken X on the current sample suppresses the fill and the line that join
                    ' it to the next sample, which leaves a gap.
                    bCurBrokenX = IsBrokenX(mi_XDataBuf(nCurOffset, nVarID))
                End If
            End If

            ' The next sample uses the same wrap rule one slot further on.
            nCurOffset1 = mi_BufOffset + i
            If nCurOffset1 > m_BufferSize - 1 Then nCurOffset1 = nCurOffset1 - m_BufferSize
            If m_XDataType = enumXDataType.NORMAL Then
                nNext = mi_XDataBuf(nCurOffset1, nVarID)
            Else
                nNext = MyLog10(mi_XDataBuf(nCurOffset1, nVarID))
            End If

            If nDataType = ScaleDataType.NONLOG Then
                nNext2 = mi_YDataBuf(nCurOffset1, nVarID)
            Else
                nNext2 = MyLog10(mi_YDataBuf(nCurOffset1, nVarID))
            End If

            bNextVisible = (nNext >= nXDispMin) And (nNext <= nXDispMax)

            ' A segment whose two ends both lie outside the range, one on each side, still crosses
            ' the view and must be drawn even though neither end is visible.
            If i > mi_MinBufIndex Then
                bSpansForward = (nData < nXDispMin) And (nNext > nXDispMax)
                bSpansBackward = (nNext < nXDispMin) And (nData > nXDispMax)
                bSpansArea = (bSpansForward Or bSpansBackward)
            End If

            ' Pixels are computed only for pairs that touch the view; x0 and y0 are refreshed here
            ' before any case reads them.
            If bCurVisible Or bNextVisible Or bSpansArea Then
                If i > mi_MinBufIndex Then
                    If m_Direction = DisplayDirection.L2R Then
                        ' With L2R, X = nXDispMax maps to the right edge and nXDispMin to the left
                        ' edge; the other direction mirrors this. Assigning the Double to an
                        ' Integer rounds to the nearest pixel.
                        x0 = m_rcData.Right - m_rcData.Width * (nXDispMax - nData) / m_nXDispRange
                    Else
                        x0 = m_rcData.Left + m_rcData.Width * (nXDispMax - nData) / m_nXDispRange
                    End If

                    If Not bInvert Then
                        ' With top 50, height 200 and range 0..100, a value of 25 maps to 50 +
                        ' 200*75/100 = 200 when not inverted, and to 250 - 150 = 100 when
                        ' inverted.
                        y0 = m_rcData.Top + m_rcData.Height * (m_nHMax - nData2) / m_nYDispRange
                    Else
                        y0 = m_rcData.Bottom - m_rcData.Height * (m_nHMax - nData2) / m_nYDispRange
                    End If
                End If

                If m_Direction = DisplayDirection.L2R Then
                    x_next = m_rcData.Right - m_rcData.Width * (nXDispMax - nNext) / m_nXDispRange
                Else
                    x_next = m_rcData.Left + m_rcData.Width * (nXDispMax - nNext) / m_nXDispRange
                End If

                If Not bInvert Then
                    y_next = m_rcData.Top + m_rcData.Height * (m_nHMax - nNext2) / m_nYDispRange
                Else
                    y_next = m_rcData.Bottom - m_rcData.Height * (m_nHMax - nNext2) / m_nYDispRange
                End If

                ' Only the DOT, STEP, DOTLINE, BAR and CANDLEBAR types draw anything; other values
                ' reach no case.
                Select Case nGraphType
                    Case GraphType.DOT
                        ' On the first pass there is no segment yet, so only the first sample is
                        ' marked: a circle as wide as the line, plus the marker if a shape is set.
                        If i = mi_MinBufIndex Then
                            If nLineWidth > 0 Then
                                DrawPoint(g, PointType.CIRCLE, nLineWidth, nLineColor, nLineColor, PointGradientMode.NONE, 0, nLineColor, x_next, y_next)
                            End If

                            If (nPointShape > 0) Then

                                ' The shadow is the same marker in translucent black, shifted
                                ' right and down by the shadow width and drawn first so the real
                                ' marker covers it.
                                If (nPointShadowWidth > 0) Then
                                    DrawPoint(g, nPointShape, nPointSize, _
                                              Color.FromArgb(96, System.Drawing.Color.Black), _
                                              Color.FromArgb(96, System.Drawing.Color.Black), _
                                              PointGradientMode.NONE, _
                                              nPointBorderWidth, _
                                              Color.FromArgb(96, System.Drawing.Color.Black), _
                                              x_next + nPointShadowWidth, y_next + nPointShadowWidth)
                                End If

                                DrawPoint(g, nPointShape, nPointSize, _
                                          nPointStartColor, nPointEndColor, _
                                          nPointGradientMode, _
                                          nPointBorderWidth, _
                                          nPointBorderColor, x_next, y_next)
                            End If

                        Else
                            ' The fill is a quadrilateral from the baseline up to the segment and
                            ' back down, so the area between the line and the set point is shaded.
                            If (Not bCurBrokenX) And bAreaFill Then
                                m_PolyPts(0).X = x0
                                m_PolyPts(0).Y = y_fillarea
                                m_PolyPts(1).X = m_PolyPts(0).X
                                m_PolyPts(1).Y = y0
                                m_PolyPts(2).X = x_next
                                m_PolyPts(2).Y = y_next
                                m_PolyPts(3).X = m_PolyPts(2).X
                                m_PolyPts(3).Y = y_fillarea

                                ' When both ends sit on the baseline the polygon has no height, so
                                ' it is skipped.
                                If (m_PolyPts(1).Y <> m_PolyPts(0).Y) Or (m_PolyPts(2).Y <> m_PolyPts(0).Y) Then

                                    If nPointGradientMode = PointGradientMode.NONE Then
                                        g.FillPolygon(myBrush, m_PolyPts)
                                    Else
                                        myGradientPathF.AddPolygon(m_PolyPts)

                                        myRectF = Rectangle.Truncate(myGradientPathF.GetBounds)

                                        ' In gradient mode 2 the gradient bounds stretch to the
                                        ' full data band, so the colour depends on the height on
                                        ' the scale rather than on each segment's own bounds.
                                        If (nPointGradientMode = 2) Then
                                            myRectF.Y = m_rcData.Top
                                            myRectF.Height = m_rcData.Height
                                        End If

                                        DrawGradientPath(g, myGradientPathF, myRectF, nPointStartColor, nPointEndColor, nPointGradientMode)

                                        ' The path is shared by every segment and bar, so it must
                                        ' be reset after each use, or later fills would include
                                        ' earlier shapes.
                                        myGradientPathF.Reset()
                                    End If
                                End If
                            End If

                            ' A segment whose ends round to the same pixel is not drawn.
                            If (Not bCurBrokenX) And _
                               (nLineWidth > 0) And Not _
                               (((x0 = x_next) And (y0 = y_next))) Then
                                g.DrawLine(myLeftPen, x0, y0, x_next, y_next)
                            End If

                            ' Each segment draws markers at both ends, so inner samples are marked
                            ' twice with the same result; shadows go first so no marker covers
                            ' another's body.
                            If nPointShape > 0 Then
                                If (nPointShadowWidth > 0) Then
                                    DrawPoint(g, nPointShape, nPointSize, _
                                              Color.FromArgb(96, System.Drawing.Color.Black), _
                                              Color.FromArgb(96, System.Drawing.Color.Black), _
                                              PointGradientMode.NONE, _
                                              nPointBorderWidth, _
                                              Color.FromArgb(96, System.Drawing.Color.Black), _
                                              x0 + nPointShadowWidth, y0 + nPointShadowWidth)

                                    DrawPoint(g, nPointShape, nPointSize, _
                                              Color.FromArgb(96, System.Drawing.Color.Black), _
                                              Color.FromArgb(96, System.Drawing.Color.Black), _
                                              PointGradientMode.NONE, _
                                              nPointBorderWidth, _
                                              Color.FromArgb(96, System.Drawing.Color.Black), _
                                              x_next + nPointShadowWidth, y_next + nPointShadowWidth)
                                End If

                                DrawPoint(g, nPointShape, nPointSize, _
                                          nPointStartColor, nPointEndColor, _
                                          nPointGradientMode, _
                                          nPointBorderWidth, _
                                          nPointBorderColor, x0, y0)

                                DrawPoint(g, nPointShape, nPointSize, _
                                          nPointStartColor, nPointEndColor, _
                                          nPointGradientMode, _
                                          nPointBorderWidth, _
                                          nPointBorderColor, x_next, y_next)
                            End If
                        End If

                    Case GraphType.STEP
                        If i = mi_MinBufIndex Then
                            If nLineWidth > 0 Then
                                DrawPoint(g, PointType.CIRCLE, nLineWidth, nLineColor, nLineColor, PointGradientMode.NONE, 0, nLineColor, x_next, y_next)
                            End If
                        Else
                            ' The step fill holds the current Y across to the next X, matching the
                            ' horizontal part of the step line.
                            If (Not bCurBrokenX) And bAreaFill Then
                                m_PolyPts(0).X = x0
                                m_PolyPts(0).Y = y_fillarea
                                m_PolyPts(1).X = m_PolyPts(0).X
                                m_PolyPts(1).Y = y0
                                m_PolyPts(2).X = x_next
                                m_PolyPts(2).Y = m_PolyPts(1).Y
                                m_PolyPts(3).X = m_PolyPts(2).X
                                m_PolyPts(3).Y = y_fillarea

                                ' This tests only the held level against the baseline, because the
                                ' fill is flat at y0.
                                If m_PolyPts(1).Y <> m_PolyPts(0).Y Then
                                    If nPointGradientMode = PointGradientMode.NONE Then
                                        g.FillPolygon(myBrush, m_PolyPts)
                                    Else
                                        myGradientPathF.AddPolygon(m_PolyPts)

                                        myRectF = Rectangle.Truncate(myGradientPathF.GetBounds)

                                        If (nPointGradientMode = 2) Then
                                            myRectF.Y = m_rcData.Top
                                            myRectF.Height = m_rcData.Height
                                        End If

                                        DrawGradientPath(g, myGradientPathF, myRectF, nPointStartColor, nPointEndColor, nPointGradientMode)

                                        myGradientPathF.Reset()
                                    End If
                                End If
                            End If

                            If (Not bCurBrokenX) And _
                               (nLineWidth > 0) And _
                               Not ((x0 = x_next) And (y0 = y_next)) Then
                                ' A step line is horizontal at the old value, then vertical to the
                                ' new value at the next X.
                                g.DrawLine(myLeftPen, x0, y0, x_next, y0)
                                g.DrawLine(myLeftPen, x_next, y0, x_next, y_next)
                            End If
                        End If

                    ' DOTLINE treats Y as on/off: a raw value of exactly 0 is drawn 10 pixels
                    ' inside the bottom edge and any other value 10 pixels inside the top edge;
                    ' inverted swaps the two.
                    Case GraphType.DOTLINE
                        If ((Not bCurBrokenX)) And (nLineWidth > 0) Then
                            ' The raw buffer is tested here, not nNext2, so a log scale does not
                            ' change the 0 test.
                            If mi_YDataBuf(nCurOffset1, nVarID) = 0 Then
                                y_next = m_rcData.Bottom - 10
                                If bInvert Then y_next = m_rcData.Top + 10
                            Else
                                y_next = m_rcData.Top + 10
                                If bInvert Then y_next = m_rcData.Bottom - 10
                            End If

                            If i = mi_MinBufIndex Then
                                DrawPoint(g, PointType.CIRCLE, nLineWidth, nLineColor, nLineColor, PointGradientMode.NONE, 0, nLineColor, x_next, y_next)
                            Else

                                If mi_YDataBuf(nCurOffset, nVarID) = 0 Then
                                    y0 = m_rcData.Bottom - 10
                                    If bInvert Then y0 = m_rcData.Top + 10
                                Else
                                    y0 = m_rcData.Top + 10
                                    If bInvert Then y0 = m_rcData.Bottom - 10
                                End If

                                If Not ((x0 = x_next) And (y0 = y_next)) Then
                                    ' Equal levels give a single horizontal line; a change gives a
                                    ' step at the next sample's X.
                                    If y_next = y0 Then
                                        g.DrawLine(myLeftPen, x0, y0, x_next, y_next)
                                    Else
                                        g.DrawLine(myLeftPen, x0, y0, x_next, y0)
                                        g.DrawLine(myLeftPen, x_next, y0, x_next, y_next)

                                    End If
                                End If
                            End If
                        End If

                    ' Bars are drawn on every pass, the first included, centred at the next sample
                    ' and rising or falling from the baseline to its Y.
                    Case GraphType.BAR
                        ' VB's / gives a Double that rounds on assignment: a size of 5 on x 100
                        ' gives 97.5, which becomes 98.
                        m_PolyPts(0).X = x_next - nPointSize / 2
                        m_PolyPts(0).Y = y_fillarea

                        m_PolyPts(2).X = m_PolyPts(0).X + nPointSize
                        m_PolyPts(2).Y = y_next
                        ' Only two corners are distinct; the duplicates fill the four-point array
                        ' passed to GetRectByPt.
                        m_PolyPts(1) = m_PolyPts(0)
                        m_PolyPts(3) = m_PolyPts(2)

                        ' A bar whose top equals the baseline has no height and is skipped.
                        If m_PolyPts(2).Y <> m_PolyPts(0).Y Then
                            myRectF = GetRectByPt(m_PolyPts)

                            If nPointGradientMode = PointGradientMode.NONE Then
                                g.FillRectangle(myBrush, myRectF)
                                If (nPointBorderWidth > 0) Then
                                    g.DrawRectangle(myMiddlePen, myRectF)
                                End If
                            Else
                                ' In the gradient branch, a shadow copy of the bar, offset by the
                                ' shadow width, is filled and outlined before the bar.
                                If (nPointShadowWidth > 0) Then
                                    myRectFF = myRectF

                                    myRectFF.X = myRectF.X + nPointShadowWidth
                                    myRectFF.Y = myRectF.Y + nPointShadowWidth

                                    myGradientPathF.AddRectangle(myRectFF)
                                    DrawGradientPath(g, myGradientPathF, myRectFF, Color.FromArgb(96, System.Drawing.Color.Black), Color.FromArgb(96, System.Drawing.Color.Black), PointGradientMode.NONE)

                                    If (nPointBorderWidth > 0) Then
                                        g.DrawPath(myMiddlePenShadow, myGradientPathF)
                                    End If

                                    myGradientPathF.Reset()
                                End If

                                myGradientPathF.AddRectangle(myRectF)

                                ' For mode 2 the colours are swapped when the bar hangs below the
                                ' baseline, so the start colour is at the bar's top only when it
                                ' rises.
                                If nPointGradientMode = 2 Then
                                    If m_PolyPts(2).Y < m_PolyPts(0).Y Then
                                        DrawGradientPath(g, myGradientPathF, myRectF, nPointStartColor, nPointEndColor, nPointGradientMode)
                                    Else
                                        DrawGradientPath(g, myGradientPathF, myRectF, nPointEndColor, nPointStartColor, nPointGradientMode)
                                    End If
                                Else
                                    DrawGradientPath(g, myGradientPathF, myRectF, nPointStartColor, nPointEndColor, nPointGradientMode)
                                End If

                                If (nPointBorderWidth > 0) Then
                                    g.DrawPath(myMiddlePen, myGradientPathF)
                                End If

                                myGradientPathF.Reset()
                            End If


                        End If

                        ' Bars are also joined by a line between successive sample tops when a
                        ' line width is set.
                        If i > mi_MinBufIndex Then
                            If (Not bCurBrokenX) And _
                               (nLineWidth > 0) And _
                               Not ((x0 = x_next) And (y0 = y_next)) Then
                                g.DrawLine(myLeftPen, x0, y0, x_next, y_next)
                            End If
                        End If

                    ' Candle pixels use the candle buffers at the next sample and the non-inverted
                    ' mapping on their raw values; the candle body width is the point size.
                    Case GraphType.CANDLEBAR
                        y_open = m_rcData.Top + (m_nHMax - mi_CandleOpenBuf(nCurOffset1, nVarID)) * m_rcData.Height / m_nYDispRange
                        y_close = m_rcData.Top + (m_nHMax - mi_CandleCloseBuf(nCurOffset1, nVarID)) * m_rcData.Height / m_nYDispRange
                        y_high = m_rcData.Top + (m_nHMax - mi_CandleMaxBuf(nCurOffset1, nVarID)) * m_rcData.Height / m_nYDispRange
                        y_low = m_rcData.Top + (m_nHMax - mi_CandleMinBuf(nCurOffset1, nVarID)) * m_rcData.Height / m_nYDispRange

                        ' A candle whose close equals its open counts as rising.
                        If mi_CandleCloseBuf(nCurOffset1, nVarID) >= mi_CandleOpenBuf(nCurOffset1, nVarID) Then
                            bRising = True
                        Else
                            bRising = False
                        End If

                        If bRising Then
                            myRectF.Y = y_close
                            myRectF.Height = y_open - y_close
                        Else
                            myRectF.Y = y_open
                            myRectF.Height = y_close - y_open
                        End If

                        ' A flat candle gets a 1-pixel body so it stays visible.
                        If myRectF.Height = 0 Then
                            myRectF.Height = 1
                        End If
                        myRectF.X = x_next - nPointSize / 2
                        myRectF.Width = nPointSize

                        ' The point start and end colours serve as the rising and falling colours.
                        DrawCandleBar(g, x_next, myRectF, y_high, y_low, bRising, nPointStartColor, nPointEndColor)
                End Select
            End If
        Next

        ' The clip must be cleared so that later drawing on g is not limited to this track slice.
        g.ResetClip()

        ' Each object made during this call is disposed here so no GDI handle is kept past the
        ' call.
        If Not (myGradientPathF Is Nothing) Then
            myGradientPathF.Dispose()
            myGradientPathF = Nothing
        End If

        If Not (myBrush Is Nothing) Then
            myBrush.Dispose()
            myBrush = Nothing
        End If

        If Not (myLeftPen Is Nothing) Then
            myLeftPen.Dispose()
            myLeftPen = Nothing
        End If

        If Not (myMiddlePen Is Nothing) Then
            myMiddlePen.Dispose()
            myMiddlePen = Nothing
        End If

        If Not (myMiddlePenShadow Is Nothing) Then
            myMiddlePenShadow.Dispose()
            myMiddlePenShadow = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Draws one candlestick centred at nX, with wicks from nMax to the body top and from the
    ''' body bottom to nMin. Rising candles (bRising) are outlined in nRisingColor; falling ones are
    ''' filled with nFallingColor.
    ''' </summary>
    Private Sub DrawCandleBar(ByVal g As Graphics, ByVal nX As Integer, ByVal rcBar As Rectangle, ByVal nMax As Integer, ByVal nMin As Integer, _
                       ByVal bRising As Boolean, ByVal nRisingColor As System.Drawing.Color, ByVal nFallingColor As System.Drawing.Color)
        Dim aBodyBrush As SolidBrush
        Dim aCandlePen As Pen
        ' Only the pen colour depends on direction: a rising candle gets an outlined body, and the
        ' wicks run from the high pixel to the body top and from the body bottom to the low pixel.
        If bRising Then
            aCandlePen = New Pen(nRisingColor)
            g.DrawRectangle(aCandlePen, rcBar)
            g.DrawLine(aCandlePen, nX, nMax, nX, rcBar.Top)
            g.DrawLine(aCandlePen, nX, rcBar.Bottom, nX, nMin)
        Else
            aCandlePen = New Pen(nFallingColor)
            ' For a falling candle the wicks are drawn first and the filled body is painted over
            ' their ends.
            g.DrawLine(aCandlePen, nX, nMax, nX, rcBar.Top)
            g.DrawLine(aCandlePen, nX, rcBar.Bottom, nX, nMin)
            ' The brush exists only in this branch, so it is disposed here.
            aBodyBrush = New SolidBrush(nFallingColor)
            g.FillRectangle(aBodyBrush, rcBar)
            If Not (aBodyBrush Is Nothing) Then
                aBodyBrush.Dispose()
                aBodyBrush = Nothing
            End If
        End If
        ' The pen is created in both branches, so it is always disposed here.
        If Not (aCandlePen Is Nothing) Then
            aCandlePen.Dispose()
            aCandlePen = Nothing
        End If
    End Sub
End Class
