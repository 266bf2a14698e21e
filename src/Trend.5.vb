' Turns mouse input on the trend chart into changes of its shown ranges, and draws the Y range
' sliders and the data cursor that go with those ranges. DrawYDisplaySld stores each slider's
' rectangle in its scale's rcYDisplaySld. GetYDisplaySldClick hit-tests those stored rectangles
' and records the track, scale and slider index in mi_YDispSld* fields, which MoveYDisplaySld then
' reads, so a slider can be grabbed only after it has been drawn and clicked. The Y move methods
' work on mi_YMin, mi_YMax, mi_YDisplayMin and mi_YDisplayMax between a Y_Convert(itemY, True)
' call and a Y_Convert(itemY, False) call, and then redraw. The X slider methods change
' mi_XDisplayMin or mi_XDisplayMax over the last track's rectangle, and the cursor methods map
' positions to values through the same display ranges.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Math
Imports TALSALIA.Win.TrendComponent.Design
Imports System.Drawing.Drawing2D


Partial Public Class Trend
	Inherits System.Windows.Forms.UserControl

#Region "Private methond Draw or Graphic related"

#Region "Y Position Changed slders"
       ''' <summary>
       ''' Drags both Y sliders of one scale as a pair, so the shown window keeps its span and only
       ''' shifts within mi_YMin..mi_YMax. The track, the scale and the grab offset come from
       ''' mi_YTwoSldTrackID, mi_YTwoSldScaleID and mi_TwoSldDeltaY.
       ''' </summary>
       Private Sub MoveYTwoSlds(ByVal X As Integer, ByVal Y As Integer)
           Dim rcClient As Rectangle = m_Tracks(mi_YTwoSldTrackID).Rect

           Dim itemY As ScaleItem = m_Tracks(mi_YTwoSldTrackID).Scales(mi_YTwoSldScaleID)
           ' The sliders move over the scale's own band of the track, where they are drawn.
           rcClient = GetScaleBand(rcClient, itemY)

           Y_Convert(itemY, True)

           ' The span is taken once, after the opening Y_Convert call, so it is in the same units
           ' as mi_YMax and mi_YMin below; the new minimum is derived from it at the end, which
           ' keeps the span exact.
           Dim nYDelta As Double = mi_YDisplayMax - mi_YDisplayMin
           Dim nYDisplayMax As Double

           If m_Orientation = TREND_CLICK.TREND_HORZ Then
               If Not itemY.Invert Then
                   ' The pixel offset from the band top, less the grab offset mi_TwoSldDeltaY,
                   ' as a fraction of the height gives how far the display maximum sits below
                   ' YMax. With a 200 px track at top 0, Y of 50, no grab offset and range
                   ' 0..100, the maximum becomes 75.
                   nYDisplayMax = mi_YMax - (mi_YMax - mi_YMin) * (Y - rcClient.Top - mi_TwoSldDeltaY) / rcClient.Height
               Else
                   ' With Invert the scale runs upward, so the offset is measured up from the band
                   ' bottom instead of down from the top.
                   nYDisplayMax = mi_YMax - (mi_YMax - mi_YMin) * (rcClient.Bottom - Y - mi_TwoSldDeltaY) / rcClient.Height
               End If
           Else

               If Not itemY.Invert Then
                   ' In the vertical layout the value axis runs along the width, and larger values
                   ' sit to the right. With a band from 0 to 200, X of 150, no grab offset and
                   ' range 0..100, the maximum becomes 100 - 100*50/200 = 75.
                   nYDisplayMax = mi_YMax - (mi_YMax - mi_YMin) * (rcClient.Right - X - mi_TwoSldDeltaY) / rcClient.Width
               Else
                   nYDisplayMax = mi_YMax - (mi_YMax - mi_YMin) * (X - rcClient.Left - mi_TwoSldDeltaY) / rcClient.Width
               End If
           End If

           ' Keeps the window's lower edge from going under mi_YMin. With range 0..100, a span of
           ' 30 and a computed maximum of 20, the maximum becomes 30 and the minimum becomes 0.
           If nYDisplayMax < mi_YMin + nYDelta Then
               nYDisplayMax = mi_YMin + nYDelta

           End If

           ' This clamp runs second, so if the span is wider than the full range it wins, and the
           ' minimum then ends below mi_YMin.
           If nYDisplayMax > mi_YMax Then
               nYDisplayMax = mi_YMax
           End If

           mi_YDisplayMax = nYDisplayMax
           mi_YDisplayMin = nYDisplayMax - nYDelta

           ' Closes the Y_Convert pair opened above; it must come after the display fields are
           ' written and before DrawGraph repaints with them.
           Y_Convert(itemY, False)
           DrawGraph()

       End Sub
#End Region


#Region "XPos Left SLider"
       ''' <summary>
       ''' Drags the left X slider over the last track's rectangle. The slider cannot pass the right
       ''' slider. Once the mouse is more than half a slider width beyond the right slider's left
       ''' edge, the drag is handed over by setting mi_MouseClick to TREND_LEFTSLIDER_RIGHT and
       ''' nothing moves. Within half a width on either side of that edge, the mouse is ignored.
       ''' Example: with the right slider at left 300 and width 10, X above 305 hands over, X up to
       ''' 295 moves, and 296..305 does nothing.
       ''' </summary>
       Private Sub MoveXLeftSld(ByVal X As Integer, ByVal Y As Integer)
           Dim itemRect As Rectangle = m_Tracks(m_Tracks.Count - 1).Rect
           Dim NewPos As Double
           If m_Orientation = TREND_CLICK.TREND_HORZ Then

               If X > mi_rcRightSld.Left + mi_rcRightSld.Width / 2.0 Then
                   mi_MouseClick = TREND_CLICK.TREND_LEFTSLIDER_RIGHT
                   Return
               Else
                   If X <= mi_rcRightSld.Left - mi_rcRightSld.Width / 2.0 Then
                       If m_Direction = TREND_SCALE_ORIENT.TREND_LEFT Then
                           ' With TREND_LEFT, values grow from the left edge. On a 400 px track at
                           ' left 0 with range 0..100, X of 100 gives 25.
                           NewPos = mi_XMin + ((mi_XMax - mi_XMin) * (X - itemRect.Left)) / itemRect.Width
                       Else
                           ' With the reversed direction, values grow from the right edge, so the
                           ' same X of 100 on that track gives 75.
                           NewPos = mi_XMin + ((mi_XMax - mi_XMin) * (itemRect.Right - X)) / itemRect.Width
                       End If
                   Else
                       Return
                   End If
               End If
           Else
               If Y > mi_rcRightSld.Top + mi_rcRightSld.Height / 2.0 Then
                   mi_MouseClick = TREND_CLICK.TREND_LEFTSLIDER_RIGHT
                   Return
               Else
                   If Y <= mi_rcRightSld.Top - mi_rcRightSld.Height / 2.0 Then
                       If m_Direction = TREND_SCALE_ORIENT.TREND_LEFT Then
                           NewPos = mi_XMin + ((mi_XMax - mi_XMin) * (Y - itemRect.Top)) / itemRect.Height
                       Else
                           NewPos = mi_XMin + ((mi_XMax - mi_XMin) * (itemRect.Bottom - Y)) / itemRect.Height
                       End If
                   Else
                       Return
                   End If
               End If
           End If

           ' Clamps to the full X range in case the mouse has left the track.
           If NewPos > mi_XMax Then NewPos = mi_XMax
           If NewPos < mi_XMin Then NewPos = mi_XMin
           ' With TREND_LEFT the left-hand slider sets the display minimum. With the reversed axis
           ' the left-hand slider sits on the larger values, so it sets the display maximum.
           If m_Direction = TREND_SCALE_ORIENT.TREND_LEFT Then
               mi_XDisplayMin = NewPos
           Else
               mi_XDisplayMax = NewPos
           End If

           cstRedrawDynamic()
       End Sub
#End Region

#Region "XPos Right SLider"
       ''' <summary>
       ''' Mirror of MoveXLeftSld for the right X slider. When the mouse goes left of the left
       ''' slider's centre, it hands the drag over by setting TREND_RIGHTSLIDER_LEFT. The slider
       ''' moves only once the mouse is at least half a right-slider width past the left slider's
       ''' far edge. Example: with the left slider at 100 and both widths 10, X under 105 hands
       ''' over, X from 115 up moves, and 105..114 is ignored.
       ''' </summary>
       Private Sub MoveXRightSld(ByVal X As Integer, ByVal Y As Integer)
           Dim itemRect As Rectangle = m_Tracks(m_Tracks.Count - 1).Rect

           Dim NewPos As Double
           If m_Orientation = TREND_CLICK.TREND_HORZ Then
               ' Left + Width - Width/2 is the centre of the left slider.
               If X < mi_rcLeftSld.Left + mi_rcLeftSld.Width - mi_rcLeftSld.Width / 2.0 Then
                   mi_MouseClick = TREND_CLICK.TREND_RIGHTSLIDER_LEFT
                   Return
               Else
                   If X >= mi_rcLeftSld.Left + mi_rcLeftSld.Width + mi_rcRightSld.Width / 2.0 Then
                       If m_Direction = TREND_SCALE_ORIENT.TREND_LEFT Then
                           NewPos = mi_XMin + ((mi_XMax - mi_XMin) * (X - itemRect.Left)) / itemRect.Width
                       Else
                           NewPos = mi_XMin + ((mi_XMax - mi_XMin) * (itemRect.Right - X)) / itemRect.Width
                       End If
                   Else
                       Return
                   End If
               End If
           Else
               ' In the vertical layout the same hand-over and dead-zone rules are applied along
               ' Y.
               If Y < mi_rcLeftSld.Top + mi_rcLeftSld.Height / 2.0 Then
                   mi_MouseClick = TREND_CLICK.TREND_RIGHTSLIDER_LEFT
                   Return
               Else
                   If Y >= mi_rcLeftSld.Top + mi_rcLeftSld.Height + mi_rcRightSld.Height / 2.0 Then
                       If m_Direction = TREND_SCALE_ORIENT.TREND_LEFT Then
                           NewPos = mi_XMin + ((mi_XMax - mi_XMin) * (Y - itemRect.Top)) / itemRect.Height
                       Else
                           NewPos = mi_XMin + ((mi_XMax - mi_XMin) * (itemRect.Bottom - Y)) / itemRect.Height
                       End If
                   Else
                       Return
                   End If
               End If
           End If

           ' Clamps to the full X range in case the mouse has left the track.
           If NewPos > mi_XMax Then NewPos = mi_XMax
           If NewPos < mi_XMin Then NewPos = mi_XMin

           ' The right-hand slider sets the display maximum with TREND_LEFT, and the display
           ' minimum on the reversed axis.
           If m_Direction = TREND_SCALE_ORIENT.TREND_LEFT Then
               mi_XDisplayMax = NewPos
           Else
               mi_XDisplayMin = NewPos
           End If

           cstRedrawDynamic()
       End Sub
