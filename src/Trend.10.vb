' Draws the Trend control's mark shapes, plus the X-axis grid, tick marks and labels for the
' moving-X display. DrawMark works out a pixel rectangle for each mark. It uses GetXAxisByValue
' for the X position and the mark's scale band for the Y position, then builds the outline with
' CreateMarkPath and paints it with DrawMarkPath. DrawXMoveElements draws the grid first and then
' the tick lines, and the tick routine calls PrintXMoveLabel for each major tick. All of these
' read the same display range (mi_XDisplayMin/Max), track list, orientation and direction.
' DrawMark also writes its working values into class-level fields rather than locals. IsBrokenVar
' and IsBrokenX are linear lookups in mi_BrokenPoints.
Option Strict Off
Option Explicit On 
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class Trend
    Inherits System.Windows.Forms.UserControl

#Region "点对象函数"

    ''' <summary>
    ''' Paints every mark onto its track. An out-of-range TrackID or ScaleID is written back to the
    ''' mark as 0, so the mark itself is changed and not just this drawing. A mark is skipped when
    ''' its track has no scales or its X lies well outside the display range. The shape is drawn
    ''' only for shapes above PointerXYMove, and the last clip stays in place until the loop ends.
    ''' </summary>
    Private Sub DrawMark(ByVal g As Graphics)
        Dim pthMark As GraphicsPath
        Dim ptRect As Rectangle
        For Each oMark As MarkItem In m_Marks
            With oMark
                ' TrackID is reset to 0 when it is beyond the last track; for example, 3 tracks
                ' and TrackID 5 becomes 0. This assumes at least one track exists.
                If .TrackID > m_Tracks.Count - 1 Then
                    .TrackID = 0
                End If

                ' A track with no scales has nowhere to place the Y value, so bScale stays False
                ' and the mark is not drawn below.
                bScale = m_Tracks(.TrackID).Scales.Count > 0

                ' With an empty scale list the upper bound is -1, so ScaleID is also set to 0.
                ' That is harmless because bScale already blocks drawing.
                If .ScaleID > m_Tracks(.TrackID).Scales.Count - 1 Then
                    .ScaleID = 0
                End If
                If m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                    xDataValue = .XValue
                Else
                    xDataValue = MyLog10(.XValue)
                End If

                ' Marks are kept within half a display span beyond either edge. For a display of
                ' 0..100, X values from -50 to 150 are drawn, which lets a partly visible shape
                ' still appear inside the clip.
                bXLess = xDataValue < mi_XDisplayMin - (mi_XDisplayMax - mi_XDisplayMin) / 2
                bXMore = xDataValue > mi_XDisplayMax + (mi_XDisplayMax - mi_XDisplayMin) / 2

                If bScale And Not (bXLess Or bXMore) Then
                    ptRect.Width = .Width
                    ptRect.Height = .Height
                    nXAxisPos = GetXAxisByValue(xDataValue)
                    track = m_Tracks(.TrackID).Rect
                    ' The Y display range is read only after Y_Convert has been called for this
                    ' mark's scale, so that call must stay first.
                    Y_Convert(m_Tracks(.TrackID).Scales(.ScaleID), True)
                    nValueRange = mi_YDisplayMax - mi_YDisplayMin
                    ' On a logarithmic scale YValue goes through MyLog10, into the space of that range.
                    If m_Tracks(.TrackID).Scales(.ScaleID).DataType > TREND_DATATYPE.TREND_DATA_LINEAR Then
                        yDataValue = MyLog10(.YValue)
                    Else
                        yDataValue = .YValue
                    End If
                    If m_Orientation = TrendOrientation.Vertical Then
                        '计算Scale在绘图区域的位置
                        nStart = track.Top + CInt(m_Tracks(.TrackID).Scales(.ScaleID).StartPos * track.Height)
                        nStop = track.Top + CInt(m_Tracks(.TrackID).Scales(.ScaleID).StopPos * track.Height)
                        If nStart > nStop Then
                            Swap(nStart, nStop)
                        End If
                        rctScale.Y = nStart
                        rctScale.Height = nStop - nStart
                    Else
                        '计算Scale在绘图区域的位置
                        nStart = track.Right - CInt(m_Tracks(.TrackID).Scales(.ScaleID).StartPos * track.Width)
                        nStop = track.Right - CInt(m_Tracks(.TrackID).Scales(.ScaleID).StopPos * track.Width)
                        If nStart > nStop Then
                            Swap(nStart, nStop)
                        End If
                        rctScale.X = nStart
                        rctScale.Width = nStop - nStart
                    End If

                    If m_Orientation = TrendOrientation.Vertical Then
                        ' The alignment picks which edge of the mark sits on the anchor. topleft
                        ' puts the left edge at the X position, topright puts the right edge
                        ' there, and any other value centres the mark on it.
                        If .XAlignMode = ClockwiseAlign.topleft Then
                            ptRect.X = nXAxisPos
                        ElseIf .XAlignMode = ClockwiseAlign.topright Then
                            ptRect.X = nXAxisPos - ptRect.Width
                        Else
                            ptRect.X = nXAxisPos - CInt(ptRect.Width / 2)
                        End If

                        If Not m_Tracks(.TrackID).Scales(.ScaleID).Invert Then
                            ' Higher values map nearer the band top. For example, band Top 150,
                            ' Height 100, display 0..50 and Y 10 give 150 + 100*40/50 = 230.
                            nYAxisPos = rctScale.Top + rctScale.Height * (mi_YDisplayMax - yDataValue) / nValueRange
                        Else
                            ' An inverted scale measures from the band bottom instead. With the
                            ' same numbers this gives 250 - 80 = 170.
                            nYAxisPos = rctScale.Bottom - rctScale.Height * (mi_YDisplayMax - yDataValue) / nValueRange
                        End If
                        If .YAlignMode = ClockwiseAlign.topleft Then
                            ptRect.Y = nYAxisPos
                        ElseIf .YAlignMode = ClockwiseAlign.topright Then
                            ptRect.Y = nYAxisPos - ptRect.Height
                        Else
                            ptRect.Y = nYAxisPos - CInt(ptRect.Height / 2)
                        End If
                    Else
                        ' In horizontal orientation GetXAxisByValue returns a vertical coordinate,
                        ' so the X value positions the mark's Y. XAlignMode then chooses its top
                        ' edge, bottom edge or centre.
                        If .XAlignMode = ClockwiseAlign.topleft Then
                            ptRect.Y = nXAxisPos
                        ElseIf .XAlignMode = ClockwiseAlign.topright Then
                            ptRect.Y = nXAxisPos - ptRect.Height
                        Else
                            ptRect.Y = nXAxisPos - CInt(ptRect.Height / 2)
                        End If
                        If Not m_Tracks(.TrackID).Scales(.ScaleID).Invert Then
                            ' The Y value runs along the horizontal band with the maximum at
                            ' rctScale.Right. An inverted scale puts the maximum at rctScale.Left.
                            nYAxisPos = rctScale.Right - rctScale.Width * (mi_YDisplayMax - yDataValue) / nValueRange
                        Else
                            nYAxisPos = rctScale.Left + rctScale.Width * (mi_YDisplayMax - yDataValue) / nValueRange
                        End If
                        If .YAlignMode = ClockwiseAlign.topleft Then
                            ptRect.X = nYAxisPos
                        ElseIf .YAlignMode = ClockwiseAlign.topright Then
                            ptRect.X = nYAxisPos - ptRect.Width
                        Else
                            ptRect.X = nYAxisPos - CInt(ptRect.Width / 2)
                        End If
                    End If
                    ' The pixel offsets are added after alignment, so they shift the mark from its
                    ' aligned position whatever the alignment is.
                    ptRect.X = ptRect.X + .XOffset
                    ptRect.Y = ptRect.Y + .YOffset
                    ' Only shapes ordered after PointerXYMove are drawn here. Lower values are
                    ' positioned but not painted by this routine.
                    If .Shape > MarkShape.PointerXYMove Then
                        ' Clipping to the track's client area keeps a mark near an edge from
                        ' spilling into other tracks.
                        g.SetClip(m_Tracks(.TrackID).ClientRect)
                        pthMark = CreateMarkPath(.Shape, ptRect)
                        DrawMarkPath(g, pthMark, .FillStartColor, .FillEndColor, .GradientMode, .BorderColor, .BorderWidth, .Picture, .PictureTransparent, .PictureTransColor, .ShadowWidth, Color.FromArgb(96, Color.Black))
                        pthMark.Dispose()
                    End If
                End If
            End With
        Next
        ' One reset after the loop clears whichever clip the last drawn mark set.
        g.ResetClip()
    End Sub

    ''' <summary>
    ''' Paints one mark path in two stages. First comes an optional shadow: a copy of the path moved
    ''' right and down by nShadowWidth, filled and outlined in the shadow colour. Then the mark
    ''' itself is either gradient-filled and bordered, or covered by a picture stretched to the
    ''' path's bounding box.
    ''' </summary>
    Private Sub DrawMarkPath(ByVal g As Graphics, ByVal nPath As GraphicsPath, ByVal nStartColor As Color, ByVal nEndColor As Color, ByVal nGradientMode As Integer, ByVal nBorderColor As Color, ByVal nBorderWidth As Integer, ByVal nPicture As Image, ByVal nPictureTransparent As Boolean, ByVal nPictureTransColor As Color, ByVal nShadowWidth As Integer, ByVal nShadowColor As Color)
        Dim mdx As Drawing.Drawing2D.Matrix
        Dim outPen As Pen
        Dim i_drawPath As GraphicsPath

        Dim rc As Rectangle
        If nShadowWidth > 0 Then
            mdx = New Drawing.Drawing2D.Matrix
            ' The shadow works on a clone, so the caller's path keeps its position for the main
            ' drawing below.
            i_drawPath = CType(nPath.Clone, Drawing.Drawing2D.GraphicsPath)
            mdx.Translate(nShadowWidth, nShadowWidth)
            i_drawPath.Transform(mdx)
            ' Passing the same colour as both gradient ends gives a flat fill. The shadow outline
            ' uses the border width, so the shadow matches the visible outline.
            DrawGradientPath(g, i_drawPath, Rectangle.Truncate(i_drawPath.GetBounds), nShadowColor, nShadowColor, TextureMode.None)
            If nBorderWidth > 0 Then
                outPen = New Pen(nShadowColor, nBorderWidth)
                g.DrawPath(outPen, i_drawPath)
                If Not (outPen Is Nothing) Then
                    outPen.Dispose()
                    outPen = Nothing
                End If
            End If
            If Not (mdx Is Nothing) Then
                mdx.Dispose()
                mdx = Nothing
            End If
            i_drawPath.Dispose()
        End If

        'Draw
        rc = System.Drawing.Rectangle.Truncate(nPath.GetBounds)

        ' With a picture set, the image replaces both the gradient and the border and fills the
        ' whole bounding rectangle, whatever the shape is. Only the shadow keeps the path outline.
        If nPicture Is Nothing Then
            DrawGradientPath(g, nPath, rc, nStartColor, nEndColor, nGradientMode)
            If nBorderWidth > 0 Then
                outPen = New Pen(nBorderColor, nBorderWidth)
                g.DrawPath(outPen, nPath)
                If Not (outPen Is Nothing) Then
                    outPen.Dispose()
                    outPen = Nothing
                End If
            End If
        Else
            If nPictureTransparent Then
                Dim pic As Bitmap
                ' MakeTransparent runs on a clone so the caller's image is left unchanged. The
                ' cast requires the picture to be a Bitmap.
                pic = CType(nPicture.Clone(), Bitmap)
                pic.MakeTransparent(nPictureTransColor)
                g.DrawImage(pic, rc)
                If Not (pic Is Nothing) Then
                    pic.Dispose()
                    pic = Nothing
                End If
            Else
                g.DrawImage(nPicture, rc)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a closed outline inside rc for the given shape. Rectangle, ellipse, diamond,
    ''' triangles and arrows are added to a new path. RoundRect returns its own path with a corner
    ''' radius of 5. Any other shape leaves the path empty.
    ''' </summary>
    Private Function CreateMarkPath(ByVal nShape As MarkShape, ByVal rc As Rectangle) As GraphicsPath
        Dim thisPath As GraphicsPath
        Dim pts(3) As Point
        Dim ptsTrip(2) As Point
        Dim ptsArrow(6) As Point
        thisPath = New GraphicsPath
        Select Case nShape
            Case MarkShape.Rectangle
                thisPath.AddRectangle(rc)
            Case MarkShape.Ellipse
                thisPath.AddEllipse(rc)
            Case MarkShape.RoundRect
                Return GetRoundRectanglePath(rc, 5)
            Case MarkShape.Diamond
                ' The diamond's corners are the midpoints of rc's four edges: top, right, bottom
                ' and left, in that order.
                pts(0).X = rc.X + CInt(rc.Width / 2)
                pts(0).Y = rc.Y
                pts(1).X = rc.Right
                pts(1).Y = rc.Top + CInt(rc.Height / 2)
                pts(2).X = pts(0).X
                pts(2).Y = rc.Bottom
                pts(3).X = rc.X
                pts(3).Y = pts(1).Y
                thisPath.AddPolygon(pts)
            Case MarkShape.UpTriangle, MarkShape.DownTriangle, MarkShape.LeftTriangle, MarkShape.RightTriangle
                If nShape = MarkShape.UpTriangle Then
                    ' rc.Width / 2 is a Double assigned to an Integer, so it rounds to even. For
                    ' example, Left 10 and Width 5 give 12.5, which becomes 12.
                    ptsTrip(0).X = rc.Left + rc.Width / 2
                    ptsTrip(0).Y = rc.Top
                    ptsTrip(1).X = rc.Left
                    ptsTrip(1).Y = rc.Bottom
                    ptsTrip(2).X = rc.Right
                    ptsTrip(2).Y = rc.Bottom
                ElseIf nShape = MarkShape.DownTriangle Then
                    ptsTrip(0).X = rc.Left
                    ptsTrip(0).Y = rc.Top
                    ptsTrip(1).X = rc.Right
                    ptsTrip(1).Y = rc.Top
                    ptsTrip(2).X = rc.Left + rc.Width / 2
                    ptsTrip(2).Y = rc.Bottom
                ElseIf nShape = MarkShape.LeftTriangle Then
                    ptsTrip(0).X = rc.Left
                    ptsTrip(0).Y = rc.Top
                    ptsTrip(1).X = rc.Left
                    ptsTrip(1).Y = rc.Bottom
                    ptsTrip(2).X = rc.Right
                    ptsTrip(2).Y = rc.Top + rc.Height / 2
                ElseIf nShape = MarkShape.RightTriangle Then
                    ptsTrip(0).X = rc.Right
                    ptsTrip(0).Y = rc.Top
                    ptsTrip(1).X = rc.Right
                    ptsTrip(1).Y = rc.Bottom
                    ptsTrip(2).X = rc.Left
                    ptsTrip(2).Y = rc.Top + rc.Height / 2
                End If
                thisPath.AddPolygon(ptsTrip)
            Case MarkShape.UpArrow, MarkShape.DownArrow, MarkShape.RightArrow, MarkShape.LeftArrow
                If nShape = MarkShape.UpArrow Then
                    ' A tall rectangle gets a square head of depth rc.Width and a shaft
                    ' 2*CInt(Width/6) wide. For rc(0,0,12,30) the points are tip (6,0), then
                    ' (0,12), (4,12), (4,30), (8,30), (8,12), (12,12).
                    If rc.Width < rc.Height Then
                        '上箭头
                        ptsArrow(0).X = rc.Left + rc.Width / 2
                        ptsArrow(0).Y = rc.Top
                        ptsArrow(1).X = rc.Left
                        ptsArrow(1).Y = rc.Top + rc.Width
                        ptsArrow(6).X = rc.Right
                        ptsArrow(6).Y = ptsArrow(1).Y
                        ptsArrow(2).X = ptsArrow(0).X - CInt(rc.Width / 6)
                        ptsArrow(2).Y = ptsArrow(1).Y
                        ptsArrow(5).X = ptsArrow(0).X + CInt(rc.Width / 6)
                        ptsArrow(5).Y = ptsArrow(1).Y
                        ptsArrow(3).X = ptsArrow(2).X
                        ptsArrow(3).Y = rc.Bottom
                        ptsArrow(4).X = ptsArrow(5).X
                        ptsArrow(4).Y = rc.Bottom
                    Else
                        ' When the rectangle is not taller than wide there is no room for a shaft.
                        ' Points 3 to 6 repeat point 2, so the seven-point polygon closes as a
                        ' plain triangle.
                        ptsArrow(0).X = rc.Left + rc.Width / 2
                        ptsArrow(0).Y = rc.Top
                        ptsArrow(1).X = rc.Left
                        ptsArrow(1).Y = rc.Bottom
                        ptsArrow(2).X = rc.Right
                        ptsArrow(2).Y = rc.Bottom
                        ptsArrow(3) = ptsArrow(2)
                        ptsArrow(4) = ptsArrow(2)
                        ptsArrow(5) = ptsArrow(2)
                        ptsArrow(6) = ptsArrow(2)
                    End If
                ElseIf nShape = MarkShape.DownArrow Then
                    ' This mirrors the up arrow: the tip is at rc.Bottom and the shaft runs up to
                    ' rc.Top.
                    If rc.Width < rc.Height Then
                        ptsArrow(0).X = rc.Left + rc.Width / 2
                        ptsArrow(0).Y = rc.Bottom
                        ptsArrow(1).X = rc.Left
                        ptsArrow(1).Y = rc.Bottom - rc.Width
                        ptsArrow(6).X = rc.Right
                        ptsArrow(6).Y = ptsArrow(1).Y
                        ptsArrow(2).X = ptsArrow(0).X - CInt(rc.Width / 6)
                        ptsArrow(2).Y = ptsArrow(1).Y
                        ptsArrow(5).X = ptsArrow(0).X + CInt(rc.Width / 6)
                        ptsArrow(5).Y = ptsArrow(1).Y
                        ptsArrow(3).X = ptsArrow(2).X
                        ptsArrow(3).Y = rc.Top
                        ptsArrow(4).X = ptsArrow(5).X
                        ptsArrow(4).Y = rc.Top
                    Else
                        ptsArrow(0).X = rc.Left + rc.Width / 2
                        ptsArrow(0).Y = rc.Bottom
                        ptsArrow(1).X = rc.Left
                        ptsArrow(1).Y = rc.Top
                        ptsArrow(2).X = rc.Right
                        ptsArrow(2).Y = rc.Top
                        ptsArrow(3) = ptsArrow(2)
                        ptsArrow(4) = ptsArrow(2)
                        ptsArrow(5) = ptsArrow(2)
                        ptsArrow(6) = ptsArrow(2)
                    End If
                ElseIf nShape = MarkShape.RightArrow Then
                    ' For horizontal arrows the head depth equals rc.Height. The shaft
                    ' half-thickness is CInt(rc.Height / 6), measured out from the centre line.
                    If rc.Height < rc.Width Then
                        ' For rc(0,0,30,12) the tip is (30,6), the head base is at x 18, and the
                        ' shaft spans y 4 to 8 back to x 0.
                        ptsArrow(0).X = rc.Right
                        ptsArrow(0).Y = rc.Top + rc.Height / 2
                        ptsArrow(1).X = rc.Right - rc.Height
                        ptsArrow(1).Y = rc.Top
                        ptsArrow(6).X = ptsArrow(1).X
                        ptsArrow(6).Y = rc.Bottom
                        ptsArrow(2).X = ptsArrow(1).X
                        ptsArrow(2).Y = ptsArrow(0).Y - CInt(rc.Height / 6)
                        ptsArrow(5).X = ptsArrow(1).X
                        ptsArrow(5).Y = ptsArrow(0).Y + CInt(rc.Height / 6)
                        ptsArrow(3).X = rc.Left
                        ptsArrow(3).Y = ptsArrow(2).Y
                        ptsArrow(4).X = rc.Left
                        ptsArrow(4).Y = ptsArrow(5).Y
                    Else
                        ' When the rectangle is not wider than tall, the right arrow collapses to
                        ' a triangle pointing right, with the repeated points as in the up-arrow
                        ' case.
                        ptsArrow(0).X = rc.Right
                        ptsArrow(0).Y = rc.Top + rc.Height / 2
                        ptsArrow(1).X = rc.Left
                        ptsArrow(1).Y = rc.Top
                        ptsArrow(2).X = rc.Left
                        ptsArrow(2).Y = rc.Bottom
                        ptsArrow(3) = ptsArrow(2)
                        ptsArrow(4) = ptsArrow(2)
                        ptsArrow(5) = ptsArrow(2)
                        ptsArrow(6) = ptsArrow(2)
                    End If
                ElseIf nShape = MarkShape.LeftArrow Then
                    ' This mirrors the right arrow: the tip is at rc.Left, the head base is
                    ' rc.Height to its right, and the shaft runs to rc.Right.
                    If rc.Height < rc.Width Then
                        ptsArrow(0).X = rc.Left
                        ptsArrow(0).Y = rc.Top + rc.Height / 2
                        ptsArrow(1).X = rc.Left + rc.Height
                        ptsArrow(1).Y = rc.Top
                        ptsArrow(6).X = ptsArrow(1).X
                        ptsArrow(6).Y = rc.Bottom
                        ptsArrow(2).X = ptsArrow(1).X
                        ptsArrow(2).Y = ptsArrow(0).Y - CInt(rc.Height / 6)
                        ptsArrow(5).X = ptsArrow(1).X
                        ptsArrow(5).Y = ptsArrow(0).Y + CInt(rc.Height / 6)
                        ptsArrow(3).X = rc.Right
                        ptsArrow(3).Y = ptsArrow(2).Y
                        ptsArrow(4).X = rc.Right
                        ptsArrow(4).Y = ptsArrow(5).Y
                    Else
                        ptsArrow(0).X = rc.Left
                        ptsArrow(0).Y = rc.Top + rc.Height / 2
                        ptsArrow(1).X = rc.Right
                        ptsArrow(1).Y = rc.Top
                        ptsArrow(2).X = rc.Right
                        ptsArrow(2).Y = rc.Bottom
                        ptsArrow(3) = ptsArrow(2)
                        ptsArrow(4) = ptsArrow(2)
                        ptsArrow(5) = ptsArrow(2)
                        ptsArrow(6) = ptsArrow(2)
                    End If
                End If
                thisPath.AddPolygon(ptsArrow)
        End Select

        ' A shape matched by no Case returns an empty path, and filling an empty path draws
        ' nothing.
        Return thisPath
    End Function

#End Region

#Region "移动第二方法函数"

    ''' <summary>
    ''' Maps an X value to a pixel along track 0's rectangle, so every track shares the same X
    ''' placement. With the forward direction the display maximum sits at the right (vertical) or
    ''' bottom (horizontal) edge; the other direction puts it at the left or top. Values outside the
    ''' display range map outside the track.
    ''' </summary>
    Private Function GetXAxisByValue(ByVal Value As Double) As Integer
        Dim rctTrack As Rectangle
        Dim xDataRange As Double
        rctTrack = m_Tracks(0).Rect
        xDataRange = mi_XDisplayMax - mi_XDisplayMin
        Dim nPos As Integer
        If m_Orientation = TrendOrientation.Vertical Then
            If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                ' For example, Left 0, Width 400, display 0..100 and value 25 give 400 -
                ' 400*75/100 = 100.
                nPos = rctTrack.Right - rctTrack.Width * (mi_XDisplayMax - Value) / xDataRange
            Else
                nPos = rctTrack.Left + rctTrack.Width * (mi_XDisplayMax - Value) / xDataRange
            End If
        Else
            If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                nPos = rctTrack.Bottom - rctTrack.Height * (mi_XDisplayMax - Value) / xDataRange
            Else
                nPos = rctTrack.Top + rctTrack.Height * (mi_XDisplayMax - Value) / xDataRange
            End If
        End If
        Return nPos
    End Function

    ''' <summary>
    ''' Linear search of mi_BrokenPoints by VarID. Both a Nothing array and an empty array give
    ''' False, because GetUpperBound is -1 for an empty array.
    ''' </summary>
    Private Function IsBrokenVar(ByVal nVarID As Integer) As Boolean
        If mi_BrokenPoints Is Nothing Then
            Return False
        End If
        For i As Integer = 0 To mi_BrokenPoints.GetUpperBound(0)
            If mi_BrokenPoints(i).VarID = nVarID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' X is matched with exact Double equality, so a value that differs only by rounding error is
    ''' not found.
    ''' </summary>
    Private Function IsBrokenX(ByVal X As Double) As Boolean
        If mi_BrokenPoints Is Nothing Then
            Return False
        End If
        For i As Integer = 0 To mi_BrokenPoints.GetUpperBound(0)
            If mi_BrokenPoints(i).X = X Then
                Return True
            End If
        Next
        Return False
    End Function

#Region "绘制趋势"

    ''' <summary>
    ''' The grid is drawn before the ticks so the tick lines paint over it. The tick lines and
    ''' labels are drawn even when the grid is hidden.
    ''' </summary>
    Private Sub DrawXMoveElements(ByVal g As Graphics)
        If m_XGridVisible Then
            DrawXMoveGrid(g)
        End If

        DrawXMoveTicLine(g)
    End Sub

    '设置XMove模式的网格
    Private Sub DrawXMoveGrid(ByVal g As Graphics)
        ' The style check comes before any pen is created, so nothing needs disposing on this
        ' exit.
        If m_GridStyle = TREND_LINESTYLE.TREND_LINESTYLE_NONE Then
            Exit Sub
        End If

        ' Anti-aliasing is turned off so one-pixel grid lines stay sharp, and it is turned back on
        ' at the end.
        SetGraphicSmooth(g, False)

        Dim n_GridPen As Pen
        Dim dTicSpacing As Double       'X轴间隔
        Dim dCurValue As Double
        Dim dValue As Double
        Dim rcTrack As Rectangle

        ' The spacing divides the span into m_XMajorTicNum - 1 gaps. For example, 0..100 with 6
        ' major tics gives a spacing of 20.
        dTicSpacing = (mi_XDisplayMax - mi_XDisplayMin) / (m_XMajorTicNum - 1)
        ' Lines fall on multiples of the spacing counted from zero, not from the display minimum.
        ' For a display of 5..105 with spacing 20, the start is Fix(5.25)*20 = 100 and lines go at
        ' 100, 80, 60, 40 and 20, so they move with the data as the range scrolls.
        dCurValue = Fix((mi_XDisplayMax) / dTicSpacing) * dTicSpacing
        ' When the maximum is an exact multiple but Fix lands one step short through rounding, or
        ' lands on the maximum itself, the start is snapped to the maximum.
        If MyEqual(System.Math.Abs(mi_XDisplayMax - dCurValue), dTicSpacing) Or MyEqual(mi_XDisplayMax - dCurValue, 0) Then
            '当坐标最大值刚好是主刻度大小的整数倍,dCurValue==mi_XDisplayMax,所以要修正此时的dCurValue值 
            dCurValue = mi_XDisplayMax
        End If
        n_GridPen = CreateGridPen()

        Dim nPos, nStartPosV, nStopPosV, nXPos As Integer
        ' The grid spans each track's client area crosswise. Its position along X still comes from
        ' track 0's Rect through GetXAxisByValue.
        For i As Integer = 0 To m_Tracks.Count - 1
            rcTrack = m_Tracks(i).ClientRect
            dValue = dCurValue
            '画网格
            If m_XGridVisible Then
                If m_Orientation = TrendOrientation.Vertical Then
                    '画X轴网格
                    nStartPosV = rcTrack.Top
                    nStopPosV = rcTrack.Bottom
                    Do While (dValue >= mi_XDisplayMin Or MyEqual(dValue, mi_XDisplayMin))
                        ' Values equal to the range ends are skipped, so no grid line is drawn
                        ' over the track borders.
                        If dValue > mi_XDisplayMin And dValue < mi_XDisplayMax Then
                            nXPos = GetXAxisByValue(dValue)
                            nPos = nXPos
                            g.DrawLine(n_GridPen, nXPos, nStartPosV, nPos, nStopPosV)
                        End If
                        dValue = dValue - dTicSpacing
                    Loop
                Else
                    Dim nStartPosH, nStopPosH, nYPos As Integer
                    nStartPosH = rcTrack.Left
                    nStopPosH = rcTrack.Right
                    Do While (dValue >= mi_XDisplayMin Or MyEqual(dValue, mi_XDisplayMin))
                        If dValue > mi_XDisplayMin And dValue < mi_XDisplayMax Then
                            nYPos = GetXAxisByValue(dValue)
                            nPos = nYPos
                            g.DrawLine(n_GridPen, nStartPosH, nYPos, nStopPosH, nPos)
                        End If
                        dValue = dValue - dTicSpacing
                    Loop
                End If
            End If
        Next
        ' Smoothing is restored before the pen is disposed, so later drawing on the same Graphics
        ' is anti-aliased again.
        SetGraphicSmooth(g, True)
        If Not (n_GridPen Is Nothing) Then
            n_GridPen.Dispose()
            n_GridPen = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Draws the X baselines and one tick per minor step for each track, walking down from the
    ''' largest minor multiple to the display minimum. A tick whose value falls on a major multiple
    ''' gets the longer m_MajorTicLen and a label; the others get m_MinorTicLen.
    ''' </summary>
    Private Sub DrawXMoveTicLine(ByVal g As Graphics)
        Dim nPos, nStartPosV, nStopPosV, nXPos As Integer
        Dim nStartPosH, nStopPosH, nYPos As Integer
        Dim nStartTicEnd, nStopTicEnd As Integer
        Dim dMinorTicSpacing As Double  '次刻度间隔
        Dim dMajorTicSpacing As Double
        Dim dMajorTicValue As Double
        Dim dCurValue As Double
        Dim dValue As Double
        Dim rcTrack As Rectangle
        Dim nTicCount As Integer

        ' For example, 0..100 with 11 major tics and 4 minor tics gives a minor spacing of 100 /
        ' (10 * 5) = 2.
        dMinorTicSpacing = (mi_XDisplayMax - mi_XDisplayMin) / ((m_XMajorTicNum - 1) * (m_XMinorTicNum + 1))
        ' The start is found the same way as in the grid routine, but stepping by the minor
        ' spacing.
        dCurValue = Fix((mi_XDisplayMax) / dMinorTicSpacing) * dMinorTicSpacing
        If MyEqual(System.Math.Abs(mi_XDisplayMax - dCurValue), dMinorTicSpacing) Or MyEqual(mi_XDisplayMax - dCurValue, 0) Then
            '当坐标最大值刚好是主刻度大小的整数倍,dCurValue==mi_XDisplayMax,所以要修正此时的dCurValue值 
            dCurValue = mi_XDisplayMax
        End If
        ' In the example above the major spacing is 2 * 5 = 10.
        dMajorTicSpacing = dMinorTicSpacing * (m_XMinorTicNum + 1)

        ' Ticks use the track's full Rect, while the grid uses ClientRect, so ticks sit on the
        ' outer edges offset by XTicOffset.
        For i As Integer = 0 To m_Tracks.Count - 1
            rcTrack = m_Tracks(i).Rect
            dValue = dCurValue
            If m_Orientation = TrendOrientation.Vertical Then
                '画X轴刻度线
                nStartPosV = rcTrack.Bottom + m_Tracks(i).XTicOffset
                nStopPosV = rcTrack.Top - m_Tracks(i).XTicOffset
                If m_Tracks(i).XTicMode = TicMode.Inside Or m_Tracks(i).XTicMode = TicMode.All Then
                    '画(刻度线的)底线或面顶线
                    If m_Tracks(i).XTicLineStyle > 0 Then
                        ' A line style above 0 moves the baseline one pixel into the track.
                        Draw3DTicLine(g, 1, m_Tracks(i).XTicColor, rcTrack.Left, nStartPosV - 1, rcTrack.Right, nStartPosV - 1, m_Tracks(i).XTicLineStyle)
                    Else
                        Draw3DTicLine(g, 1, m_Tracks(i).XTicColor, rcTrack.Left, nStartPosV, rcTrack.Right, nStartPosV, m_Tracks(i).XTicLineStyle)
                    End If
                End If
                If m_Tracks(i).XTicMode = TicMode.Outside Or m_Tracks(i).XTicMode = TicMode.All Then
                    '画(刻度线的)顶线或面底线
                    If m_Tracks(i).XTicLineStyle > 0 Then
                        Draw3DTicLine(g, 1, m_Tracks(i).XTicColor, rcTrack.Left, nStopPosV + 1, rcTrack.Right, nStopPosV + 1, m_Tracks(i).XTicLineStyle)
                    Else
                        Draw3DTicLine(g, 1, m_Tracks(i).XTicColor, rcTrack.Left, nStopPosV, rcTrack.Right, nStopPosV, m_Tracks(i).XTicLineStyle)
                    End If
                End If

                ' Unlike the grid, this loop draws at both range ends as well, so the first and
                ' last ticks touch the borders.
                Do While (dValue >= mi_XDisplayMin Or MyEqual(dValue, mi_XDisplayMin))
                    nXPos = GetXAxisByValue(dValue)

                    nPos = nXPos
                    nStartPosV = nXPos
                    nStopPosV = nXPos
                    ' A value counts as major when it is within MyEqual of a major multiple,
                    ' either at the multiple or one major step away through rounding. With major
                    ' spacing 10, the values 40 and 50 are major and 42 is minor.
                    dMajorTicValue = Fix(dValue / dMajorTicSpacing) * dMajorTicSpacing
                    If MyEqual(System.Math.Abs(dValue - dMajorTicValue), dMajorTicSpacing) Or MyEqual(dValue - dMajorTicValue, 0) Then
                        nStartPosH = rcTrack.Bottom + m_Tracks(i).XTicOffset + m_MajorTicLen
                        nStopPosH = rcTrack.Top - m_Tracks(i).XTicOffset - m_MajorTicLen
                        If m_XLabelVisible Then
                            ' The label call is made inside the track loop, so with several tracks
                            ' it runs once per track for the same value.
                            PrintXMoveLabel(g, dValue, nXPos, 0)
                        End If
                    Else
                        nStartPosH = rcTrack.Bottom + m_Tracks(i).XTicOffset + m_MinorTicLen
                        nStopPosH = rcTrack.Top - m_Tracks(i).XTicOffset - m_MinorTicLen
                    End If

                    ' In vertical orientation Inside draws from the bottom edge plus offset down
                    ' by the tick length. Outside draws from the top edge minus offset up by the
                    ' tick length. All draws both.
                    If m_Tracks(i).XTicMode = TicMode.Inside Then
                        Draw3DTicLine(g, 0, m_Tracks(i).XTicColor, nXPos, rcTrack.Bottom + m_Tracks(i).XTicOffset, nPos, nStartPosH, m_Tracks(i).XTicLineStyle)
                    ElseIf m_Tracks(i).XTicMode = TicMode.Outside Then
                        Draw3DTicLine(g, 0, m_Tracks(i).XTicColor, nStartPosV, rcTrack.Top - m_Tracks(i).XTicOffset, nPos, nStopPosH, m_Tracks(i).XTicLineStyle)
                    ElseIf m_Tracks(i).XTicMode = TicMode.All Then
                        Draw3DTicLine(g, 0, m_Tracks(i).XTicColor, nXPos, rcTrack.Bottom + m_Tracks(i).XTicOffset, nPos, nStartPosH, m_Tracks(i).XTicLineStyle)
                        Draw3DTicLine(g, 0, m_Tracks(i).XTicColor, nStartPosV, rcTrack.Top - m_Tracks(i).XTicOffset, nPos, nStopPosH, m_Tracks(i).XTicLineStyle)
                    End If

                    dValue = dValue - dMinorTicSpacing
                Loop
            Else
                '画X轴刻度线
                nStartPosH = rcTrack.Right + m_Tracks(i).XTicOffset
                nStopPosH = rcTrack.Left - m_Tracks(i).XTicOffset
                ' In horizontal orientation the baselines are vertical lines at the track's left
                ' edge minus the offset and its right edge plus the offset.
                If m_Tracks(i).XTicMode = TicMode.Inside Or m_Tracks(i).XTicMode = TicMode.All Then
                    '画(刻度线的)左线或面右线
                    If m_Tracks(i).XTicLineStyle > 0 Then
                        Draw3DTicLine(g, 0, m_Tracks(i).XTicColor, nStopPosH + 1, rcTrack.Top, nStopPosH + 1, rcTrack.Bottom, m_Tracks(i).XTicLineStyle)
                    Else
                        Draw3DTicLine(g, 0, m_Tracks(i).XTicColor, nStopPosH, rcTrack.Top, nStopPosH, rcTrack.Bottom, m_Tracks(i).XTicLineStyle)
                    End If
                End If
                If m_Tracks(i).XTicMode = TicMode.Outside Or m_Tracks(i).XTicMode = TicMode.All Then
                    '画(刻度线的)右线或面左线
                    If m_Tracks(i).XTicLineStyle > 0 Then
                        Draw3DTicLine(g, 0, m_Tracks(i).XTicColor, nStartPosH - 1, rcTrack.Top, nStartPosH - 1, rcTrack.Bottom, m_Tracks(i).XTicLineStyle)
                    Else
                        Draw3DTicLine(g, 0, m_Tracks(i).XTicColor, nStartPosH, rcTrack.Top, nStartPosH, rcTrack.Bottom, m_Tracks(i).XTicLineStyle)
                    End If
                End If

                Do While (dValue >= mi_XDisplayMin Or MyEqual(dValue, mi_XDisplayMin))
                    nYPos = GetXAxisByValue(dValue)

                    nPos = nYPos
                    nStartPosV = nYPos
                    nStopPosV = nYPos
                    dMajorTicValue = Fix(dValue / dMajorTicSpacing) * dMajorTicSpacing
                    If MyEqual(System.Math.Abs(dValue - dMajorTicValue), dMajorTicSpacing) Or MyEqual(dValue - dMajorTicValue, 0) Then
                        ' nTicCount is not reset per track. Only the first major tick of the first
                        ' track passes 1, which is the call that records the label column width in
                        ' PrintXMoveLabel.
                        nTicCount = nTicCount + 1
                        nStartTicEnd = nStartPosH + m_MajorTicLen
                        nStopTicEnd = nStopPosH - m_MajorTicLen
                        If m_XLabelVisible Then
                            PrintXMoveLabel(g, dValue, nYPos, nTicCount)
                        End If
                    Else
                        nStartTicEnd = nStartPosH + m_MinorTicLen
                        nStopTicEnd = nStopPosH - m_MinorTicLen
                    End If

                    ' Inside ticks grow leftward from the left baseline and Outside ticks grow
                    ' rightward from the right one. Each tick is horizontal at the value's Y.
                    If m_Tracks(i).XTicMode = TicMode.Inside Then
                        Draw3DTicLine(g, 1, m_Tracks(i).XTicColor, nStopPosH, nStartPosV, nStopTicEnd, nStopPosV, m_Tracks(i).XTicLineStyle)
                    ElseIf m_Tracks(i).XTicMode = TicMode.Outside Then
                        Draw3DTicLine(g, 1, m_Tracks(i).XTicColor, nStartPosH, nYPos, nStartTicEnd, nPos, m_Tracks(i).XTicLineStyle)
                    ElseIf m_Tracks(i).XTicMode = TicMode.All Then
                        Draw3DTicLine(g, 1, m_Tracks(i).XTicColor, nStartPosH, nYPos, nStartTicEnd, nPos, m_Tracks(i).XTicLineStyle)
                        Draw3DTicLine(g, 1, m_Tracks(i).XTicColor, nStopPosH, nStartPosV, nStopTicEnd, nStopPosV, m_Tracks(i).XTicLineStyle)
                    End If

                    dValue = dValue - dMinorTicSpacing
                Loop
            End If
        Next

    End Sub

    ''' <summary>
    ''' Formats one X label and places it beside the last track. In vertical orientation it goes
    ''' below the track; in horizontal orientation it goes to the left. A log-type axis draws the
    ''' label through DrawLog10.
    ''' </summary>
    Private Sub PrintXMoveLabel(ByVal g As Graphics, ByVal Value As Double, ByVal nPos As Integer, ByVal nPrintTimes As Integer)

        Dim nCharHeight, nCharWidth As Integer
        Dim rcTrack, rcLabel As Rectangle
        Dim n_LabelStr As String
        ' A Static local in an instance method keeps one value per control instance across calls
        ' and repaints. It holds the label column width used to line up labels in horizontal
        ' orientation.
        Static nStaticHorLabelWidth As Integer  '每次垂直打印刻度值所占的最大值,主要用于设置Y轴标题的位置 

        If m_XDataType = Trend.enumXDataType.NORMAL Then
            ' Any of y, m, d, h or s in the format, in either case, makes the value be converted
            ' with DoubleToDate and formatted as a date. Otherwise it is formatted as a number.
            If InStr(m_XLabelFormat.ToLower, "y") <> 0 Or InStr(m_XLabelFormat.ToLower, "m") <> 0 Or InStr(m_XLabelFormat.ToLower, "d") <> 0 Or InStr(m_XLabelFormat.ToLower, "h") <> 0 Or InStr(m_XLabelFormat.ToLower, "s") <> 0 Then
                n_LabelStr = DoubleToDate(Value).ToString(m_XLabelFormat)
            Else
                n_LabelStr = Format(Value, m_XLabelFormat)
            End If
        Else
            ' On a non-NORMAL axis the measured text is just "10", so the exponent drawn later by
            ' DrawLog10 is not part of the measured box.
            n_LabelStr = "10"
        End If

        ' MeasureString returns fractional sizes, which are rounded into the Integer width and
        ' height.
        nCharHeight = g.MeasureString(n_LabelStr, m_XLabelFont).Height
        nCharWidth = g.MeasureString(n_LabelStr, m_XLabelFont).Width
        rcLabel.Width = nCharWidth
        rcLabel.Height = nCharHeight
        ' Labels are always placed against the last track, whichever track's loop asked for them.
        rcTrack = m_Tracks(m_Tracks.Count - 1).Rect
        If m_Orientation = TrendOrientation.Vertical Then
            rcTrack = m_Tracks(m_Tracks.Count - 1).Rect
            ' The label is placed a fixed 10 pixels plus the tick offset and m_XLabelOffset below
            ' the track. X then follows the alignment: topleft starts at the tick, topright ends
            ' at it, and center straddles it.
            rcLabel.Y = rcTrack.Bottom + m_Tracks(m_Tracks.Count - 1).XTicOffset + 10 + m_XLabelOffset
            rcLabel.X = nPos
            If m_XLabelAlign = ClockwiseAlign.topright Then
                rcLabel.X = rcLabel.Left - nCharWidth
            ElseIf m_XLabelAlign = ClockwiseAlign.center Then
                rcLabel.X = rcLabel.Left - nCharWidth / 2
            End If
        Else
            ' The width is stored only on the first major label. If alignment changes, the later
            ' labels keep using that first width.
            If nPrintTimes = 1 Then
                nStaticHorLabelWidth = nCharWidth
            End If
            rcLabel.Y = nPos - CInt(rcLabel.Height / 2)
            If m_XLabelAlign = ClockwiseAlign.topleft Then
                ' Left alignment starts every label at the same column, one stored width to the
                ' left of the gap, so narrower labels line up on their left edge.
                rcLabel.X = rcTrack.Left - m_Tracks(m_Tracks.Count - 1).XTicOffset - 10 - nStaticHorLabelWidth - m_XLabelOffset
            ElseIf m_XLabelAlign = ClockwiseAlign.topright Then
                rcLabel.X = rcTrack.Left - m_Tracks(m_Tracks.Count - 1).XTicOffset - 10 - m_XLabelOffset - nCharWidth
            Else
                ' Labels are centred in the stored column. For example, track left 100, tick
                ' offset 0, label offset 0, stored width 40 and label width 30 give X = 100 - 10 -
                ' 20 - 15 = 55.
                rcLabel.X = rcTrack.Left - m_Tracks(m_Tracks.Count - 1).XTicOffset - 10 - nStaticHorLabelWidth / 2 - nCharWidth / 2 - m_XLabelOffset
            End If
        End If

        ' The brush is created and disposed on each call. The text is drawn from the box's
        ' top-left corner.
        If m_XDataType = Trend.enumXDataType.NORMAL Then
            Dim n_SolidBrush As SolidBrush
            n_SolidBrush = New SolidBrush(m_XLabelColor)
            g.DrawString(n_LabelStr, m_XLabelFont, n_SolidBrush, rcLabel.Left, rcLabel.Top)
            If Not (n_SolidBrush Is Nothing) Then
                n_SolidBrush.Dispose()
                n_SolidBrush = Nothing
            End If
        Else
            ' The value itself is passed as the formatted exponent next to the base "10", inside
            ' the box measured above.
            DrawLog10(g, "10", Format(Value, m_XLabelFormat), m_XLabelFont, m_XLabelColor, rcLabel)
        End If
    End Sub

#End Region

#End Region

End Class
