' Plots the buffered samples of one trend variable at a time, draws point markers, stores incoming
' samples, and keeps the track, slider and X display layout in step with the control. Samples
' enter through SaveDataToBuf or SaveCandleDataToBuf into per-variable ring buffers, or into
' separate tmp buffers while paused. VShowXYDataSingle later reads the live XY buffers and maps
' each X value to a vertical pixel and each Y value across the scale's slice of the track. Much of
' the state lives in class fields: VShowXYDataSingle fills the geometry, scale and style fields
' that its loop and DrawPoint read, and DrawPoint reuses mr_Point. Layout has an order, track
' rectangles before sliders, which ResizeFunction keeps; SetUpdateXDisplay calls ResizeFunction
' itself when the last track has no rectangle yet.
#Region "Imports"

Imports Microsoft.VisualBasic
Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design
Imports System
Imports System.IO.Path
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.ComponentModel.TypeConverter
Imports System.ComponentModel.ReferenceConverter
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports TALSALIA.Win.TrendComponent.Design
Imports System.Security.Permissions

#End Region

#Region "TrendComponent namespace"
Partial Public Class Trend
    Inherits System.Windows.Forms.UserControl

#Region "Private Sub"

#Region "Paint"

    ''' <summary>
    ''' Plots one variable's buffered samples inside its track, with X data mapped to vertical
    ''' pixels and Y data to horizontal pixels across the scale's slice of the track. nStartValue
    ''' and nStopValue can narrow the clip band inside the nXDispMin to nXDispMax window.
    ''' Intermediate results go into class fields such as mi_TrackID, msr_drawArea and md_Range,
    ''' which later steps and DrawPoint read.
    ''' </summary>
    Private Sub VShowXYDataSingle(ByVal g As Graphics, _
                                  ByVal nVarID As Integer, _
                                  ByVal nXDispMin As Double, _
                                  ByVal nXDispMax As Double, _
                                  ByVal nStartValue As Double, _
                                  ByVal nStopValue As Double)
        ' Polygon corners are kept between calls and overwritten for each fill or bar, so no array
        ' is allocated per segment.
        Static mo_PolyPts(3) As Drawing.Point
        Dim bLastPtBroken As Boolean
        Dim bLastInArea As Boolean ' the previous sample is inside the X display range
        Dim bCurInArea As Boolean
        Dim bSpansArea As Boolean 'x last > x max, x < x min---the line get out the draw area
        Dim tmpPen, tmpBorderPen, tmpShadowBorderPen As Pen
        Dim tmpSolidBrush As SolidBrush
        Dim bBrokenVar As Boolean
        Dim i As Integer
        Static nXRange As Double
        Dim tmpGraphPath As New GraphicsPath
        Dim tmpRectangle As Rectangle
        Dim tmpShadowRect As Rectangle
        Dim tmpScaleItem As ScaleItem
        Dim tmpVarItem As VarItem

        ' Returns with nothing drawn when the variable's track has no scales, its buffer index is
        ' zero, or it is hidden; the track index is clamped to the last track, as it is below.
        If m_Tracks(Math.Min(m_Vars(nVarID).TrackID, m_Tracks.Count - 1)).Scales.Count = 0 Then
            Exit Sub
        End If

        If m_Vars(nVarID).m_BufIndex = 0 Then
            Exit Sub
        End If

        If m_Vars(nVarID).Visible = False Then
            Exit Sub
        End If

        ' nXRange divides every vertical position computed below, so equal display limits would
        ' divide by zero.
        nXRange = nXDispMax - nXDispMin

        '----get track
        mi_TrackID = m_Vars(nVarID).TrackID
        ' Out-of-range track and scale IDs fall back to the last track, and to the last scale of
        ' that track, rather than failing.
        If mi_TrackID >= m_Tracks.Count Then
            mi_TrackID = m_Tracks.Count - 1
        End If

        '----get scale
        mi_ScaleID = m_Vars(nVarID).ScaleID
        If mi_ScaleID >= m_Tracks(mi_TrackID).Scales.Count Then
            mi_ScaleID = m_Tracks(mi_TrackID).Scales.Count - 1
        End If

        mrc_Track = m_Tracks(mi_TrackID).Rect
        msr_TrackClient = m_Tracks(mi_TrackID).ClientRect
        mi_rcYBufDataArea = msr_TrackClient

        '----get rect belong to this var ,left pos
        If Not nStartValue = nXDispMin _
        Or Not nStopValue = nXDispMax Then

            ' When the start or stop value narrows the window, the clip band becomes the vertical
            ' span those X values map to. Example with eToLeft, track Top 0 and Height 300,
            ' display 0 to 60, start 10 and stop 40: Y is 300 - 300*50/60 = 50, and the bottom is
            ' 300 - 300*20/60 = 200, which gives a 150 pixel band.
            If m_Direction = XTickDirection.eToLeft Then
                mi_rcYBufDataArea.Y = CInt(mrc_Track.Bottom - (mrc_Track.Height * (nXDispMax - nStartValue) / nXRange))
                mi_rcYBufDataArea.Height = CInt((mrc_Track.Bottom - (mrc_Track.Height * (nXDispMax - nStopValue) / nXRange)) - mi_rcYBufDataArea.Top)
            Else
                mi_rcYBufDataArea.Y = CInt(mrc_Track.Top + (mrc_Track.Height * (nXDispMax - nStopValue) / nXRange))
                mi_rcYBufDataArea.Height = CInt(mrc_Track.Top + (mrc_Track.Height * (nXDispMax - nStartValue) / nXRange) - mi_rcYBufDataArea.Top)
            End If

            ' The band is clamped to the track's client rect. A top above it keeps the bottom and
            ' moves the top down; a bottom past it is cut off.
            If mi_rcYBufDataArea.Top < msr_TrackClient.Top Then
                mi_rcYBufDataArea.Height = mi_rcYBufDataArea.Bottom - msr_TrackClient.Top
                mi_rcYBufDataArea.Y = msr_TrackClient.Top
            End If

            If mi_rcYBufDataArea.Bottom > msr_TrackClient.Bottom Then
                mi_rcYBufDataArea.Height = msr_TrackClient.Bottom - mi_rcYBufDataArea.Top
            End If
        End If

        ' Every fill, line and marker drawn for this variable is cut to this band until ResetClip
        ' runs after the loop.
        g.SetClip(mi_rcYBufDataArea)

        ' The draw area keeps the track's vertical extent; only its horizontal edges come from the
        ' scale.
        msr_drawArea = mrc_Track

        ' StartPos and StopPos are fractions of the track width counted from the right edge.
        ' Example: Right 500, Width 400, StartPos 0.25 and StopPos 0.75 give 400 and 200, so
        ' the draw area spans 200 pixels from X 200. After ordering, mi_DataLeft holds the
        ' left edge.
        mi_DataLeft = mrc_Track.Right - CInt(m_Tracks(mi_TrackID).Scales(mi_ScaleID).StartPos * mrc_Track.Width)
        mi_DataRight = mrc_Track.Right - CInt(m_Tracks(mi_TrackID).Scales(mi_ScaleID).StopPos * mrc_Track.Width)
        If mi_DataLeft > mi_DataRight Then
            Swap(mi_DataLeft, mi_DataRight)
        End If

        msr_drawArea.X = mi_DataLeft
        msr_drawArea.Width = mi_DataRight - mi_DataLeft

        tmpScaleItem = m_Tracks(mi_TrackID).Scales(mi_ScaleID)

        mi_DataType = tmpScaleItem.DataType

        mb_Invert = tmpScaleItem.Invert

        ' Logarithmic scales work in MyLog10 units. The display limits, the set point and each
        ' sample value are all converted, so md_Range and the pixel positions stay in one unit.
        If mi_DataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
            md_MinValue = tmpScaleItem.DisplayMin
            md_MaxValue = tmpScaleItem.DisplayMax
        Else
            md_MinValue = MyLog10(tmpScaleItem.DisplayMin)
            md_MaxValue = MyLog10(tmpScaleItem.DisplayMax)
        End If

        md_Range = md_MaxValue - md_MinValue

        tmpScaleItem = Nothing

        tmpVarItem = m_Vars(nVarID)

        ' Styling is copied into class fields, so the loop and the DrawPoint calls read it without
        ' going back to the VarItem.
        mi_GraphType = tmpVarItem.GraphType

        mobj_LineColor = tmpVarItem.LineColor
        mb_AreaFill = tmpVarItem.AreaFill

        md_SetPointValue = tmpVarItem.SetPointValue
        If mi_DataType <> TREND_DATATYPE.TREND_DATA_LINEAR Then md_SetPointValue = MyLog10(md_SetPointValue)

        mi_LineWidth = tmpVarItem.LineWidth

        mi_PointShape = tmpVarItem.PointShape
        mi_PointSize = tmpVarItem.PointSize
        'point fill color
        mobj_PointFillStartColor = tmpVarItem.PointFillStartColor
        mobj_PointFillEndColor = tmpVarItem.PointFillEndColor
        mi_PointGradientMode = tmpVarItem.PointGradientMode
        'point border width & color
        mi_PointBorderWidth = tmpVarItem.PointBorderWidth
        mobj_PointBorderColor = tmpVarItem.PointBorderColor
        'point shadow
        mi_PointShadowWidth = tmpVarItem.PointShadowWidth

        ' A line width of zero or less still gets a one pixel pen. Line drawing itself is skipped
        ' later by the mi_LineWidth > 0 tests.
        If mi_LineWidth > 0 Then
            mi_PenWidth = mi_LineWidth
        Else
            mi_PenWidth = 1
        End If

        ' The fill brush, line pen, marker border pen and a translucent black shadow pen are
        ' created once per call and disposed after the loop.
        tmpSolidBrush = New SolidBrush(mobj_PointFillStartColor)

        tmpPen = New Pen(mobj_LineColor, mi_PenWidth)

        tmpBorderPen = New Pen(mobj_PointBorderColor, mi_PointBorderWidth)

        tmpShadowBorderPen = New Pen(Color.FromArgb(96, Color.Black), mi_PointBorderWidth)

        tmpVarItem = Nothing

        ' The set point becomes the vertical baseline that area fills and bars grow from. Example:
        ' draw area Left 200 and Width 200, display 0 to 100, set point 25, not inverted: X = 400
        ' - 75*200/100 = 250. Inverted, it is measured from the left and gives 350. Values off the
        ' scale are clamped to the area edges.
        If mb_Invert = False Then

            mi_SetPointX = CInt(msr_drawArea.Right - ((md_MaxValue - md_SetPointValue) * msr_drawArea.Width / md_Range))
        Else
            mi_SetPointX = CInt(msr_drawArea.Left + ((md_MaxValue - md_SetPointValue) * msr_drawArea.Width / md_Range))
        End If

        If mi_SetPointX < msr_drawArea.Left Then
            mi_SetPointX = msr_drawArea.Left
        End If

        If mi_SetPointX > msr_drawArea.Right Then
            mi_SetPointX = msr_drawArea.Right
        End If

        ' When bBrokenVar is False, bLastPtBroken stays False and every segment is joined. When it
        ' is True, each previous sample is checked with IsBrokenX.
        bBrokenVar = IsBrokenVar(nVarID)

        ' After this call the loop reads mi_MinBufIndex, mi_MaxBufIndex and mi_BufOffset.
        GetMinMaxBufIndex(nVarID)

        ' Each pass pairs the sample at slot mi_BufOffset + i with the one before it, so each
        ' segment runs from the previous sample to the current one. The first pass has no previous
        ' sample and draws only a start dot, a marker or a bar.
        For i = mi_MinBufIndex To mi_MaxBufIndex

            ' Slots wrap once around the ring. With m_BufferSize 100, offset 95 and i 10, the
            ' previous sample index is 104 and is read from slot 4.
            mi_tmpBufIndex2 = mi_BufOffset + i - 1

            If mi_tmpBufIndex2 > m_BufferSize - 1 Then
                mi_tmpBufIndex2 = mi_tmpBufIndex2 - m_BufferSize
            End If

            ' Previous sample values are loaded only after the first pass. On the first pass
            ' bLastInArea, bSpansArea and bLastPtBroken keep their initial False, so only
            ' bCurInArea can select that sample.
            If i > mi_MinBufIndex Then

                If m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                    md_LastXData = mi_XDataBuf(mi_tmpBufIndex2, nVarID)
                Else
                    md_LastXData = MyLog10(mi_XDataBuf(mi_tmpBufIndex2, nVarID))
                End If

                If mi_DataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                    md_LastYData = mi_YDataBuf(mi_tmpBufIndex2, nVarID)
                Else
                    md_LastYData = MyLog10(mi_YDataBuf(mi_tmpBufIndex2, nVarID))
                End If

                ' This is True when the previous sample lies inside the displayed X range, and
                ' bCurInArea is the same test for the current sample. bSpansArea catches a
                ' segment whose two ends lie beyond opposite limits. A segment is drawn when
                ' any of the three holds.
                bLastInArea = md_LastXData >= nXDispMin And md_LastXData <= nXDispMax

                If bBrokenVar = True Then
                    ' Brokenness is tested on the raw buffered X, not on its log value.
                    bLastPtBroken = IsBrokenX(mi_XDataBuf(mi_tmpBufIndex2, nVarID))
                End If

            End If

            mi_tmpBufIndex = mi_BufOffset + i

            If mi_tmpBufIndex > m_BufferSize - 1 Then
                mi_tmpBufIndex = mi_tmpBufIndex - m_BufferSize
            End If

            If m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                md_CurrentXData = mi_XDataBuf(mi_tmpBufIndex, nVarID)
            Else
                md_CurrentXData = MyLog10(mi_XDataBuf(mi_tmpBufIndex, nVarID))
            End If

            If mi_DataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                md_CurrentYData = mi_YDataBuf(mi_tmpBufIndex, nVarID)
            Else
                md_CurrentYData = MyLog10(mi_YDataBuf(mi_tmpBufIndex, nVarID))
            End If

            bCurInArea = md_CurrentXData >= nXDispMin And md_CurrentXData <= nXDispMax

            If i > mi_MinBufIndex Then
                bSpansArea = md_LastXData < nXDispMin And md_CurrentXData > nXDispMax _
                            Or md_CurrentXData < nXDispMin And md_LastXData > nXDispMax
            End If

            If bLastInArea Or bCurInArea Or bSpansArea Then

                If i > mi_MinBufIndex Then
                    ' X maps to vertical pixels. With eToLeft, nXDispMax sits at the bottom edge;
                    ' otherwise it sits at the top. Example: draw area Top 0 and Height 300,
                    ' display 0 to 60, X 40: eToLeft gives 300 - 300*20/60 = 200, and the other
                    ' direction gives 100.
                    If m_Direction = XTickDirection.eToLeft Then
                        mi_LastTmpY = CInt(msr_drawArea.Bottom - (msr_drawArea.Height * (nXDispMax - md_LastXData) / nXRange))
                    Else
                        mi_LastTmpY = CInt(msr_drawArea.Top + (msr_drawArea.Height * (nXDispMax - md_LastXData) / nXRange))
                    End If

                    ' Y values map across the draw area. Not inverted, md_MaxValue sits at the
                    ' right edge; inverted, it sits at the left. These positions are not clamped,
                    ' so only the clip band limits what shows.
                    If mb_Invert = False Then
                        mi_LastTmpX = CInt(msr_drawArea.Right - (msr_drawArea.Width * (md_MaxValue - md_LastYData) / md_Range))
                    Else
                        mi_LastTmpX = CInt(msr_drawArea.Left + (msr_drawArea.Width * (md_MaxValue - md_LastYData) / md_Range))
                    End If
                End If

                ' last x > max,current < min, can not get value from buffer
                If m_Direction = XTickDirection.eToLeft Then
                    mi_tmpY = CInt(msr_drawArea.Bottom - (msr_drawArea.Height * (nXDispMax - md_CurrentXData) / nXRange))
                Else
                    mi_tmpY = CInt(msr_drawArea.Top + (msr_drawArea.Height * (nXDispMax - md_CurrentXData) / nXRange))
                End If

                If mb_Invert = False Then
                    mi_tmpX = CInt(msr_drawArea.Right - (msr_drawArea.Width * (md_MaxValue - md_CurrentYData) / md_Range))
                Else
                    mi_tmpX = CInt(msr_drawArea.Left + (msr_drawArea.Width * (md_MaxValue - md_CurrentYData) / md_Range))
                End If

                Select Case mi_GraphType

                    Case GraphType.DOT

                        ' In DOT mode the first sample gets a square dot the size of the line
                        ' width, so a lone sample stays visible. It also gets its marker when a
                        ' shape is set.
                        If i = mi_MinBufIndex Then

                            If mi_LineWidth > 0 Then
                                DrawPoint(g, 1, mi_LineWidth, mobj_LineColor, mobj_LineColor, 0, 0, mobj_LineColor, mi_tmpX, mi_tmpY)
                            End If

                            If mi_PointShape > 0 Then
                                If mi_PointShadowWidth > 0 Then
                                    ' The shadow is the same marker in translucent black, shifted
                                    ' down and right by the shadow width. It is drawn first so the
                                    ' marker covers it.
                                    DrawPoint(g, mi_PointShape, mi_PointSize, Color.FromArgb(96, Color.Black), Color.FromArgb(96, Color.Black), 0, mi_PointBorderWidth, Color.FromArgb(96, Color.Black), mi_tmpX + mi_PointShadowWidth, mi_tmpY + mi_PointShadowWidth)
                                End If
                                DrawPoint(g, mi_PointShape, mi_PointSize, mobj_PointFillStartColor, mobj_PointFillEndColor, mi_PointGradientMode, mi_PointBorderWidth, mobj_PointBorderColor, mi_tmpX, mi_tmpY)
                            End If

                        Else

                            ' draw area is not broken
                            If bLastPtBroken = False And mb_AreaFill = True Then


                                ' The fill is a quadrilateral between the set point baseline and
                                ' the segment. It runs from the baseline at the previous row to
                                ' the previous X, then to the current X and current row, and back
                                ' to the baseline.
                                mo_PolyPts(0).Y = mi_LastTmpY
                                mo_PolyPts(0).X = mi_SetPointX
                                mo_PolyPts(1).Y = mi_LastTmpY
                                mo_PolyPts(1).X = mi_LastTmpX
                                mo_PolyPts(2).Y = mi_tmpY
                                mo_PolyPts(2).X = mi_tmpX
                                mo_PolyPts(3).Y = mi_tmpY
                                mo_PolyPts(3).X = mi_SetPointX
                                ' The fill is skipped when both segment ends lie on the baseline,
                                ' where the polygon has no area.
                                If Not (mo_PolyPts(1).X = mo_PolyPts(0).X) Or Not (mo_PolyPts(2).X = mo_PolyPts(0).X) Then
                                    If mi_PointGradientMode = PointGradientMode.NONE Then
                                        g.FillPolygon(tmpSolidBrush, mo_PolyPts)
                                    Else
                                        tmpGraphPath.AddPolygon(mo_PolyPts)
                                        tmpRectangle = Rectangle.Truncate(tmpGraphPath.GetBounds)
                                        ' With gradient mode 1 the gradient rectangle is widened
                                        ' to the whole draw area. Every segment's fill then
                                        ' samples one shared gradient instead of restarting per
                                        ' polygon.
                                        If mi_PointGradientMode = 1 Then
                                            tmpRectangle.X = msr_drawArea.Left
                                            tmpRectangle.Width = msr_drawArea.Width
                                        End If
                                        DrawGradientPath(g, tmpGraphPath, tmpRectangle, mobj_PointFillStartColor, mobj_PointFillEndColor, mi_PointGradientMode)
                                        ' Reset empties the shared path so the next AddPolygon
                                        ' starts fresh.
                                        tmpGraphPath.Reset()
                                    End If
                                End If
                            End If


                            If bLastPtBroken = False And mi_LineWidth > 0 Then
                                ' A segment whose ends round to the same pixel is not drawn.
                                If Not mi_LastTmpX = mi_tmpX Or Not mi_LastTmpY = mi_tmpY Then
                                    g.DrawLine(tmpPen, mi_LastTmpX, mi_LastTmpY, mi_tmpX, mi_tmpY)
                                End If
                            End If

                            ' Both end markers are drawn on each pass. Redrawing the previous one
                            ' keeps it on top of the fill and line just painted for this segment.
                            If mi_PointShape > 0 Then
                                If mi_PointShadowWidth > 0 Then
                                    DrawPoint(g, mi_PointShape, mi_PointSize, Color.FromArgb(96, Color.Black), Color.FromArgb(96, Color.Black), 0, mi_PointBorderWidth, Color.FromArgb(96, Color.Black), mi_LastTmpX + mi_PointShadowWidth, mi_LastTmpY + mi_PointShadowWidth)
                                    DrawPoint(g, mi_PointShape, mi_PointSize, Color.FromArgb(96, Color.Black), Color.FromArgb(96, Color.Black), 0, mi_PointBorderWidth, Color.FromArgb(96, Color.Black), mi_tmpX + mi_PointShadowWidth, mi_tmpY + mi_PointShadowWidth)
                                End If
                                DrawPoint(g, mi_PointShape, mi_PointSize, mobj_PointFillStartColor, mobj_PointFillEndColor, mi_PointGradientMode, mi_PointBorderWidth, mobj_PointBorderColor, mi_LastTmpX, mi_LastTmpY)
                                DrawPoint(g, mi_PointShape, mi_PointSize, mobj_PointFillStartColor, mobj_PointFillEndColor, mi_PointGradientMode, mi_PointBorderWidth, mobj_PointBorderColor, mi_tmpX, mi_tmpY)
                            End If

                        End If

                        Exit Select

                    Case GraphType.STEP

                        If i = mi_MinBufIndex Then

                            If mi_LineWidth > 0 Then
                                DrawPoint(g, 1, mi_LineWidth, mobj_LineColor, mobj_LineColor, 0, 0, mobj_LineColor, mi_tmpX, mi_tmpY)
                            End If

                        Else

                            ' In STEP mode the previous value is held from the previous row down
                            ' to the current row, so the fill uses the previous X at both rows.
                            ' The fill is skipped when that X is on the baseline.
                            If bLastPtBroken = False And mb_AreaFill = True Then

                                mo_PolyPts(0).Y = mi_LastTmpY
                                mo_PolyPts(0).X = mi_SetPointX
                                mo_PolyPts(1).Y = mo_PolyPts(0).Y
                                mo_PolyPts(1).X = mi_LastTmpX
                                mo_PolyPts(2).Y = mi_tmpY
                                mo_PolyPts(2).X = mi_LastTmpX
                                mo_PolyPts(3).Y = mo_PolyPts(2).Y
                                mo_PolyPts(3).X = mi_SetPointX
                                If Not mo_PolyPts(1).X = mo_PolyPts(0).X Then
                                    If mi_PointGradientMode = PointGradientMode.NONE Then
                                        g.FillPolygon(tmpSolidBrush, mo_PolyPts)
                                    Else
                                        tmpGraphPath.AddPolygon(mo_PolyPts)
                                        tmpRectangle = Rectangle.Truncate(tmpGraphPath.GetBounds)
                                        If mi_PointGradientMode = 1 Then
                                            tmpRectangle.X = msr_drawArea.Left
                                            tmpRectangle.Width = msr_drawArea.Width
                                        End If
                                        DrawGradientPath(g, tmpGraphPath, tmpRectangle, mobj_PointFillStartColor, mobj_PointFillEndColor, mi_PointGradientMode)
                                        tmpGraphPath.Reset()
                                    End If
                                End If
                            End If

                            If bLastPtBroken = False And mi_LineWidth > 0 Then
                                If Not mi_LastTmpX = mi_tmpX Or Not mi_LastTmpY = mi_tmpY Then
                                    ' The step line runs along the previous X to the current row,
                                    ' then across to the current X.
                                    g.DrawLine(tmpPen, mi_LastTmpX, mi_LastTmpY, mi_LastTmpX, mi_tmpY)
                                    g.DrawLine(tmpPen, mi_LastTmpX, mi_tmpY, mi_tmpX, mi_tmpY)
                                End If
                            End If
                        End If

                        Exit Select

                    Case GraphType.DOTLINE

                        ' DOTLINE treats each raw Y as on or off. Zero puts the point 10 pixels
                        ' inside the left edge; anything else puts it 10 pixels inside the right
                        ' edge; inversion swaps the two. Scale limits and log conversion have no
                        ' effect here. The whole case, first dot included, is skipped for a broken
                        ' previous sample or a zero line width.
                        If bLastPtBroken = False And mi_LineWidth > 0 Then

                            If mi_YDataBuf(mi_tmpBufIndex, nVarID) = 0 Then

                                mi_tmpX = msr_drawArea.Left + 10

                                If mb_Invert = True Then
                                    mi_tmpX = msr_drawArea.Right - 10
                                End If

                            Else

                                mi_tmpX = msr_drawArea.Right - 10

                                If mb_Invert = True Then
                                    mi_tmpX = msr_drawArea.Left + 10
                                End If
                            End If

                            If i = mi_MinBufIndex Then

                                DrawPoint(g, 1, mi_LineWidth, mobj_LineColor, mobj_LineColor, 0, 0, mobj_LineColor, mi_tmpX, mi_tmpY)

                            Else

                                If mi_YDataBuf(mi_tmpBufIndex2, nVarID) = 0 Then

                                    mi_LastTmpX = msr_drawArea.Left + 10

                                    If mb_Invert = True Then
                                        mi_LastTmpX = msr_drawArea.Right - 10
                                    End If
                                Else

                                    mi_LastTmpX = msr_drawArea.Right - 10

                                    If mb_Invert = True Then
                                        mi_LastTmpX = msr_drawArea.Left + 10
                                    End If
                                End If


                                If Not mi_LastTmpX = mi_tmpX Or Not mi_LastTmpY = mi_tmpY Then

                                    ' Equal X gives a straight line. A change of state is drawn as
                                    ' a vertical run at the old level, then a horizontal jump.
                                    If mi_tmpX = mi_LastTmpX Then
                                        g.DrawLine(tmpPen, mi_LastTmpX, mi_LastTmpY, mi_tmpX, mi_tmpY)
                                    Else
                                        g.DrawLine(tmpPen, mi_LastTmpX, mi_LastTmpY, mi_LastTmpX, mi_tmpY)
                                        g.DrawLine(tmpPen, mi_LastTmpX, mi_tmpY, mi_tmpX, mi_tmpY)
                                    End If
                                End If
                            End If

                        End If

                        Exit Select

                    Case GraphType.BAR

                        ' A bar is mi_PointSize thick, centered on the sample row, and runs from
                        ' the baseline to the sample X. Example: row 200, size 6, baseline 250, X
                        ' 320 give corners (250,197) and (320,203). Points 1 and 3 repeat points 0
                        ' and 2, so GetRectByPt receives the two opposite corners.
                        mo_PolyPts(0).Y = CInt(mi_tmpY - (mi_PointSize / 2))
                        mo_PolyPts(0).X = mi_SetPointX
                        mo_PolyPts(2).Y = mo_PolyPts(0).Y + mi_PointSize
                        mo_PolyPts(2).X = mi_tmpX
                        mo_PolyPts(1) = mo_PolyPts(0)
                        mo_PolyPts(3) = mo_PolyPts(2)

                        ' A bar of zero length, with its value on the baseline, is not filled, but
                        ' the connecting line below can still be drawn.
                        If Not (mo_PolyPts(2).X = mo_PolyPts(0).X) Then

                            tmpRectangle = GetRectByPt(mo_PolyPts)
                            If mi_PointGradientMode = PointGradientMode.NONE Then
                                g.FillRectangle(tmpSolidBrush, tmpRectangle)
                                If mi_PointBorderWidth > 0 Then
                                    g.DrawRectangle(tmpBorderPen, tmpRectangle)
                                End If
                            Else

                                ' The bar shadow is drawn only in the gradient branch. It is
                                ' offset by the shadow width and outlined with the translucent pen
                                ' when a border width is set.
                                If mi_PointShadowWidth > 0 Then
                                    tmpShadowRect = tmpRectangle
                                    tmpShadowRect.X = tmpRectangle.X + mi_PointShadowWidth
                                    tmpShadowRect.Y = tmpRectangle.Y + mi_PointShadowWidth
                                    tmpGraphPath.AddRectangle(tmpShadowRect)
                                    DrawGradientPath(g, tmpGraphPath, tmpShadowRect, Color.FromArgb(96, Color.Black), Color.FromArgb(96, Color.Black), 0)
                                    If mi_PointBorderWidth > 0 Then
                                        g.DrawPath(tmpShadowBorderPen, tmpGraphPath)
                                    End If
                                    tmpGraphPath.Reset()
                                End If

                                tmpGraphPath.AddRectangle(tmpRectangle)
                                ' In mode 1 the start and end colors are swapped for bars on the
                                ' right of the baseline, so the gradient's direction depends on
                                ' which way the bar grows.
                                If mi_PointGradientMode = 1 Then
                                    If mo_PolyPts(2).X < mo_PolyPts(0).X Then
                                        DrawGradientPath(g, tmpGraphPath, tmpRectangle, mobj_PointFillStartColor, mobj_PointFillEndColor, mi_PointGradientMode)
                                    Else
                                        DrawGradientPath(g, tmpGraphPath, tmpRectangle, mobj_PointFillEndColor, mobj_PointFillStartColor, mi_PointGradientMode)
                                    End If

                                Else
                                    DrawGradientPath(g, tmpGraphPath, tmpRectangle, mobj_PointFillStartColor, mobj_PointFillEndColor, mi_PointGradientMode)
                                End If
                                If mi_PointBorderWidth > 0 Then
                                    g.DrawPath(tmpBorderPen, tmpGraphPath)
                                End If
                                tmpGraphPath.Reset()
                            End If
                        End If
                        ' After the first sample, consecutive bar tips are joined by a line when
                        ' the line width is positive.
                        If i > mi_MinBufIndex Then
                            If bLastPtBroken = False And mi_LineWidth > 0 Then
                                If Not mi_LastTmpX = mi_tmpX Or Not mi_LastTmpY = mi_tmpY Then
                                    g.DrawLine(tmpPen, mi_LastTmpX, mi_LastTmpY, mi_tmpX, mi_tmpY)
                                End If
                            End If
                        End If
                        Exit Select

                    Case Else

                        Exit Select

                End Select

            End If  'x is not in display area

        Next

        ' The clip is removed so later painting on g is not confined to this variable's band.
        g.ResetClip()

        If Not tmpGraphPath Is Nothing Then
            tmpGraphPath.Dispose()
            tmpGraphPath = Nothing
        End If

        If Not tmpSolidBrush Is Nothing Then
            tmpSolidBrush.Dispose()
            tmpSolidBrush = Nothing
        End If

        If Not tmpPen Is Nothing Then
            tmpPen.Dispose()
            tmpPen = Nothing
        End If

        If Not tmpBorderPen Is Nothing Then
            tmpBorderPen.Dispose()
            tmpBorderPen = Nothing
        End If

        If Not tmpShadowBorderPen Is Nothing Then
            tmpShadowBorderPen.Dispose()
            tmpShadowBorderPen = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Draws one marker centered on X, Y inside the square mr_Point, a class field it overwrites on
    ''' each call. Shape 1 is a square, 2 a circle, 3 a diamond, 4 a plus and 5 an X; other values
    ''' draw nothing. CInt rounds halves to even, so size 5 gives an offset of 2, and X 100 gives
    ''' left 98 and width 5.
    ''' </summary>
    Private Sub DrawPoint(ByVal g As Graphics, _
                          ByVal nPointShape As Integer, _
                          ByVal nPointSize As Integer, _
                          ByVal nStartColor As Color, _
                          ByVal nEndColor As Color, _
                          ByVal nGradientMode As Integer, _
                          ByVal nPointBorderWidth As Integer, _
                          ByVal nPointBorderColor As Color, _
                          ByVal X As Integer, _
                          ByVal Y As Integer)

        Dim tmpBorderPen As New Pen(nPointBorderColor, nPointBorderWidth)
        Dim tmpStartColor As New SolidBrush(nStartColor)

        mr_Point.X = X - CInt(nPointSize / 2)
        mr_Point.Y = Y - CInt(nPointSize / 2)
        mr_Point.Width = nPointSize
        mr_Point.Height = nPointSize

        ' Gradient fills apply only to shapes 1 to 3. Shapes above 3 always take this solid
        ' branch, and mode 0 means a solid fill in the start color.
        If nGradientMode = 0 Or nPointShape > 3 Then

            Select Case nPointShape

                Case 1
                    g.FillRectangle(tmpStartColor, mr_Point)
                    If nPointBorderWidth > 0 Then
                        g.DrawRectangle(tmpBorderPen, mr_Point)
                    End If

                Case 2
                    g.FillEllipse(tmpStartColor, mr_Point)
                    If nPointBorderWidth > 0 Then
                        g.DrawEllipse(tmpBorderPen, mr_Point)
                    End If
                Case 3, 4
                    ' The diamond's corners are the midpoints of the square's sides. Shape 4 joins
                    ' opposite corners into a plus drawn with the border pen, so its color and
                    ' width come from the border arguments, as they do for shape 5.
                    Static mo_PointPts(3) As Drawing.Point

                    mo_PointPts(0).X = mr_Point.X
                    mo_PointPts(0).Y = Y
                    mo_PointPts(1).X = X
                    mo_PointPts(1).Y = mr_Point.Y
                    mo_PointPts(2).X = mr_Point.Right
                    mo_PointPts(2).Y = Y
                    mo_PointPts(3).X = X
                    mo_PointPts(3).Y = mr_Point.Bottom

                    If nPointShape = 3 Then
                        g.FillPolygon(tmpStartColor, mo_PointPts)
                        If nPointBorderWidth > 0 Then
                            g.DrawPolygon(tmpBorderPen, mo_PointPts)
                        End If
                    ElseIf nPointShape = 4 Then
                        g.DrawLine(tmpBorderPen, mo_PointPts(0), mo_PointPts(2))
                        g.DrawLine(tmpBorderPen, mo_PointPts(1), mo_PointPts(3))
                    End If


                    Exit Select

                Case 5
                    g.DrawLine(tmpBorderPen, mr_Point.X, mr_Point.Y, mr_Point.Right, mr_Point.Bottom)
                    g.DrawLine(tmpBorderPen, mr_Point.X, mr_Point.Bottom, mr_Point.Right, mr_Point.Top)
                Case Else
            End Select

        Else
            ' A shape outside 1 to 3 that reaches this branch leaves the path empty, so its fill
            ' and border draw nothing visible.
            Dim tmpGraphPath As New GraphicsPath

            Select Case nPointShape
                Case 1
                    tmpGraphPath.AddRectangle(mr_Point)

                Case 2
                    tmpGraphPath.AddEllipse(mr_Point)
                Case 3
                    Dim tmpPoint(3) As Drawing.Point

                    tmpPoint(0).X = mr_Point.X
                    tmpPoint(0).Y = Y
                    tmpPoint(1).X = X
                    tmpPoint(1).Y = mr_Point.Y
                    tmpPoint(2).X = mr_Point.Right
                    tmpPoint(2).Y = Y
                    tmpPoint(3).X = X
                    tmpPoint(3).Y = mr_Point.Bottom


                    tmpGraphPath.AddPolygon(tmpPoint)

                Case Else
            End Select
            ' The gradient is laid over the square mr_Point, and the border is traced along the
            ' shape's path.
            DrawGradientPath(g, tmpGraphPath, mr_Point, nStartColor, nEndColor, nGradientMode)

            If nPointBorderWidth > 0 Then
                g.DrawPath(tmpBorderPen, tmpGraphPath)
            End If

            If Not tmpGraphPath Is Nothing Then
                tmpGraphPath.Dispose()
                tmpGraphPath = Nothing
            End If

        End If

        If Not tmpBorderPen Is Nothing Then
            tmpBorderPen.Dispose()
            tmpBorderPen = Nothing
        End If

        If Not tmpStartColor Is Nothing Then
            tmpStartColor.Dispose()
            tmpStartColor = Nothing
        End If
    End Sub

#End Region

#Region "Trend comm"

    ''' <summary>
    ''' Stores one candle sample (date, open, close, max and min) and its X in the variable's column
    ''' of the ring buffers. While m_Pause is False it writes the live buffers. While paused it
    ''' writes the separate tmp buffers, which have their own index, full flag and X maximum, so the
    ''' display is not changed. LastX is updated in both cases.
    ''' </summary>
    Private Sub SaveCandleDataToBuf(ByVal nVarID As Integer, _
                                    ByVal nXData As Double, _
                                    ByVal nXDate As DateTime, _
                                    ByVal nOpen As Double, _
                                    ByVal nClose As Double, _
                                    ByVal nMax As Double, _
                                    ByVal nMin As Double)

        Dim tmpVar As VarItem

        tmpVar = m_Vars(nVarID)

        If Not m_Pause Then

            ' The index wraps before the write. It can stand at m_BufferSize after the last slot
            ' is filled; the next sample then resets it to 0 and marks the buffer full. Example:
            ' size 100 and index 100 write slot 0 and leave the index at 1.
            If tmpVar.m_BufIndex >= m_BufferSize Then
                tmpVar.m_IsBufferFull = True
                tmpVar.m_BufIndex = 0
            End If

            mi_CandleXDateBuf(tmpVar.m_BufIndex, nVarID) = nXDate
            mi_CandleOpenBuf(tmpVar.m_BufIndex, nVarID) = nOpen
            mi_CandleCloseBuf(tmpVar.m_BufIndex, nVarID) = nClose
            mi_CandleMaxBuf(tmpVar.m_BufIndex, nVarID) = nMax
            mi_CandleMinBuf(tmpVar.m_BufIndex, nVarID) = nMin

            mi_XDataBuf(tmpVar.m_BufIndex, nVarID) = nXData

            tmpVar.LastX = nXData

            tmpVar.m_BufIndex = tmpVar.m_BufIndex + 1

            ' A new X maximum updates m_XMax and calls X_Convert(True). Smaller or repeated X
            ' values leave it unchanged.
            If nXData > m_XMax Then
                m_XMax = nXData
                X_Convert(True)
            End If

        Else

            If tmpVar.m_tmpBufIndex >= m_BufferSize Then
                tmpVar.m_tmpIsBufferFull = True
                tmpVar.m_tmpBufIndex = 0
            End If

            mi_tmpCandleXDateBuf(tmpVar.m_tmpBufIndex, nVarID) = nXDate
            mi_tmpCandleOpenBuf(tmpVar.m_tmpBufIndex, nVarID) = nOpen
            mi_tmpCandleCloseBuf(tmpVar.m_tmpBufIndex, nVarID) = nClose
            mi_tmpCandleMaxBuf(tmpVar.m_tmpBufIndex, nVarID) = nMax
            mi_tmpCandleMinBuf(tmpVar.m_tmpBufIndex, nVarID) = nMin

            mi_tmpXDataBuf(tmpVar.m_tmpBufIndex, nVarID) = nXData

            tmpVar.LastX = nXData

            tmpVar.m_tmpBufIndex = tmpVar.m_tmpBufIndex + 1

            ' Samples received while paused only raise mi_tmpXMax; X_Convert is not called.
            If nXData > mi_tmpXMax Then
                mi_tmpXMax = nXData
            End If
        End If

        tmpVar = Nothing
    End Sub

    ''' <summary>
    ''' Buffers an X/Y pair the same way SaveCandleDataToBuf buffers a candle, into the XY buffers
    ''' that VShowXYDataSingle and PrintDigital read.
    ''' </summary>
    Private Sub SaveDataToBuf(ByVal nVarID As Integer, _
                              ByVal nXData As Double, _
                              ByVal nYData As Double)

        Dim tmpVar As VarItem

        tmpVar = m_Vars(nVarID)

        If Not m_Pause Then

            ' The same wrap-before-write rule applies as for candles: the index at m_BufferSize
            ' sends this sample to slot 0 and marks the buffer full.
            If tmpVar.m_BufIndex >= m_BufferSize Then
                tmpVar.m_IsBufferFull = True
                tmpVar.m_BufIndex = 0
            End If

            mi_YDataBuf(tmpVar.m_BufIndex, nVarID) = nYData
            mi_XDataBuf(tmpVar.m_BufIndex, nVarID) = nXData


            tmpVar.LastX = nXData

            tmpVar.m_BufIndex = tmpVar.m_BufIndex + 1

            If nXData > m_XMax Then
                m_XMax = nXData
                X_Convert(True)
            End If
        Else

            If tmpVar.m_tmpBufIndex >= m_BufferSize Then
                tmpVar.m_tmpIsBufferFull = True
                tmpVar.m_tmpBufIndex = 0
            End If

            mi_tmpYDataBuf(tmpVar.m_tmpBufIndex, nVarID) = nYData
            mi_tmpXDataBuf(tmpVar.m_tmpBufIndex, nVarID) = nXData

            tmpVar.LastX = nXData

            tmpVar.m_tmpBufIndex = tmpVar.m_tmpBufIndex + 1

            If nXData > mi_tmpXMax Then
                mi_tmpXMax = nXData
            End If

        End If

        tmpVar = Nothing
    End Sub

    ''' <summary>
    ''' Moves the displayed X window to follow the slider while keeping its width. Once
    ''' GetIsVarBufferFull reports True, the minimum is first reset from GetXMin and X_Convert(True)
    ''' runs.
    ''' </summary>
    Private Sub SetUpdateXDisplay()

        If GetIsVarBufferFull() Then
            m_XMin = GetXMin()
            X_Convert(True)
        End If

        Static tmpXRange As Double
        Static tmpTrackRect As Rectangle

        ' The current window width is saved before the maximum is recomputed, and the new minimum
        ' is derived from it.
        tmpXRange = mi_XDisplayMax - mi_XDisplayMin

        tmpTrackRect = m_Tracks(m_Tracks.Count - 1).Rect
        ' Data fed before the first paint finds the tracks and sliders not yet laid out; they are
        ' laid out here as a paint would, or the window below would divide by a zero width.
        If tmpTrackRect.IsEmpty Then ResizeFunction() : tmpTrackRect = m_Tracks(m_Tracks.Count - 1).Rect

        ' The display maximum comes from the slider center's distance from the end of the last
        ' track. Example, horizontal eToLeft: mi_XMin 0, mi_XMax 100, track Right 400 and Width
        ' 400, right slider center at 300 give 100 - 100*100/400 = 75. The vertical cases use
        ' heights and the track's bottom or top.
        If m_Orientation = XAxisDirection.eHorizontal Then
            If m_Direction = XTickDirection.eToLeft Then
                mi_XDisplayMax = mi_XMax - ((mi_XMax - mi_XMin) * (tmpTrackRect.Right - (mi_RightSldDblLeft + mi_rcRightSld.Width / 2)) / tmpTrackRect.Width)
            Else
                mi_XDisplayMax = mi_XMax - ((mi_XMax - mi_XMin) * (mi_LeftSldDblLeft + mi_rcLeftSld.Width / 2 - tmpTrackRect.Left) / tmpTrackRect.Width)
            End If
        Else
            If m_Direction = XTickDirection.eToLeft Then
                mi_XDisplayMax = mi_XMax - ((mi_XMax - mi_XMin) * (tmpTrackRect.Bottom - (mi_RightSldDblTop + mi_rcRightSld.Height / 2)) / tmpTrackRect.Height)
            Else
                mi_XDisplayMax = mi_XMax - ((mi_XMax - mi_XMin) * (mi_LeftSldDblTop + mi_rcLeftSld.Height / 2 - tmpTrackRect.Top) / tmpTrackRect.Height)
            End If
        End If

        ' The maximum never passes mi_XMax. If the maximum minus the width falls below mi_XMin,
        ' the minimum is raised, which narrows the window, and the next call keeps that narrower
        ' width.
        If mi_XDisplayMax > mi_XMax Then
            mi_XDisplayMax = mi_XMax
        End If

        mi_XDisplayMin = mi_XDisplayMax - tmpXRange

        If mi_XDisplayMin < mi_XMin Then
            mi_XDisplayMin = mi_XMin
        End If

    End Sub

    ''' <summary>
    ''' For each variable, draws its current value as text centered on DigitalX and DigitalY, which
    ''' are fractions of the control's width and height. Example: DigitalX 0.5, width 400 and text
    ''' 40 pixels wide give a left edge of 180. The loop counter is the class field mi_i.
    ''' </summary>
    Private Sub PrintDigital(ByVal g As Graphics)
        Dim tmpBrush As SolidBrush
        Dim tmpVarItem As VarItem
        Static tmpBufIndex As Integer
        Static tmpCurrentValue As Double

        With Me
            For .mi_i = 0 To .m_Vars.Count - 1

                tmpBufIndex = GetDispLatestBufIndex(.mi_i)

                tmpVarItem = .m_Vars(.mi_i)

                ' With no Y buffer allocated the readout shows 0; otherwise it shows the value at
                ' GetDispLatestBufIndex for that variable.
                If mi_YDataBuf Is Nothing Then
                    tmpCurrentValue = 0
                Else
                    tmpCurrentValue = mi_YDataBuf(tmpBufIndex, .mi_i)
                End If


                ' DOTLINE values are on or off and are shown with no decimals; other graph types
                ' use m_DigitalFormat.
                If tmpVarItem.GraphType = GraphType.DOTLINE Then
                    ms_DigitalText = Format(tmpCurrentValue, "#0")
                Else
                    ms_DigitalText = Format(tmpCurrentValue, m_DigitalFormat)
                End If


                mi_DigitalX = tmpVarItem.DigitalX * .Width - g.MeasureString(ms_DigitalText, m_DigitalFont).Width / 2
                mi_DigitalY = tmpVarItem.DigitalY * .Height - g.MeasureString(ms_DigitalText, m_DigitalFont).Height / 2
                ' A brush is made for each variable and disposed right after its text is drawn.
                tmpBrush = New SolidBrush(tmpVarItem.DigitalColor)
                g.DrawString(ms_DigitalText, m_DigitalFont, tmpBrush, mi_DigitalX, mi_DigitalY)

                If Not tmpBrush Is Nothing Then
                    tmpBrush.Dispose()
                    tmpBrush = Nothing
                End If

                tmpVarItem = Nothing

            Next
        End With

    End Sub

    ''' <summary>
    ''' Recomputes the layout in order: track rectangles first, then sliders placed from the last
    ''' track's rectangle, then SetXDisplaySld. With no tracks it returns early, because
    ''' LocateXSlider reads the last track.
    ''' </summary>
    Private Sub ResizeFunction()

        If m_Tracks.Count = 0 Then
            Exit Sub
        End If

        SetTrackRects()

        LocateXSlider()

        SetXDisplaySld()
    End Sub

    ''' <summary>
    ''' Builds the plotting area from m_AreaLeft, m_AreaWidth, m_AreaTop and m_AreaHeight as
    ''' fractions of the control's size, then gives each track a slice of it by its StartPos and
    ''' StopPos fractions.
    ''' </summary>
    Private Sub SetTrackRects()

        Dim tmpTrack As TrackItem
        Dim tmpArea As Rectangle
        Dim tmpRectangle As Rectangle

        tmpArea.X = CInt(Me.Width * m_AreaLeft)
        tmpArea.Width = CInt(Me.Width * m_AreaWidth)
        tmpArea.Y = CInt(Me.Height * m_AreaTop)
        tmpArea.Height = CInt(Me.Height * m_AreaHeight)

        ' Horizontal tracks are stacked from the top and take the full width. Example: area Y 50
        ' and Height 400 with StartPos 0.25 and StopPos 0.5 give Y 150 and Height 100. Vertical
        ' tracks sit side by side, measured from the right edge: area Right 500 and Width 400 with
        ' StartPos 0 and StopPos 0.5 give X 300 and Width 200.
        If m_Orientation = XAxisDirection.eHorizontal Then
            For Each tmpTrack In m_Tracks

                tmpRectangle.X = tmpArea.Left
                tmpRectangle.Width = tmpArea.Width

                tmpRectangle.Y = CInt(tmpArea.Y + (tmpArea.Height * tmpTrack.StartPos))
                tmpRectangle.Height = CInt(tmpArea.Y + (tmpArea.Height * tmpTrack.StopPos)) - tmpRectangle.Y

                tmpTrack.Rect = tmpRectangle
            Next
        Else
            For Each tmpTrack In m_Tracks

                tmpRectangle.X = CInt(tmpArea.Right - (tmpArea.Width * tmpTrack.StopPos))
                tmpRectangle.Width = CInt(tmpArea.Right - (tmpArea.Width * tmpTrack.StartPos)) - tmpRectangle.X

                tmpRectangle.Y = tmpArea.Top
                tmpRectangle.Height = tmpArea.Height

                tmpTrack.Rect = tmpRectangle
            Next
        End If

        ' With a FixedSingle border the client rect is inset 2 pixels at the left and top and 1
        ' pixel at the right and bottom, hence minus 3 on width and height. Without it, the client
        ' rect equals Rect.
        For Each tmpTrack In m_Tracks
            If m_TrackBorder = Windows.Forms.BorderStyle.FixedSingle Then
                tmpRectangle = tmpTrack.Rect
                tmpRectangle.X = tmpRectangle.X + 2
                tmpRectangle.Width = tmpRectangle.Width - 3
                tmpRectangle.Y = tmpRectangle.Y + 2
                tmpRectangle.Height = tmpRectangle.Height - 3
                tmpTrack.ClientRect = tmpRectangle
            Else
                tmpTrack.ClientRect = tmpTrack.Rect
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sizes both sliders, SLIDERSIZE1 across the axis and SLIDERSIZE2 along it, and places them
    ''' beyond the last track's XTicOffset: below it when horizontal, left of it when vertical. Only
    ''' the cross-axis coordinate is set here; the position along the axis stays as it is.
    ''' </summary>
    Private Sub LocateXSlider()
        Dim tmpRectangle As Rectangle

        tmpRectangle = m_Tracks(m_Tracks.Count - 1).Rect

        If m_Orientation = XAxisDirection.eHorizontal Then

            mi_rcLeftSld.Height = SLIDERSIZE1
            mi_rcLeftSld.Width = SLIDERSIZE2
            mi_rcLeftSld.Y = tmpRectangle.Bottom + m_Tracks(m_Tracks.Count - 1).XTicOffset

            mi_rcRightSld.Height = SLIDERSIZE1
            mi_rcRightSld.Width = SLIDERSIZE2
            mi_rcRightSld.Y = mi_rcLeftSld.Top
        Else

            mi_rcLeftSld.Height = SLIDERSIZE2
            mi_rcLeftSld.Width = SLIDERSIZE1
            mi_rcLeftSld.X = tmpRectangle.Left - m_Tracks(m_Tracks.Count - 1).XTicOffset - mi_rcLeftSld.Width

            mi_rcRightSld.Height = SLIDERSIZE2
            mi_rcRightSld.Width = SLIDERSIZE1
            mi_rcRightSld.X = mi_rcLeftSld.Left
        End If

    End Sub

#End Region

#End Region

End Class
#End Region
