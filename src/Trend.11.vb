' Draws the tick baselines and tick marks for one track of a trend chart. DrawTrackXTicLine
' handles the X axis, DrawTrackYTicLine handles each visible scale of the track, and both pass
' every line through Draw3DTicLine, which can add a one-pixel shade. m_Orientation 0 runs the X
' axis along the track's width, and any other value runs it down the height, with the scale ticks
' turned to match. Linear axes divide the span into (majors - 1) * (minors + 1) equal pixel steps.
' Log axes space the majors evenly and place each minor by its log distance between two powers of
' ten taken from the display limits; for a log scale, Y_Convert must run before the shared Y
' display limits are read.
Imports System
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Partial Public Class Trend
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Draws the X baseline(s) and ticks for one track. Tick counts and lengths come from the
    ''' control, while mode, color, offset and shade style come from the track. Mode 1 uses the
    ''' first side (below a horizontal axis, left of a vertical one), mode 2 uses the opposite side
    ''' and mode 3 uses both; any other mode draws nothing. Horizontal lines go through
    ''' Draw3DTicLine with nXY = 1 and vertical ones with nXY = 0, so the shade always lands beside
    ''' the line rather than along it.
    ''' </summary>
    Private Sub DrawTrackXTicLine(ByVal g As Graphics, ByVal nTrackID As Integer)
        Dim i, j As Integer
        Dim nRect As Rectangle
        Dim ntic, nbigtic As Integer
        Dim nTicColor As Color
        Dim nTicmode As Integer
        Dim nTicOffset As Integer
        Dim nStyle As Integer
        Dim nx, ny, nx1, nx2, nx3, nv1, ny1, ny2, ny3, ny4 As Integer
        Dim dMinorStep, dNextMajorValue, dLogStep, dMajorValue As Double
        Dim npos As Integer

        ' Positions are computed inside the track's own rectangle, not the whole control.
        nRect = Me.m_Tracks(nTrackID).Rect

        ' nbigtic is the number of equal linear steps across the axis, and ntic is the number of
        ' steps per major interval. Example: 5 majors and 4 minors give nbigtic = 4 * 5 = 20 and
        ' ntic = 5, so i = 0, 5, 10, 15 and 20 are the majors. The position formulas divide by
        ' these counts, so XMajorTicNum needs to be at least 2.
        nbigtic = (Me.m_XMajorTicNum - 1) * (Me.m_XMinorTicNum + 1)
        ntic = Me.m_XMinorTicNum + 1

        ' Mode, color, offset and shade style are read per track; tick counts and tick lengths are
        ' shared by all tracks.
        nTicmode = Me.m_Tracks(nTrackID).XTicMode
        nTicColor = Me.m_Tracks(nTrackID).XTicColor
        nTicOffset = Me.m_Tracks(nTrackID).XTicOffset

        nStyle = Me.m_Tracks(nTrackID).XTicLineStyle

        ' In orientation 0 the X axis runs along the width, and the baselines sit TicOffset pixels
        ' outside the bottom and top edges.
        If Me.m_Orientation = 0 Then
            If nTicmode <= 0 Then
                Exit Sub
            End If
            ' ny1 is the lower baseline, pushed down by the offset, and ny2 is the upper one,
            ' pushed up by it.
            ny1 = nRect.Bottom + nTicOffset
            ny2 = nRect.Top - nTicOffset

            If nTicmode = 1 Or nTicmode = 3 Then
                ' With a shade style, the baseline moves one pixel toward the track before
                ' Draw3DTicLine adds its one-pixel shade.
                If nStyle > 0 Then
                    Draw3DTicLine(g, 1, nTicColor, nRect.Left, ny1 - 1, nRect.Right, ny1 - 1, nStyle)
                Else
                    Draw3DTicLine(g, 1, nTicColor, nRect.Left, ny1, nRect.Right, ny1, nStyle)
                End If
            End If

            If nTicmode = 2 Or nTicmode = 3 Then
                If nStyle > 0 Then
                    Draw3DTicLine(g, 1, nTicColor, nRect.Left, ny2 + 1, nRect.Right, ny2 + 1, nStyle)
                Else
                    Draw3DTicLine(g, 1, nTicColor, nRect.Left, ny2, nRect.Right, ny2, nStyle)
                End If
            End If

            ' The linear layout draws nbigtic + 1 ticks at equal pixel steps. Every ntic-th tick
            ' gets m_MajorTicLen and the rest get m_MinorTicLen. With a 200-pixel width and
            ' nbigtic = 20, the steps are 10 pixels apart.
            If Me.m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                For i = 0 To nbigtic
                    ' The "/" operator divides in floating point, and CInt then rounds the pixel
                    ' position to the nearest integer, with halves going to the even neighbour.
                    nx = CInt(nRect.Left + (nRect.Width * i) / nbigtic)
                    nx1 = nx
                    nx2 = nx
                    nx3 = nx

                    If i Mod ntic = 0 Then
                        ' Bottom ticks grow downward from ny1 and top ticks grow upward from ny2,
                        ' so both point away from the plot.
                        ny3 = ny1 + Me.m_MajorTicLen
                        ny4 = ny2 - Me.m_MajorTicLen
                    Else
                        ny3 = ny1 + Me.m_MinorTicLen
                        ny4 = ny2 - Me.m_MinorTicLen
                    End If

                    ' All four x values are equal, so each tick is a vertical segment. Mode 3
                    ' draws both the bottom and the top tick.
                    If nTicmode = 1 Then
                        Draw3DTicLine(g, 0, nTicColor, nx, ny1, nx1, ny3, nStyle)
                    ElseIf nTicmode = 2 Then
                        Draw3DTicLine(g, 0, nTicColor, nx2, ny2, nx3, ny4, nStyle)
                    ElseIf nTicmode = 3 Then
                        Draw3DTicLine(g, 0, nTicColor, nx, ny1, nx1, ny3, nStyle)
                        Draw3DTicLine(g, 0, nTicColor, nx2, ny2, nx3, ny4, nStyle)
                    End If
                Next i
            Else
                ' Here the display limits are treated as base-10 exponents. Each major interval
                ' spans dLogStep of them, and major ticks stay evenly spaced in pixels.
                dLogStep = (Me.mi_XDisplayMax - Me.mi_XDisplayMin) / (Me.m_XMajorTicNum - 1)

                ' Each pass draws one major at an evenly spaced pixel position. Every pass except
                ' the last also lays out the minors of the interval that follows it.
                For i = 0 To Me.m_XMajorTicNum - 1

                    ' Example: 4 majors across 300 pixels land at offsets 0, 100, 200 and 300. ny
                    ' keeps this major's position as the base for the minor positions computed
                    ' below.
                    nx = CInt(nRect.Left + (nRect.Width * i) / (Me.m_XMajorTicNum - 1))
                    ny = nx
                    nx1 = nx
                    nx2 = nx
                    nx3 = nx
                    ' On a log axis, every major tick uses the major length.
                    ny3 = ny1 + Me.m_MajorTicLen
                    ny4 = ny2 - Me.m_MajorTicLen

                    If nTicmode = 1 Then
                        Draw3DTicLine(g, 0, nTicColor, nx, ny1, nx1, ny3, nStyle)
                    ElseIf nTicmode = 2 Then
                        Draw3DTicLine(g, 0, nTicColor, nx2, ny2, nx3, ny4, nStyle)
                    ElseIf nTicmode = 3 Then
                        Draw3DTicLine(g, 0, nTicColor, nx, ny1, nx1, ny3, nStyle)
                        Draw3DTicLine(g, 0, nTicColor, nx2, ny2, nx3, ny4, nStyle)
                    End If

                    ' Direction 0 counts values up from mi_XDisplayMin, and any other value counts
                    ' down from mi_XDisplayMax. The real values between two majors, dMajorValue and
                    ' dNextMajorValue, are split into XMinorTicNum + 1 equal steps.
                    If Me.m_Direction = BS_Direction.BS_DRI_FORWARD Then
                        ' First the exponents of this major and the next are found; Math.Pow then
                        ' turns both into real values.
                        dMajorValue = Me.mi_XDisplayMin + i * dLogStep
                        dNextMajorValue = dMajorValue + dLogStep
                        dMajorValue = Math.Pow(10, dMajorValue)
                        dNextMajorValue = Math.Pow(10, dNextMajorValue)
                        ' Example: dLogStep = 1 and a lower exponent of 0 cover the values 1 to
                        ' 10. With 8 minor ticks, dMinorStep = 9 / 9 = 1, so the minors fall at 2
                        ' through 9.
                        dMinorStep = (dNextMajorValue - dMajorValue) / (Me.m_XMinorTicNum + 1)
                    Else
                        ' In the reverse direction, the first major holds 10 ^ mi_XDisplayMax and
                        ' each later one is dLogStep exponents smaller. Example: exponents 3 down
                        ' to 0 with 4 majors give dLogStep = 1 and majors of 1000, 100, 10 and 1.
                        ' With 8 minors, the first interval has dMinorStep = 900 / 9 = 100.
                        dMajorValue = Me.mi_XDisplayMax - i * dLogStep
                        dNextMajorValue = dMajorValue - dLogStep
                        dMajorValue = Math.Pow(10, dMajorValue)
                        dNextMajorValue = Math.Pow(10, dNextMajorValue)
                        dMinorStep = (dMajorValue - dNextMajorValue) / (Me.m_XMinorTicNum + 1)
                    End If

                    ' The last major has no interval after it, so no minors follow it.
                    If i < Me.m_XMajorTicNum - 1 Then
                        ' j stops at XMinorTicNum, so j * dMinorStep never reaches the next major.
                        ' If XMinorTicNum is 0, the loop does not run.
                        For j = 1 To Me.m_XMinorTicNum
                            ' In the reverse direction, the offset grows as the value falls below
                            ' dMajorValue. In the 1000-to-100 example with a 100-pixel interval, j
                            ' = 1 gives the value 900, and log10(1000) - log10(900) ≈ 0.046 puts
                            ' that tick about 5 pixels past the major. So minors crowd toward the
                            ' larger value.
                            If Me.m_Direction = BS_Direction.BS_DRI_FORWARD Then
                                ' The offset from the major tick is the interval width divided by
                                ' dLogStep, times the log distance. With a 100-pixel interval and
                                ' dLogStep = 1, the value 2 lands log10(2) ≈ 0.301 of the way,
                                ' which is 30 pixels past the major tick.
                                nx = CInt(ny + nRect.Width / (Me.m_XMajorTicNum - 1) / dLogStep * (MyLog10(dMajorValue + j * dMinorStep) - MyLog10(dMajorValue)))
                            Else
                                ' Because j never exceeds XMinorTicNum, dMajorValue - j *
                                ' dMinorStep stays above dNextMajorValue, which is above zero. So
                                ' the log argument is always positive.
                                nx = CInt(ny + nRect.Width / (Me.m_XMajorTicNum - 1) / dLogStep * (MyLog10(dMajorValue) - MyLog10(dMajorValue - j * dMinorStep)))
                            End If
                            nx1 = nx
                            nx2 = nx
                            nx3 = nx
                            ' Minor ticks use the short length on both sides.
                            ny3 = ny1 + Me.m_MinorTicLen
                            ny4 = ny2 - Me.m_MinorTicLen

                            If nTicmode = 1 Then
                                Draw3DTicLine(g, 0, nTicColor, nx, ny1, nx1, ny3, nStyle)
                            ElseIf nTicmode = 2 Then
                                Draw3DTicLine(g, 0, nTicColor, nx2, ny2, nx3, ny4, nStyle)
                            ElseIf nTicmode = 3 Then
                                Draw3DTicLine(g, 0, nTicColor, nx, ny1, nx1, ny3, nStyle)
                                Draw3DTicLine(g, 0, nTicColor, nx2, ny2, nx3, ny4, nStyle)
                            End If
                        Next j
                    End If

                Next i
            End If
        Else
            ' In the other orientation the X axis runs down the height, and the baselines sit
            ' TicOffset pixels outside the left and right edges.
            If nTicmode <= 0 Then
                Exit Sub
            End If
            ' nx1 is the right baseline and nx2 the left one. Mode 1 draws on the left and mode 2
            ' on the right.
            nx1 = nRect.Right + nTicOffset
            nx2 = nRect.Left - nTicOffset

            ' Vertical baselines use nXY = 0, so their shade shifts sideways. A styled baseline
            ' moves one pixel toward the track.
            If nTicmode = 1 Or nTicmode = 3 Then
                If nStyle > 0 Then
                    Draw3DTicLine(g, 0, nTicColor, nx2 + 1, nRect.Top, nx2 + 1, nRect.Bottom, nStyle)
                Else
                    Draw3DTicLine(g, 0, nTicColor, nx2, nRect.Top, nx2, nRect.Bottom, nStyle)
                End If
            End If

            If nTicmode = 2 Or nTicmode = 3 Then
                If nStyle > 0 Then
                    Draw3DTicLine(g, 0, nTicColor, nx1 - 1, nRect.Top, nx1 - 1, nRect.Bottom, nStyle)
                Else
                    Draw3DTicLine(g, 0, nTicColor, nx1, nRect.Top, nx1, nRect.Bottom, nStyle)
                End If
            End If

            ' This uses the same stepping as the horizontal linear case, counted from the top edge
            ' downward.
            If Me.m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                For i = 0 To nbigtic
                    ny = CInt(nRect.Top + (nRect.Height * i) / nbigtic)
                    nv1 = ny
                    ny1 = ny
                    ny3 = ny

                    If i Mod ntic = 0 Then
                        ' nx3 reaches rightward from the right baseline and nx reaches leftward
                        ' from the left one, so the ticks point away from the plot.
                        nx3 = nx1 + Me.m_MajorTicLen
                        nx = nx2 - Me.m_MajorTicLen
                    Else
                        nx3 = nx1 + Me.m_MinorTicLen
                        nx = nx2 - Me.m_MinorTicLen
                    End If

                    ' ny, nv1, ny1 and ny3 are all equal, so each tick is a horizontal segment
                    ' drawn with nXY = 1.
                    If nTicmode = 1 Then
                        Draw3DTicLine(g, 1, nTicColor, nx2, ny1, nx, ny3, nStyle)
                    ElseIf nTicmode = 2 Then
                        Draw3DTicLine(g, 1, nTicColor, nx1, ny, nx3, nv1, nStyle)
                    ElseIf nTicmode = 3 Then
                        Draw3DTicLine(g, 1, nTicColor, nx1, ny, nx3, nv1, nStyle)
                        Draw3DTicLine(g, 1, nTicColor, nx2, ny1, nx, ny3, nStyle)
                    End If
                Next i
            Else
                ' The log layout matches the horizontal case; the forward direction puts 10 ^
                ' mi_XDisplayMin at the top edge.
                dLogStep = (Me.mi_XDisplayMax - Me.mi_XDisplayMin) / (Me.m_XMajorTicNum - 1)
                For i = 0 To Me.m_XMajorTicNum - 1
                    ' npos keeps this major's pixel row as the base for its minors.
                    ny = CInt(nRect.Top + (nRect.Height * i) / (Me.m_XMajorTicNum - 1))
                    npos = ny
                    nv1 = ny
                    ny1 = ny
                    ny3 = ny
                    nx3 = nx1 + Me.m_MajorTicLen
                    nx = nx2 - Me.m_MajorTicLen

                    If nTicmode = 1 Then
                        Draw3DTicLine(g, 1, nTicColor, nx2, ny1, nx, ny3, nStyle)
                    ElseIf nTicmode = 2 Then
                        Draw3DTicLine(g, 1, nTicColor, nx1, ny, nx3, nv1, nStyle)
                    ElseIf nTicmode = 3 Then
                        Draw3DTicLine(g, 1, nTicColor, nx1, ny, nx3, nv1, nStyle)
                        Draw3DTicLine(g, 1, nTicColor, nx2, ny1, nx, ny3, nStyle)
                    End If

                    ' These are the value bounds of this major interval, worked out the same way
                    ' as in the horizontal branch.
                    If Me.m_Direction = BS_Direction.BS_DRI_FORWARD Then
                        dMajorValue = Me.mi_XDisplayMin + i * dLogStep
                        dNextMajorValue = dMajorValue + dLogStep
                        dMajorValue = Math.Pow(10, dMajorValue)
                        dNextMajorValue = Math.Pow(10, dNextMajorValue)
                        dMinorStep = (dNextMajorValue - dMajorValue) / (Me.m_XMinorTicNum + 1)
                    Else
                        dMajorValue = Me.mi_XDisplayMax - i * dLogStep
                        dNextMajorValue = dMajorValue - dLogStep
                        dMajorValue = Math.Pow(10, dMajorValue)
                        dNextMajorValue = Math.Pow(10, dNextMajorValue)
                        dMinorStep = (dMajorValue - dNextMajorValue) / (Me.m_XMinorTicNum + 1)
                    End If

                    If i < Me.m_XMajorTicNum - 1 Then
                        For j = 1 To Me.m_XMinorTicNum
                            If Me.m_Direction = BS_Direction.BS_DRI_FORWARD Then
                                ' Each minor row is offset from npos by the scaled log distance,
                                ' just as the horizontal branch offsets columns.
                                ny = CInt(npos + nRect.Height / (Me.m_XMajorTicNum - 1) / dLogStep * (MyLog10(dMajorValue + j * dMinorStep) - MyLog10(dMajorValue)))
                            Else
                                ny = CInt(npos + nRect.Height / (Me.m_XMajorTicNum - 1) / dLogStep * (MyLog10(dMajorValue) - MyLog10(dMajorValue - j * dMinorStep)))
                            End If
                            nv1 = ny
                            ny1 = ny
                            ny3 = ny
                            ' Minor ticks use the short length on both sides.
                            nx3 = nx1 + Me.m_MinorTicLen
                            nx = nx2 - Me.m_MinorTicLen
                            If nTicmode = 1 Then
                                Draw3DTicLine(g, 1, nTicColor, nx2, ny1, nx, ny3, nStyle)
                            ElseIf nTicmode = 2 Then
                                Draw3DTicLine(g, 1, nTicColor, nx1, ny, nx3, nv1, nStyle)
                            ElseIf nTicmode = 3 Then
                                Draw3DTicLine(g, 1, nTicColor, nx1, ny, nx3, nv1, nStyle)
                                Draw3DTicLine(g, 1, nTicColor, nx2, ny1, nx, ny3, nStyle)
                            End If
                        Next j
                    End If
                Next i
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a scale line and ticks for each visible scale of one track, across the X axis. Each
    ''' scale gets its own band of the track, from StartPos to StopPos, along with its own counts,
    ''' color, offset, style and data type. TicMode 0 puts a scale on the left edge in orientation 0
    ''' and on the bottom edge otherwise; any other TicMode uses the opposite edge.
    ''' </summary>
    Private Sub DrawTrackYTicLine(ByVal g As Graphics, ByVal nTrackID As Integer)
        If Me.m_Tracks(nTrackID).Scales.Count = 0 Then Exit Sub
        Dim npos, stop_pos As Integer
        Dim i, j, k As Integer
        Dim nRect, sRect As Rectangle
        Dim ntic, nbigtic As Integer
        Dim nx, ny, nx1, nx2, nx3, nv1, ny1, ny2, ny3, ny4 As Integer
        Dim dLogStep, dMajorValue As Double
        Dim dNextMajorValue, dMinorStep As Double

        nRect = Me.m_Tracks(nTrackID).Rect

        ' sRect is reused for every scale. Only the pair of coordinates along the band is set, and
        ' only that pair is read later in the same orientation.
        For k = 0 To Me.m_Tracks(nTrackID).Scales.Count - 1
            ' A hidden scale is skipped entirely, including its scale line.
            If Me.m_Tracks(nTrackID).Scales.Item(k).Visible = False Then Continue For
            If Me.m_Orientation = 0 Then
                ' StartPos and StopPos are fractions of the track height, measured down from the
                ' top. Example: Top = 10, Height = 400, StartPos = 0.25 and StopPos = 0.75 give
                ' rows 110 and 310, a band 200 pixels tall.
                npos = nRect.Top + CInt(Me.m_Tracks(nTrackID).Scales.Item(k).StartPos * nRect.Height)
                stop_pos = nRect.Top + CInt(Me.m_Tracks(nTrackID).Scales.Item(k).StopPos * nRect.Height)
                ' The two ends are put in ascending order so that sRect gets a non-negative height
                ' even when StartPos is the larger fraction.
                If (npos > stop_pos) Then
                    Swap(npos, stop_pos)
                End If
                sRect.Y = npos
                sRect.Height = stop_pos - npos
            Else
                ' In the other orientation the fractions are measured leftward from the right
                ' edge, so a larger fraction lands further left.
                npos = nRect.Right - CInt(Me.m_Tracks(nTrackID).Scales.Item(k).StartPos * nRect.Width)
                stop_pos = nRect.Right - CInt(Me.m_Tracks(nTrackID).Scales.Item(k).StopPos * nRect.Width)
                If (npos > stop_pos) Then
                    Swap(npos, stop_pos)
                End If
                sRect.X = npos
                sRect.Width = stop_pos - npos
            End If

            ' The counting is the same as on the X axis, but per scale: nbigtic equal steps, with
            ' a major every ntic steps.
            nbigtic = (Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1) * (Me.m_Tracks(nTrackID).Scales.Item(k).MinorTicNum + 1)
            ntic = Me.m_Tracks(nTrackID).Scales.Item(k).MinorTicNum + 1

            If Me.m_Orientation = 0 Then
                ' Here ny1 and ny2 hold x positions. ny1 sits TicOffset pixels right of the track
                ' and ny2 sits TicOffset pixels left of it.
                ny1 = nRect.Right + Me.m_Tracks(nTrackID).Scales.Item(k).TicOffset
                ny2 = nRect.Left - Me.m_Tracks(nTrackID).Scales.Item(k).TicOffset

                ' TicMode 0 draws the scale line on the left and any other value draws it on the
                ' right. A styled line moves one pixel toward the track.
                If Me.m_Tracks(nTrackID).Scales.Item(k).TicMode = 0 Then
                    If Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle > 0 Then
                        Draw3DTicLine(g, 0, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, ny2 + 1, sRect.Top, ny2 + 1, sRect.Bottom, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                    Else
                        Draw3DTicLine(g, 0, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, ny2, sRect.Top, ny2, sRect.Bottom, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                    End If

                Else
                    If Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle > 0 Then
                        Draw3DTicLine(g, 0, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, ny1 - 1, sRect.Top, ny1 - 1, sRect.Bottom, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                    Else
                        Draw3DTicLine(g, 0, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, ny1, sRect.Top, ny1, sRect.Bottom, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                    End If
                End If

                ' Linear ticks step down from the top of the band. Left ticks reach to nx3 and
                ' right ticks to nx1, using the major or minor length.
                If Me.m_Tracks(nTrackID).Scales.Item(k).DataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                    For i = 0 To nbigtic
                        ny = CInt(sRect.Top + (sRect.Height * i) / nbigtic)
                        nv1 = ny
                        ny3 = ny
                        ny4 = ny
                        If i Mod ntic = 0 Then
                            nx1 = ny1 + Me.m_MajorTicLen
                            nx3 = ny2 - Me.m_MajorTicLen
                        Else
                            nx1 = ny1 + Me.m_MinorTicLen
                            nx3 = ny2 - Me.m_MinorTicLen
                        End If
                        ' Each tick starts and ends on the same row, so it is horizontal and drawn
                        ' with nXY = 1.
                        If Me.m_Tracks(nTrackID).Scales.Item(k).TicMode = 0 Then
                            Draw3DTicLine(g, 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, ny2, ny3, nx3, ny4, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                        Else
                            Draw3DTicLine(g, 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, ny1, ny, nx1, nv1, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                        End If
                    Next i
                Else
                    ' The shared fields mi_YDisplayMin and mi_YDisplayMax are read right after
                    ' Y_Convert runs for this scale. Keep this call ahead of dLogStep, or another
                    ' scale's limits may be used.
                    Me.Y_Convert(Me.m_Tracks(nTrackID).Scales.Item(k), True)

                    ' dLogStep is the exponent span of one major interval on this scale.
                    dLogStep = (Me.mi_YDisplayMax - Me.mi_YDisplayMin) / (Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1)
                    For i = 0 To Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1
                        ' Majors are spaced evenly down the band, and npos keeps the current
                        ' major's row for its minors.
                        ny = CInt(sRect.Top + (sRect.Height * i) / (Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1))
                        npos = ny
                        nv1 = ny
                        ny3 = ny
                        ny4 = ny
                        nx1 = ny1 + Me.m_MajorTicLen
                        nx3 = ny2 - Me.m_MajorTicLen

                        If Me.m_Tracks(nTrackID).Scales.Item(k).TicMode = 0 Then
                            Draw3DTicLine(g, 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, ny2, ny3, nx3, ny4, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                        Else
                            Draw3DTicLine(g, 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, ny1, ny, nx1, nv1, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                        End If

                        ' When Invert is False, the top major holds 10 ^ mi_YDisplayMax and values
                        ' fall going down. When Invert is True, the top starts at 10 ^
                        ' mi_YDisplayMin and values rise.
                        If Me.m_Tracks(nTrackID).Scales.Item(k).Invert = False Then
                            dMajorValue = Me.mi_YDisplayMax - i * dLogStep
                            dNextMajorValue = dMajorValue - dLogStep
                            dMajorValue = Math.Pow(10, dMajorValue)
                            dNextMajorValue = Math.Pow(10, dNextMajorValue)
                            dMinorStep = (dMajorValue - dNextMajorValue) / (Me.m_Tracks(nTrackID).Scales.Item(k).MinorTicNum + 1)
                        Else
                            dMajorValue = Me.mi_YDisplayMin + i * dLogStep
                            dNextMajorValue = dMajorValue + dLogStep
                            dMajorValue = Math.Pow(10, dMajorValue)
                            dNextMajorValue = Math.Pow(10, dNextMajorValue)
                            dMinorStep = (dNextMajorValue - dMajorValue) / (Me.m_Tracks(nTrackID).Scales.Item(k).MinorTicNum + 1)
                        End If

                        ' As on the X axis, no minors follow the last major.
                        If i < Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1 Then
                            For j = 1 To Me.m_Tracks(nTrackID).Scales.Item(k).MinorTicNum
                                If Me.m_Tracks(nTrackID).Scales.Item(k).Invert = False Then
                                    ' The distance from the major tick grows as the value falls
                                    ' below dMajorValue. Since j is at most MinorTicNum,
                                    ' dMajorValue - j * dMinorStep stays above dNextMajorValue,
                                    ' which is above zero.
                                    ny = CInt(npos + sRect.Height / (Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1) / dLogStep * (MyLog10(dMajorValue) - MyLog10(dMajorValue - j * dMinorStep)))
                                Else
                                    ' On an inverted scale, the offset grows with the value's log
                                    ' distance above dMajorValue. Example: majors 1 and 10,
                                    ' dLogStep = 1, 8 minors and a 90-pixel interval give the
                                    ' value 2 for j = 1, placed 90 * 0.301 ≈ 27 pixels below the
                                    ' major.
                                    ny = CInt(npos + sRect.Height / (Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1) / dLogStep * (MyLog10(dMajorValue + j * dMinorStep) - MyLog10(dMajorValue)))
                                End If
                                nv1 = ny
                                ny3 = ny
                                ny4 = ny
                                nx1 = ny1 + Me.m_MinorTicLen
                                nx3 = ny2 - Me.m_MinorTicLen
                                If Me.m_Tracks(nTrackID).Scales.Item(k).TicMode = 0 Then
                                    Draw3DTicLine(g, 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, ny2, ny3, nx3, ny4, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                                Else
                                    Draw3DTicLine(g, 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, ny1, ny, nx1, nv1, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                                End If
                            Next j
                        End If
                    Next i
                End If
            Else
                ' Here the band runs along the width, and ny1 and ny2 are true rows, TicOffset
                ' pixels below the bottom edge and above the top edge.
                ny1 = nRect.Bottom + Me.m_Tracks(nTrackID).Scales.Item(k).TicOffset
                ny2 = nRect.Top - Me.m_Tracks(nTrackID).Scales.Item(k).TicOffset
                ' TicMode 0 puts the scale line below the track, and any other value puts it
                ' above.
                If Me.m_Tracks(nTrackID).Scales.Item(k).TicMode = 0 Then
                    If Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle > 0 Then
                        Draw3DTicLine(g, 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, sRect.Left, ny1 - 1, sRect.Right, ny1 - 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                    Else
                        Draw3DTicLine(g, 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, sRect.Left, ny1, sRect.Right, ny1, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                    End If

                Else
                    If Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle > 0 Then
                        Draw3DTicLine(g, 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, sRect.Left, ny2 + 1, sRect.Right, ny2 + 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                    Else
                        Draw3DTicLine(g, 1, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, sRect.Left, ny2, sRect.Right, ny2, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                    End If
                End If

                ' Linear ticks step rightward across the band. Bottom ticks grow downward and top
                ' ticks grow upward.
                If Me.m_Tracks(nTrackID).Scales.Item(k).DataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                    For i = 0 To nbigtic
                        nx = CInt(sRect.Left + (sRect.Width * i) / nbigtic)
                        nx1 = nx
                        nx2 = nx
                        nx3 = nx
                        If i Mod ntic = 0 Then
                            ny3 = ny1 + Me.m_MajorTicLen
                            ny4 = ny2 - Me.m_MajorTicLen
                        Else
                            ny3 = ny1 + Me.m_MinorTicLen
                            ny4 = ny2 - Me.m_MinorTicLen
                        End If
                        If Me.m_Tracks(nTrackID).Scales.Item(k).TicMode = 0 Then
                            Draw3DTicLine(g, 0, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, nx, ny1, nx1, ny3, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                        Else
                            Draw3DTicLine(g, 0, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, nx2, ny2, nx3, ny4, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                        End If
                    Next i
                Else
                    ' As in the other orientation, dLogStep depends on the limits that are current
                    ' after Y_Convert for this scale.
                    Me.Y_Convert(Me.m_Tracks(nTrackID).Scales.Item(k), True)

                    ' This is the exponent span of one major interval, taken from the limits that
                    ' are current after Y_Convert.
                    dLogStep = (Me.mi_YDisplayMax - Me.mi_YDisplayMin) / (Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1)
                    For i = 0 To Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1
                        ' npos keeps this major's column as the base for its minors.
                        nx = CInt(sRect.Left + (sRect.Width * i) / (Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1))
                        npos = nx
                        nx1 = nx
                        nx2 = nx
                        nx3 = nx
                        ny3 = ny1 + Me.m_MajorTicLen
                        ny4 = ny2 - Me.m_MajorTicLen
                        If Me.m_Tracks(nTrackID).Scales.Item(k).TicMode = 0 Then
                            Draw3DTicLine(g, 0, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, nx, ny1, nx1, ny3, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                        Else
                            Draw3DTicLine(g, 0, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, nx2, ny2, nx3, ny4, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                        End If

                        ' In this orientation, Invert False puts 10 ^ mi_YDisplayMin at the left
                        ' end of the band, with values rising to the right. Invert True starts
                        ' from the maximum instead.
                        If Me.m_Tracks(nTrackID).Scales.Item(k).Invert = False Then
                            dMajorValue = Me.mi_YDisplayMin + i * dLogStep
                            dNextMajorValue = dMajorValue + dLogStep
                            dMajorValue = Math.Pow(10, dMajorValue)
                            dNextMajorValue = Math.Pow(10, dNextMajorValue)
                            dMinorStep = (dNextMajorValue - dMajorValue) / (Me.m_Tracks(nTrackID).Scales.Item(k).MinorTicNum + 1)
                        Else
                            dMajorValue = Me.mi_YDisplayMax - i * dLogStep
                            dNextMajorValue = dMajorValue - dLogStep
                            dMajorValue = Math.Pow(10, dMajorValue)
                            dNextMajorValue = Math.Pow(10, dNextMajorValue)
                            dMinorStep = (dMajorValue - dNextMajorValue) / (Me.m_Tracks(nTrackID).Scales.Item(k).MinorTicNum + 1)
                        End If

                        ' As before, no minors follow the last major.
                        If i < Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1 Then
                            For j = 1 To Me.m_Tracks(nTrackID).Scales.Item(k).MinorTicNum
                                If Me.m_Tracks(nTrackID).Scales.Item(k).Invert = False Then
                                    nx = CInt(npos + sRect.Width / (Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1) / dLogStep * (MyLog10(dMajorValue + j * dMinorStep) - MyLog10(dMajorValue)))
                                Else
                                    nx = CInt(npos + sRect.Width / (Me.m_Tracks(nTrackID).Scales.Item(k).MajorTicNum - 1) / dLogStep * (MyLog10(dMajorValue) - MyLog10(dMajorValue - j * dMinorStep)))
                                End If
                                nx1 = nx
                                nx2 = nx
                                nx3 = nx
                                ny3 = ny1 + Me.m_MinorTicLen
                                ny4 = ny2 - Me.m_MinorTicLen
                                If Me.m_Tracks(nTrackID).Scales.Item(k).TicMode = 0 Then
                                    Draw3DTicLine(g, 0, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, nx, ny1, nx1, ny3, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                                Else
                                    Draw3DTicLine(g, 0, Me.m_Tracks(nTrackID).Scales.Item(k).TicColor, nx2, ny2, nx3, ny4, Me.m_Tracks(nTrackID).Scales.Item(k).TicLineStyle)
                                End If
                            Next j
                        End If
                    Next i
                End If
            End If
        Next k
    End Sub

    ''' <summary>
    ''' Draws one line in nColor, after first drawing an optional shade line offset by one pixel.
    ''' With nXY = 0 the shade moves sideways, for vertical lines; with any other value it moves up
    ''' or down, for horizontal lines. Style 1 is translucent white toward the lower coordinate,
    ''' style 2 is fainter white toward the higher one, style 3 is translucent black toward the
    ''' higher one and style 4 is translucent black toward the lower one. Any other style draws no
    ''' shade.
    ''' </summary>
    Private Sub Draw3DTicLine(ByVal g As Graphics, ByVal nXY As Integer, ByVal nColor As Color, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal nStyle As Integer)
        Dim nP, nWP, nBP, nBBP As Pen

        ' Alpha values of 160 and 128 make the shades partly transparent, so the background shows
        ' through them.
        nWP = New Pen(System.Drawing.Color.FromArgb(160, Color.White))
        nBBP = New Pen(System.Drawing.Color.FromArgb(128, Color.White))
        nBP = New Pen(System.Drawing.Color.FromArgb(160, Color.Black))

        If nXY = 0 Then
            Select Case nStyle
                Case 1
                    g.DrawLine(nWP, X1 - 1, Y1, X2 - 1, Y2)
                Case 2
                    g.DrawLine(nBBP, X1 + 1, Y1, X2 + 1, Y2)
                Case 3
                    g.DrawLine(nBP, X1 + 1, Y1, X2 + 1, Y2)
                Case 4
                    g.DrawLine(nBP, X1 - 1, Y1, X2 - 1, Y2)
            End Select
        Else
            Select Case nStyle
                Case 1
                    g.DrawLine(nWP, X1, Y1 - 1, X2, Y2 - 1)
                Case 2
                    g.DrawLine(nBBP, X1, Y1 + 1, X2, Y2 + 1)
                Case 3
                    g.DrawLine(nBP, X1, Y1 + 1, X2, Y2 + 1)
                Case 4
                    g.DrawLine(nBP, X1, Y1 - 1, X2, Y2 - 1)
            End Select
        End If
        ' The main line is drawn last, so it covers any overlap with the shade.
        nP = New Pen(nColor)
        g.DrawLine(nP, X1, Y1, X2, Y2)
        ' All four pens are created on every call, so each one is disposed here before the method
        ' returns, releasing its GDI+ resources.
        If nP IsNot Nothing Then
            nP.Dispose()
            nP = Nothing
        End If
        If nWP IsNot Nothing Then
            nWP.Dispose()
            nWP = Nothing
        End If
        If nBBP IsNot Nothing Then
            nBBP.Dispose()
            nBBP = Nothing
        End If
        If nBP IsNot Nothing Then
            nBP.Dispose()
            nBP = Nothing
        End If
    End Sub


End Class