#End Region

#Region "Y Position"
       ''' <summary>
       ''' For each scale of a track that is both Visible and SliderVisible, places two sliders
       ''' beside the scale's band and draws them. Index 0 marks mi_YDisplayMax and index 1 marks
       ''' mi_YDisplayMin. The rectangles are also copied into itemY.rcYDisplaySld, which is what
       ''' hit testing and dragging read.
       ''' </summary>
       Private Sub DrawYDisplaySld(ByVal g As Graphics, ByVal nTrackID As Integer)
           Dim rcYDisplaySld(1) As Rectangle
           Dim I As Integer

           ' A track with no scales draws nothing.
           If m_Tracks(nTrackID).Scales.Count = 0 Then Return
           ' loop for all scales
           For Each itemY As ScaleItem In m_Tracks(nTrackID).Scales
               If itemY.Visible And itemY.SliderVisible Then
                   '因为游标位置可以移动，恢复原来状态,同时对象的Scale比例也要恢复，为了计算游标的位置，因为计算需要使用Scale

                   Y_Convert(itemY, True)

                   Dim rcClient As Rectangle = m_Tracks(nTrackID).Rect
                   Dim rcYRange As Rectangle = rcClient
                   Dim rectStart, rectStop As Integer
                   If m_Orientation = TREND_CLICK.TREND_HORZ Then
                       ' StartPos and StopPos are fractions of the track height that mark the
                       ' scale's band. With a track at top 0 and height 200, and fractions 0.25
                       ' and 0.75, the band runs from 50 to 150. The swap lets the fractions be
                       ' given in either order.
                       rectStart = rcClient.Top + CInt(itemY.StartPos * rcClient.Height)
                       rectStop = rcClient.Top + CInt(itemY.StopPos * rcClient.Height)
                       If rectStart > rectStop Then
                           Swap(rectStart, rectStop)
                       End If
                       rcYRange.Y = rectStart
                       rcYRange.Height = rectStop - rectStart
                   Else
                       ' In the vertical layout the fractions are measured leftward from the
                       ' track's right edge.
                       rectStart = rcClient.Right - CInt(itemY.StartPos * rcClient.Width)
                       rectStop = rcClient.Right - CInt(itemY.StopPos * rcClient.Width)
                       If rectStart > rectStop Then
                           Swap(rectStart, rectStop)
                       End If
                       rcYRange.X = rectStart
                       rcYRange.Width = rectStop - rectStart
                   End If

                   If m_Orientation = TREND_CLICK.TREND_HORZ Then
                       ' Horizontally a slider is SLIDERSIZE1 wide and SLIDERSIZE2 tall; the
                       ' vertical branch swaps the two sizes.
                       rcYDisplaySld(0).Width = SLIDERSIZE1
                       rcYDisplaySld(0).Height = SLIDERSIZE2

                       ' TREND_OUT puts the sliders left of the band, TicOffset away from it; any
                       ' other tic mode puts them right of the band.
                       If itemY.TicMode = TREND_TIC.TREND_OUT Then
                           rcYDisplaySld(0).X = rcYRange.Left - itemY.TicOffset - rcYDisplaySld(0).Width
                       Else
                           rcYDisplaySld(0).X = rcYRange.Right + itemY.TicOffset
                       End If

                       ' Slider 1 starts as a copy so it shares slider 0's size and cross
                       ' position; only its position along the value axis is set apart.
                       rcYDisplaySld(1) = rcYDisplaySld(0)

                       If Not itemY.Invert Then
                           ' Places slider 0 by how far the display maximum is below the full
                           ' maximum, then centres it on that point. With the band at top 50 and
                           ' height 100, range 0..100 and display maximum 80, the centre is at 70.
                           rcYDisplaySld(0).Y = rcYRange.Top + rcYRange.Height * (mi_YMax - mi_YDisplayMax) / (mi_YMax - mi_YMin) - rcYDisplaySld(0).Height / 2.0
                       Else
                           rcYDisplaySld(0).Y = rcYRange.Bottom - rcYRange.Height * (mi_YMax - mi_YDisplayMax) / (mi_YMax - mi_YMin) - rcYDisplaySld(0).Height / 2.0
                       End If

                       If Not itemY.Invert Then
                           rcYDisplaySld(1).Y = rcYRange.Top + rcYRange.Height * (mi_YMax - mi_YDisplayMin) / (mi_YMax - mi_YMin) - rcYDisplaySld(1).Height / 2.0
                       Else
                           rcYDisplaySld(1).Y = rcYRange.Bottom - rcYRange.Height * (mi_YMax - mi_YDisplayMin) / (mi_YMax - mi_YMin) - rcYDisplaySld(1).Height / 2.0
                       End If
                   Else


                       rcYDisplaySld(0).Height = SLIDERSIZE1
                       rcYDisplaySld(0).Width = SLIDERSIZE2

                       If itemY.TicMode = TREND_TIC.TREND_OUT Then
                           rcYDisplaySld(0).Y = rcYRange.Bottom + itemY.TicOffset
                       Else
                           rcYDisplaySld(0).Y = rcYRange.Top - itemY.TicOffset - rcYDisplaySld(0).Height
                       End If

                       rcYDisplaySld(1) = rcYDisplaySld(0)

                       If Not itemY.Invert Then
                           ' In the vertical layout, values grow rightward from the band's left
                           ' edge, or leftward from its right edge with Invert. The centring
                           ' subtracts half the slider width.
                           rcYDisplaySld(0).X = rcYRange.Left + rcYRange.Width * (mi_YDisplayMax - mi_YMin) / (mi_YMax - mi_YMin) - rcYDisplaySld(0).Width / 2.0
                       Else
                           rcYDisplaySld(0).X = rcYRange.Right - rcYRange.Width * (mi_YDisplayMax - mi_YMin) / (mi_YMax - mi_YMin) - rcYDisplaySld(0).Width / 2.0
                       End If

                       If Not itemY.Invert Then
                           rcYDisplaySld(1).X = rcYRange.Left + rcYRange.Width * (mi_YDisplayMin - mi_YMin) / (mi_YMax - mi_YMin) - rcYDisplaySld(1).Width / 2.0
                       Else
                           rcYDisplaySld(1).X = rcYRange.Right - rcYRange.Width * (mi_YDisplayMin - mi_YMin) / (mi_YMax - mi_YMin) - rcYDisplaySld(1).Width / 2.0
                       End If
                   End If

                   ' The stored rectangles are the clickable areas, so they change only when this
                   ' method runs.
                   For I = 0 To 1
                       itemY.rcYDisplaySld(I).X = rcYDisplaySld(I).Left
                       itemY.rcYDisplaySld(I).Y = rcYDisplaySld(I).Top
                       itemY.rcYDisplaySld(I).Width = rcYDisplaySld(I).Width
                       itemY.rcYDisplaySld(I).Height = rcYDisplaySld(I).Height

                       If m_Orientation = TREND_CLICK.TREND_HORZ Then
                           If itemY.TicMode = TREND_TIC.TREND_OUT Then
                               If Not mi_YDispSldLeftPic Is Nothing Then
                                   ' DrawIcon uses only the top-left corner and draws the icon at
                                   ' its own size. A black outline of the rectangle is the
                                   ' fallback when no icon is set.
                                   g.DrawIcon(mi_YDispSldLeftPic, rcYDisplaySld(I).Left, rcYDisplaySld(I).Top)
                               Else
                                   g.DrawRectangle(Pens.Black, rcYDisplaySld(I))
                               End If
                           Else
                               If Not mi_YDispSldRightPic Is Nothing Then
                                   g.DrawIcon(mi_YDispSldRightPic, rcYDisplaySld(I).Left, rcYDisplaySld(I).Top)
                               Else
                                   g.DrawRectangle(Pens.Black, rcYDisplaySld(I))
                               End If
                           End If
                       Else
                           If itemY.TicMode = TREND_TIC.TREND_OUT Then
                               ' The vertical layout reuses the X slider's up and down icons.
                               If Not mi_XDispSldUpPic Is Nothing Then
                                   g.DrawIcon(mi_XDispSldUpPic, rcYDisplaySld(I).Left, rcYDisplaySld(I).Top)
                               Else
                                   g.DrawRectangle(Pens.Black, rcYDisplaySld(I))
                               End If
                           Else
                               If Not mi_XDispSldDownPic Is Nothing Then
                                   g.DrawIcon(mi_XDispSldDownPic, rcYDisplaySld(I).Left, rcYDisplaySld(I).Top)
                               Else
                                   g.DrawRectangle(Pens.Black, rcYDisplaySld(I))
                               End If
                           End If
                       End If
                   Next
               End If

           Next itemY

       End Sub

       ''' <summary>
       ''' Draws the Y sliders for each track in index order.
       ''' </summary>
       Private Sub DrawAllYDisplaySld(ByVal g As Graphics)
           Dim nCount As Integer = m_Tracks.Count - 1
           Dim nTrackID As Integer

           For nTrackID = 0 To nCount
               DrawYDisplaySld(g, nTrackID)
           Next
       End Sub

       ''' <summary>
       ''' Returns 1 when the point lies in a stored Y slider rectangle of a scale with
       ''' SliderVisible set, and 0 otherwise. On a hit it records the track, scale and slider index
       ''' for MoveYDisplaySld. Tracks, scales and the two sliders are scanned in order, and the
       ''' first hit wins.
       ''' </summary>
       Private Function GetYDisplaySldClick(ByVal X As Integer, ByVal Y As Integer) As Integer
           Dim bFind As Integer = 0
           Dim i, j, idx As Integer
           Dim nRect As Rectangle

           For i = 0 To m_Tracks.Count - 1
               For j = 0 To m_Tracks(i).Scales.Count - 1
                   'm_Scales(i).YDisplaySld association SliderVisible
                   If m_Tracks(i).Scales(j).SliderVisible Then
                       For idx = 0 To 1
                           nRect = m_Tracks(i).Scales(j).rcYDisplaySld(idx)
                           If nRect.Contains(X, Y) Then
                               bFind = 1
                               ' The jump leaves i, j and idx at the hit's values; a normal loop
                               ' exit would step them past the ends.
                               GoTo lblFind
                           End If
                       Next idx
                   End If
               Next j
           Next i
lblFind:
           ' On a miss the recorded indexes keep their earlier values.
           If bFind = 1 Then
               mi_YDispSldTrack = i
               mi_YDispSldScale = j
               mi_YDispSldIndex = idx
           End If

           Return bFind
       End Function

       ''' <summary>
       ''' Drags one Y slider of the scale recorded by GetYDisplaySldClick. The mouse is clamped
       ''' into the scale's band. If it goes past the centre of the other slider, the drag switches
       ''' to that slider by changing mi_YDispSldIndex, and nothing moves this time. Within a
       ''' slider-sized zone next to the other slider, the mouse is ignored.
       ''' </summary>
       Private Sub MoveYDisplaySld(ByVal X As Integer, ByVal Y As Integer)

           Dim nTrackID As Integer
           Dim nScaleID As Integer
           Dim nIndex As Integer
           Dim nYPos As Integer
           Dim rcClient As Rectangle
           Dim rectStart, rectStop As Integer
           Dim nYDisplaySld As Double

           nTrackID = mi_YDispSldTrack
           nScaleID = mi_YDispSldScale
           nIndex = mi_YDispSldIndex


           rcClient = m_Tracks(nTrackID).Rect

           Dim rcYRange As Rectangle = rcClient

           If m_Orientation = TREND_CLICK.TREND_HORZ Then
               ' Rebuilds the scale's band the same way DrawYDisplaySld does, so the mouse maps
               ' onto the area where the sliders were drawn.
               rectStart = rcClient.Top + CInt(m_Tracks(nTrackID).Scales(nScaleID).StartPos * rcClient.Height)
               rectStop = rcClient.Top + CInt(m_Tracks(nTrackID).Scales(nScaleID).StopPos * rcClient.Height)
               If rectStart > rectStop Then
                   Swap(rectStart, rectStop)
               End If
               rcYRange.Y = rectStart
               rcYRange.Height = rectStop - rectStart
           Else
               rectStart = rcClient.Right - CInt(m_Tracks(nTrackID).Scales(nScaleID).StartPos * rcClient.Width)
               rectStop = rcClient.Right - CInt(m_Tracks(nTrackID).Scales(nScaleID).StopPos * rcClient.Width)
               If rectStart > rectStop Then
                   Swap(rectStart, rectStop)
               End If
               rcYRange.X = rectStart
               rcYRange.Width = rectStop - rectStart
           End If


           'ajust the position of the mouse if it is outside the scales
           If m_Orientation = TREND_CLICK.TREND_HORZ Then
               ' Clamping keeps the computed value inside mi_YMin..mi_YMax. With the band from 50
               ' to 150, a Y of 20 is treated as 50, which maps to mi_YMax.
               If Y < rcYRange.Top Then
                   nYPos = rcYRange.Top
               ElseIf Y > rcYRange.Bottom Then
                   nYPos = rcYRange.Bottom
               Else
                   nYPos = Y

               End If
           Else
               If X < rcYRange.Left Then
                   nYPos = rcYRange.Left
               ElseIf X > rcYRange.Right Then
                   nYPos = rcYRange.Right
               Else
                   nYPos = X
               End If
           End If
           Dim itemY As ScaleItem = m_Tracks(nTrackID).Scales(nScaleID)
           '因为游标位置可以移动，恢复原来状态,同时对象的Scale比例也要恢复，为了计算游标的位置，因为计算需要使用Scale
           Y_Convert(itemY, True)

           'check the borders
           If nIndex = 0 Then
               ' Slider 0 is the display-maximum slider, and slider 1's stored rectangle is the
               ' limit it is checked against.
               If m_Orientation = TREND_CLICK.TREND_HORZ Then
                   If Not itemY.Invert Then
                       If nYPos > itemY.rcYDisplaySld(1).Top + itemY.rcYDisplaySld(1).Height / 2.0 Then
                           mi_YDispSldIndex = 1
                           Return
                       Else
                           If nYPos <= itemY.rcYDisplaySld(1).Top - itemY.rcYDisplaySld(1).Height / 2.0 Then
                               ' The full range is mapped over the band measured down from its
                               ' top. With the band at 50..150, range 0..100 and a position of 70,
                               ' the value is 100 - 100*20/100 = 80.
                               nYDisplaySld = mi_YMax - (mi_YMax - mi_YMin) * (nYPos - rcYRange.Top) / rcYRange.Height
                           Else
                               Return
                           End If
                       End If
                   Else
                       If nYPos < itemY.rcYDisplaySld(1).Bottom - itemY.rcYDisplaySld(1).Height / 2.0 Then
                           mi_YDispSldIndex = 1
                           Return
                       Else
                           If nYPos >= itemY.rcYDisplaySld(1).Bottom + itemY.rcYDisplaySld(1).Height / 2.0 Then
                               ' With Invert the maximum slider sits toward the bottom, so the
                               ' position is measured up from the band bottom and the switch
                               ' happens when the mouse goes above slider 1's centre.
                               nYDisplaySld = mi_YMax - (mi_YMax - mi_YMin) * (rcYRange.Bottom - nYPos) / rcYRange.Height
                           Else
                               Return
                           End If
                       End If
                   End If
               Else
                   If Not itemY.Invert Then
                       If nYPos < itemY.rcYDisplaySld(1).Left + itemY.rcYDisplaySld(1).Width / 2.0 Then
                           mi_YDispSldIndex = 1
                           Return
                       Else
                           ' In the vertical layout the value grows rightward. The mouse must be
                           ' at least half a width beyond slider 1's right edge before slider 0
                           ' moves.
                           If nYPos >= itemY.rcYDisplaySld(1).Left + itemY.rcYDisplaySld(1).Width + itemY.rcYDisplaySld(1).Width / 2.0 Then
                               nYDisplaySld = mi_YMin + (mi_YMax - mi_YMin) * (nYPos - rcYRange.Left) / rcYRange.Width
                           Else
                               Return
                           End If
                       End If
                   Else
                       If nYPos > itemY.rcYDisplaySld(1).Left + itemY.rcYDisplaySld(1).Width / 2.0 Then
                           mi_YDispSldIndex = 1
                           Return
                       Else
                           If nYPos <= itemY.rcYDisplaySld(1).Left - itemY.rcYDisplaySld(1).Width / 2.0 Then
                               nYDisplaySld = mi_YMin + (mi_YMax - mi_YMin) * (rcYRange.Right - nYPos) / rcYRange.Width
                           Else
                               Return
                           End If
                       End If
                   End If
               End If
               ' The new value goes to whichever end it lies beyond: above the current display
               ' minimum it becomes the maximum, otherwise the minimum.
               If nYDisplaySld > mi_YDisplayMin Then
                   mi_YDisplayMax = nYDisplaySld
               Else
                   mi_YDisplayMin = nYDisplaySld
               End If
           Else
               ' Slider 1 is the display-minimum slider, checked against slider 0's stored
               ' rectangle with the mirrored rules.
               If m_Orientation = TREND_CLICK.TREND_HORZ Then
                   If Not itemY.Invert Then
                       If nYPos < itemY.rcYDisplaySld(0).Bottom - itemY.rcYDisplaySld(0).Height / 2.0 Then
                           mi_YDispSldIndex = 0
                           Return
                       Else
                           If nYPos >= itemY.rcYDisplaySld(0).Bottom + itemY.rcYDisplaySld(0).Height / 2.0 Then
                               ' The value is measured up from the band bottom. With the band at
                               ' 50..150, range 0..100 and a position of 130, the value is 20.
                               nYDisplaySld = mi_YMin + (mi_YMax - mi_YMin) * (rcYRange.Bottom - nYPos) / rcYRange.Height
                           Else
                               Return
                           End If
                       End If
                   Else
                       If nYPos > itemY.rcYDisplaySld(0).Top + itemY.rcYDisplaySld(0).Height / 2.0 Then
                           mi_YDispSldIndex = 0
                           Return
                       Else
                           If nYPos <= itemY.rcYDisplaySld(0).Top - itemY.rcYDisplaySld(0).Height / 2.0 Then
                               nYDisplaySld = mi_YMin + (mi_YMax - mi_YMin) * (nYPos - rcYRange.Top) / rcYRange.Height
                           Else
                               Return
                           End If
                       End If
                   End If
               Else
                   If Not itemY.Invert Then
                       If nYPos > itemY.rcYDisplaySld(0).Left + itemY.rcYDisplaySld(0).Width / 2.0 Then
                           mi_YDispSldIndex = 0
                           Return
                       Else
                           If nYPos <= itemY.rcYDisplaySld(0).Left - itemY.rcYDisplaySld(0).Width / 2.0 Then
                               nYDisplaySld = mi_YMin + (mi_YMax - mi_YMin) * (nYPos - rcYRange.Left) / rcYRange.Width
                           Else
                               Return
                           End If
                       End If
                   Else
                       If nYPos < itemY.rcYDisplaySld(0).Right - itemY.rcYDisplaySld(0).Width / 2.0 Then
                           mi_YDispSldIndex = 0
                           Return
                       Else
                           If nYPos >= itemY.rcYDisplaySld(0).Right + itemY.rcYDisplaySld(0).Width / 2.0 Then
                               nYDisplaySld = mi_YMin + (mi_YMax - mi_YMin) * (rcYRange.Right - nYPos) / rcYRange.Width
                           Else
                               Return
                           End If
                       End If
                   End If

               End If
               ' Below the current display maximum the value becomes the minimum; otherwise it
               ' becomes the maximum.
               If nYDisplaySld < mi_YDisplayMax Then
                   mi_YDisplayMin = nYDisplaySld
               Else
                   mi_YDisplayMax = nYDisplaySld
               End If
           End If
           '因为游标位置可以移动，恢复原来状态,同时对象的Scale比例也要恢复，为了计算游标的位置，因为计算需要使用Scale

           Y_Convert(itemY, False)

           ' Repaints with the new display range.
           DrawGraph()

       End Sub

#End Region

#Region "Find moveing tracks"
       'find a track contains the point(X,Y)
       Private Function GetTrackAtPoint(ByVal X As Integer, ByVal Y As Integer) As Integer
           ' The loop does not stop at a match, so if client rectangles overlap, the last track
           ' containing the point is returned. The result is -1 when no track contains the point.
           Dim i As Integer
           Dim rect As Rectangle
           Dim nTrack As Integer = -1

           For i = 0 To m_Tracks.Count - 1
               rect = m_Tracks(i).ClientRect
               If rect.Contains(X, Y) Then
                   nTrack = i
               End If
           Next
           Return nTrack
       End Function
#End Region

#Region "Private Draw method"

#Region "Translate a time to cursor X"
       'Get time value of the cursor (The time to the cursor)
       Private Sub ShowMouseCursorLine(ByVal e As System.Windows.Forms.MouseEventArgs)
           ' With the cursor mode set to none, the stored cursor position and track stay as they
           ' were.
           If m_DataCursorMode = TREND_CURSOR.TREND_NONE Then Return


           Dim X As Integer = e.X
           Dim Y As Integer = e.Y
           Dim rect As Rectangle

           ' The raw mouse position is stored first. Only the coordinate along the time axis is
           ' then clamped to one pixel inside track 0's client rect. With the rect's left at 10,
           ' an X of 5 becomes 11.
           mi_DataCursorPosX = X
           mi_DataCursorPosY = Y

           rect = m_Tracks(0).ClientRect

           If m_Orientation = TREND_CLICK.TREND_HORZ Then
               If X <= rect.Left + 1 Then mi_DataCursorPosX = rect.Left + 1
               If X >= rect.Right - 1 Then mi_DataCursorPosX = rect.Right - 1
           Else
               If Y <= rect.Top + 1 Then
                   mi_DataCursorPosY = rect.Top + 1
               End If

               If Y >= rect.Bottom - 1 Then mi_DataCursorPosY = rect.Bottom - 1
           End If

           Dim nTrack As Integer

           'refresh track id, mouse maybe move to another track
           ' when press mouse, m_DataCursorTrackID will not be refreshed
           nTrack = GetTrackAtPoint(X, Y)

           ' The track is looked up from the unclamped point. Outside every track, the previous
           ' m_DataCursorTrackID is kept.
           If nTrack > -1 Then
               m_DataCursorTrackID = nTrack
           End If

           ' The time is derived from the clamped position before the event is raised, so handlers
           ' receive the updated m_DataCursorX.
           GetCursorX(mi_DataCursorPosX, mi_DataCursorPosY)

           RaiseEvent cstDataCursorChanged(m_DataCursorX)

           'add the refresh draw for displaying value in cursor window
           ShowDataCursorImage()
       End Sub
#End Region

#Region "Draw data Cursor line"
       ' use XOR mode can be not use of this function
       Private Sub DrawCursorLine(ByVal g As Graphics, ByVal nMouseMode As Integer)

           ' Draws a crosshair across every track at the data cursor. It also draws a box holding
           ' the Y value next to the variable's scale and, when m_DataCursorWindowText is set, a
           ' caption window near the crossing point. The pen and the shared path are disposed at
           ' the end, and the path is also disposed on the early return.
           Dim i As Integer
           Dim rect, rectTrack, rectText, rectValue As Rectangle
           Dim strText As String
           Dim nXOffset As Integer
           Dim path As New System.Drawing.Drawing2D.GraphicsPath()

           ' nXOffset is the pixel gap between the crossing point and the caption window, used
           ' both sideways and upward.
           nXOffset = 12
           ' Positions are mapped over the clicked track's rect, or track 0's rect when no track
           ' is clicked.
           If m_ClickTrackID > -1 Then
               rectTrack = m_Tracks(m_ClickTrackID).Rect
           Else
               rectTrack = m_Tracks(0).Rect
           End If

           Dim nXPos As Integer
           Dim nYPos As Integer
           Dim nLinePos As Integer

           ' In multi-line mode with nMouseMode 1 the raw mouse position is used. Otherwise the
           ' position is derived from mi_DataCursorX, and nothing is drawn when that time lies
           ' outside the shown X range.
           If (m_DataCursorMode = TREND_CURSOR.TREND_MULTILINE And nMouseMode = 1) Then
               nXPos = mi_DataCursorPosX
               nYPos = mi_DataCursorPosY
           Else
               If (mi_DataCursorX < mi_XDisplayMin Or mi_DataCursorX > mi_XDisplayMax) Then
                   path.Dispose()
                   Return
               End If

               'Get Cursor position at X,Y axis
               If m_Orientation = TREND_CLICK.TREND_HORZ Then
                   If m_Direction = TREND_SCALE_ORIENT.TREND_LEFT Then
                       If m_DisplayMode = TREND_DISPMODE.TREND_DISPMODE_STRIP Then
                           ' Strip mode maps the display range linearly with the maximum at the
                           ' right edge. With the track at 0..400, display 0..100 and a cursor
                           ' time of 75, X is 400 - 400*25/100 = 300.
                           nXPos = CInt(rectTrack.Right - (rectTrack.Right - rectTrack.Left) * (mi_XDisplayMax - mi_DataCursorX) / (mi_XDisplayMax - mi_XDisplayMin))
                       Else
                           ' Sweep mode splits the track at mi_SweepLinePos. Times from
                           ' mi_SpanValue to mi_SweepValue fill the part left of the sweep line.
                           ' Older times fill the part from the sweep line to the right edge, with
                           ' mi_SpanValue at that edge.
                           If mi_DataCursorX >= mi_SpanValue Then
                               nXPos = CInt(rectTrack.Left + (mi_SweepLinePos - rectTrack.Left) * (mi_DataCursorX - mi_SpanValue) / (mi_SweepValue - mi_SpanValue))
                           Else
                               ' The older part spans mi_SpanValue - mi_SweepValue plus the
                               ' display width. With left 0, right 400, the sweep line at 100,
                               ' span 50, sweep value 75 and a width of 100, that is 75 units over
                               ' 300 px. The left part is 25 units over 100 px, so both parts use
                               ' 4 px per unit.
                               nXPos = CInt(rectTrack.Right - (rectTrack.Right - mi_SweepLinePos) * (mi_SpanValue - mi_DataCursorX) / (mi_SpanValue - mi_SweepValue + mi_XDisplayMax - mi_XDisplayMin))
                           End If
                       End If
                   Else
                       If m_DisplayMode = TREND_DISPMODE.TREND_DISPMODE_STRIP Then
                           ' On the reversed axis the display maximum is at the left edge.
                           nXPos = CInt(rectTrack.Left + rectTrack.Width * (mi_XDisplayMax - mi_DataCursorX) / (mi_XDisplayMax - mi_XDisplayMin))
                       Else
                           If mi_DataCursorX >= mi_SpanValue Then
                               nXPos = CInt(rectTrack.Right - (rectTrack.Right - mi_SweepLinePos) * (mi_DataCursorX - mi_SpanValue) / (mi_SweepValue - mi_SpanValue))
                           Else
                               nXPos = CInt(rectTrack.Left + (mi_SweepLinePos - rectTrack.Left) * (mi_SpanValue - mi_DataCursorX) / (mi_SpanValue - mi_SweepValue + mi_XDisplayMax - mi_XDisplayMin))
                           End If
                       End If
                   End If
               Else
                   If m_Direction = TREND_SCALE_ORIENT.TREND_LEFT Then
                       If m_DisplayMode = TREND_DISPMODE.TREND_DISPMODE_STRIP Then
                           ' In the vertical layout the same mappings are applied along the
                           ' height; with TREND_LEFT, strip mode puts the display maximum at the
                           ' bottom.
                           nYPos = CInt(rectTrack.Bottom - rectTrack.Height * (mi_XDisplayMax - mi_DataCursorX) / (mi_XDisplayMax - mi_XDisplayMin))
                       Else
                           If mi_DataCursorX >= mi_SpanValue Then
                               nYPos = CInt(rectTrack.Top + (mi_SweepLinePos - rectTrack.Top) * (mi_DataCursorX - mi_SpanValue) / (mi_SweepValue - mi_SpanValue))
                           Else
                               nYPos = CInt(rectTrack.Bottom - (rectTrack.Bottom - mi_SweepLinePos) * (mi_SpanValue - mi_DataCursorX) / (mi_SpanValue - mi_SweepValue + mi_XDisplayMax - mi_XDisplayMin))
                           End If
                       End If
                   Else
                       If m_DisplayMode = TREND_DISPMODE.TREND_DISPMODE_STRIP Then
                           nYPos = CInt(rectTrack.Top + rectTrack.Height * (mi_XDisplayMax - mi_DataCursorX) / (mi_XDisplayMax - mi_XDisplayMin))
                       Else
                           If mi_DataCursorX >= mi_SpanValue Then
                               nYPos = CInt(rectTrack.Bottom - (rectTrack.Bottom - mi_SweepLinePos) * (mi_DataCursorX - mi_SpanValue) / (mi_SweepValue - mi_SpanValue))
                           Else
                               nYPos = CInt(rectTrack.Top + (mi_SweepLinePos - rectTrack.Top) * (mi_SpanValue - mi_DataCursorX) / (mi_SpanValue - mi_SweepValue + mi_XDisplayMax - mi_XDisplayMin))
                           End If
                       End If
                   End If
               End If

           End If

           ' Line styles not listed in the Select keep the pen's default solid style.
           Dim pen As New Pen(m_DataCursorColor, CType(m_DataCursorWidth, Single))

           Select Case (m_DataCursorStyle)
               Case TREND_LINESTYLE.TREND_LINESTYLE_SOLID
                   pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid
               Case TREND_LINESTYLE.TREND_LINESTYLE_DOT
                   pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
               Case TREND_LINESTYLE.TREND_LINESTYLE_DASHDOTDOT
                   pen.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDotDot
               Case TREND_LINESTYLE.TREND_LINESTYLE_DASHDOT
                   pen.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDot
               Case TREND_LINESTYLE.TREND_LINESTYLE_DASH
                   pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
           End Select
           ' The caption window is sized from its text plus 2 px. The measurement is done even
           ' when the text is empty, in which case the window is not drawn.
           rectText.Height = CInt(g.MeasureString(m_DataCursorWindowText, m_DataCursorWindowTextFont).Height) + 2
           rectText.Width = CInt(g.MeasureString(m_DataCursorWindowText, m_DataCursorWindowTextFont).Width) + 2

           If m_Orientation = TREND_CLICK.TREND_HORZ Then
               ' nLinePos is the crossing line along the value axis: the mouse coordinate clamped
               ' into the chosen track's rect.
               If mi_DataCursorPosY < rectTrack.Top Then
                   nLinePos = rectTrack.Top
               ElseIf mi_DataCursorPosY > rectTrack.Bottom Then
                   nLinePos = rectTrack.Bottom
               Else
                   nLinePos = mi_DataCursorPosY
               End If

               'Draw line
               For i = 0 To m_Tracks.Count - 1
                   ' Each track's lines are clipped to its client rect. The vertical branch below
                   ' draws without setting a clip.
                   rect = m_Tracks(i).ClientRect
                   g.SetClip(rect)
                   ' The line is shifted by half the pen width, rounded by CInt. A width of 3
                   ' shifts by 2, and a width of 1 shifts by 0 because 0.5 rounds to even.
                   g.DrawLine(pen, nXPos + CInt(m_DataCursorWidth / 2.0), rect.Top, nXPos + CInt(m_DataCursorWidth / 2.0), rect.Bottom)
                   g.DrawLine(pen, rect.Left, nLinePos, rect.Right, nLinePos)
               Next i

               'Draw window
               If nXPos + nXOffset + rectText.Width <= Me.Width Then
                   ' The caption goes right of the line when it fits inside the control, and is
                   ' flipped to the left otherwise. With a control width of 500, a line at 450 and
                   ' a caption width of 60, 522 exceeds 500, so X becomes 378.
                   rectText.X = nXPos + nXOffset
               Else
                   rectText.X = nXPos - nXOffset - rectText.Width
               End If


               rectText.Y = nLinePos - rectText.Height - nXOffset
               ' The value is read at the crossing point for the variable in m_MouseValueOfVarID.
               strText = GetMouseYValueStr(m_MouseValueOfVarID, mi_DataCursorPosX, nLinePos)
           Else
               If mi_DataCursorPosX < rectTrack.Left Then
                   nLinePos = rectTrack.Left
               ElseIf mi_DataCursorPosX > rectTrack.Right Then
                   nLinePos = rectTrack.Right
               Else
                   nLinePos = mi_DataCursorPosX
               End If

               'Draw line
               For i = 0 To m_Tracks.Count - 1
                   rect = m_Tracks(i).ClientRect
                   g.DrawLine(pen, rect.Left, nYPos + CInt(m_DataCursorWidth / 2.0), rect.Right, nYPos + CInt(m_DataCursorWidth / 2.0))
                   g.DrawLine(pen, nLinePos, rect.Top, nLinePos, rect.Bottom)
               Next i

               'Draw window
               If nLinePos + nXOffset + rectText.Width <= Me.Width Then
                   rectText.X = nLinePos + nXOffset
               Else
                   rectText.X = nLinePos - nXOffset - rectText.Width
               End If


               rectText.Y = nYPos - rectText.Height - nXOffset
               strText = GetMouseYValueStr(m_MouseValueOfVarID, nLinePos, mi_DataCursorPosY)

           End If

           ' The clip is cleared before the value box because the box sits outside the track's
           ' client area, next to the scale.
           g.ResetClip()

           rectValue.Height = CInt(g.MeasureString(strText, m_DataCursorWindowTextFont).Height) + 2
           rectValue.Width = CInt(g.MeasureString(strText, m_DataCursorWindowTextFont).Width) + 2
           If m_Orientation = TREND_CLICK.TREND_HORZ Then
               ' The box goes on the scale's tick side, chosen from the variable's own scale, and
               ' is centred on the crossing line. TREND_OUT puts it left of the track (below it in
               ' the vertical layout); other modes put it on the right (above).
               If m_Tracks(m_Vars(m_MouseValueOfVarID).TrackID).Scales(m_Vars(m_MouseValueOfVarID).ScaleID).TicMode = TREND_TIC.TREND_OUT Then
                   rectValue.X = rectTrack.Left - rectValue.Width - 2
                   rectValue.Y = nLinePos - CInt(rectValue.Height / 2.0)
               Else
                   rectValue.X = rectTrack.Right + 2
                   rectValue.Y = nLinePos - CInt(rectValue.Height / 2.0)
               End If
           Else
               If m_Tracks(m_Vars(m_MouseValueOfVarID).TrackID).Scales(m_Vars(m_MouseValueOfVarID).ScaleID).TicMode = TREND_TIC.TREND_OUT Then
                   rectValue.X = nLinePos - CInt(rectValue.Width / 2.0)
                   rectValue.Y = rectTrack.Bottom + 2
               Else
                   rectValue.X = nLinePos - CInt(rectValue.Width / 2.0)
                   rectValue.Y = rectTrack.Top - rectValue.Height - 2
               End If
           End If

           ' One path object is reused for the value box, the shadow and the caption, and is reset
           ' between them.
           path.AddRectangle(rectValue)
           DrawGradientPath(g, path, rectValue, m_DataCursorWindowBackFillStartColor, m_DataCursorWindowBackFillEndColor, m_DataCursorWindowBackGradientMode)

           If m_DataCursorWindowBorderWidth > 0 Then
               Using borderPen As New Pen(m_DataCursorWindowBorderColor, CType(m_DataCursorWindowBorderWidth, Single))
                   g.DrawPath(borderPen, path)
               End Using
           End If

           ' Draws the value text in the box with Draw3DText, passing a black with alpha 96 as its
           ' last argument.
           Draw3DText(g, strText, m_DataCursorWindowTextFont, rectValue, m_DataCursorWindowTextColor, 4, 0, 0, System.Drawing.Color.FromArgb(96, System.Drawing.Color.Black))
           path.Reset()
           If m_DataCursorWindowText <> "" Then
               Dim rectTemp As Rectangle
               ' The shadow is drawn first, shifted right and down by the shadow width, so the
               ' caption painted afterwards covers all of it except the offset edges. A width of 3
               ' shifts it 3 px each way.
               If m_DataCursorWindowShadowWidth > 0 Then
                   rectTemp = rectText
                   rectTemp.X = rectText.X + m_DataCursorWindowShadowWidth
                   rectTemp.Y = rectText.Y + m_DataCursorWindowShadowWidth
                   path.AddRectangle(rectTemp)
                   DrawGradientPath(g, path, rectTemp, System.Drawing.Color.FromArgb(96, System.Drawing.Color.Black), System.Drawing.Color.FromArgb(96, System.Drawing.Color.Black), 0)
                   If m_DataCursorWindowBorderWidth > 0 Then
                       Using shadowPen As New Pen(System.Drawing.Color.FromArgb(96, System.Drawing.Color.Black), CType(m_DataCursorWindowBorderWidth, Single))
                           g.DrawPath(shadowPen, path)
                       End Using
                   End If
                   path.Reset()
               End If

               path.AddRectangle(rectText)
               DrawGradientPath(g, path, rectText, m_DataCursorWindowBackFillStartColor, m_DataCursorWindowBackFillEndColor, m_DataCursorWindowBackGradientMode)
               If m_DataCursorWindowBorderWidth > 0 Then
                   Using borderPen As New Pen(m_DataCursorWindowBorderColor, CType(m_DataCursorWindowBorderWidth, Single))
                       g.DrawPath(borderPen, path)
                   End Using
               End If

               Draw3DText(g, m_DataCursorWindowText, m_DataCursorWindowTextFont, rectText, m_DataCursorWindowTextColor, 4, 0, 0, System.Drawing.Color.FromArgb(96, System.Drawing.Color.Black))
           End If


           ' The pen and the path created in this method are disposed here.
           If pen Is Nothing = False Then
               pen.Dispose()
               pen = Nothing
           End If

           If path Is Nothing = False Then
               path.Dispose()
               path = Nothing
           End If
       End Sub

       ' get the string through converting Y Mouse position
       Private Function GetMouseYValueStr(ByVal nVarID As Integer, ByVal X As Integer, ByVal Y As Integer) As String
           ' Maps a pixel position to the text of a Y value for one variable. It uses the band of
           ' that variable's own track and scale, not the clicked track.
           Dim nTrackID As Integer
           Dim nScaleID As Integer
           Dim rectTrack As Rectangle

           nTrackID = m_Vars(nVarID).TrackID
           nScaleID = m_Vars(nVarID).ScaleID
           rectTrack = m_Tracks(nTrackID).Rect

           Dim itemY As ScaleItem = m_Tracks(nTrackID).Scales(nScaleID)
           ' The value is read over the scale's own band of the track, where its data is drawn.
           rectTrack = GetScaleBand(rectTrack, itemY)

           '因为游标位置可以移动，恢复原来状态,同时对象的Scale比例也要恢复，为了计算游标的位置，因为计算需要使用Scale
           Y_Convert(itemY, True)

           Dim nValue As Double

           If m_Orientation = TREND_CLICK.TREND_HORZ Then
               If Not itemY.Invert Then
                   ' Unlike the sliders, the read-out maps the band over the shown display
                   ' range, not the full range. Example: display 0..100, a 200 px track at top 0
                   ' and Y of 50 give 75.
                   nValue = mi_YDisplayMax - (mi_YDisplayMax - mi_YDisplayMin) * (Y - rectTrack.Top) / rectTrack.Height
               Else
                   nValue = mi_YDisplayMax - (mi_YDisplayMax - mi_YDisplayMin) * (rectTrack.Bottom - Y) / rectTrack.Height
               End If
           Else
               If Not itemY.Invert Then
                   ' In the vertical layout the value grows rightward. With the band at 0..200,
                   ' display 0..100 and X of 150, the value is 100 - 100*50/200 = 75.
                   nValue = mi_YDisplayMax - (mi_YDisplayMax - mi_YDisplayMin) * (rectTrack.Right - X) / rectTrack.Width
               Else
                   nValue = mi_YDisplayMax - (mi_YDisplayMax - mi_YDisplayMin) * (X - rectTrack.Left) / rectTrack.Width

               End If
           End If

           ' For any non-linear scale the mapped number is treated as a power of ten, so a mapped
           ' 2 is shown as 100.
           If Not itemY.DataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
               nValue = 10 ^ nValue
           End If

           ' The value is formatted with the scale's label format, so the read-out matches the
           ' scale labels.
           Return Format(nValue, itemY.LabelFormat)
       End Function


#End Region

#End Region

#End Region
   End Class
