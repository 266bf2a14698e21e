' Lays out and draws the interactive parts of a trend plot control. It places the two X
' display-range sliders by mapping the display range onto the last track's rectangle, and draws
' them as icons or as outline rectangles. It picks a mouse cursor by hit-testing sliders, track
' separators and the track area. ResizeTrack moves the gap between two tracks, or spreads tracks
' evenly, and rewrites each track's pixel Rect, its fractional StartPos/StopPos and its ClientRect
' before redrawing. X_Convert and Y_Convert copy axis limits between the public m_ fields and the
' shared mi_ working fields, taking log10 for logarithmic types, and DrawAnnotation reads those
' working values to place text boxes.
Imports System.Drawing.Drawing2D

Partial Public Class Trend
    Inherits System.Windows.Forms.UserControl

#Region "Private Procedures"

    ''' <summary>
    ''' Turns the X display range into slider positions along the last track, centring each slider
    ''' on its value by subtracting half the slider size. In the forward direction the left/top
    ''' slider shows XDisplayMin and the right/bottom one shows XDisplayMax. Otherwise the mapping
    ''' is mirrored, so higher values lie toward the left/top. Example: r.Left=0, Width=400,
    ''' XMin..XMax 0..100, XDisplayMin 25 and slider width 10 give 0 + 25*400/100 - 5 = 95.
    ''' </summary>
    Private Sub SetXDisplaySld()
        ' Any runtime error in the computation jumps to the empty handler, so the sub returns and
        ' leaves any slider coordinate not yet assigned at its previous value.
        On Error GoTo ErrHand
        ' The sliders are laid along the last track in m_Tracks, whatever the number of tracks.
        Dim r As Rectangle = Me.m_Tracks(m_Tracks.Count - 1).Rect
        If m_Orientation = ScrollBarOrientation.Horizontal Then
            If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                mi_LeftSldDblLeft = r.Left + (mi_XDisplayMin - mi_XMin) * r.Width / (mi_XMax - mi_XMin) - mi_rcLeftSld.Width / 2
                ' The new X is taken only when the slider centre is not left of the track edge and
                ' the slider's left is not negative. Otherwise the slider keeps its previous X.
                If mi_LeftSldDblLeft >= r.Left - mi_rcLeftSld.Width / 2 And mi_LeftSldDblLeft >= 0 Then
                    mi_rcLeftSld.X = mi_LeftSldDblLeft
                End If
                ' The right slider is measured back from the right edge by the part of the range
                ' above XDisplayMax. Example: Right=400, range 0..100, XDisplayMax 75 and width 10
                ' give 400 - 100 - 5 = 295.
                mi_RightSldDblLeft = r.Right - r.Width * (mi_XMax - mi_XDisplayMax) / (mi_XMax - mi_XMin) - mi_rcRightSld.Width / 2
                If mi_RightSldDblLeft <= r.Right - mi_rcRightSld.Width / 2 And mi_RightSldDblLeft >= 0 Then
                    mi_rcRightSld.X = mi_RightSldDblLeft
                End If
            Else
                ' In the mirrored direction the left slider marks XDisplayMax, placed at the
                ' distance from the left edge that matches the part of the range above it. The
                ' right slider then marks XDisplayMin, measured back from the right edge.
                mi_LeftSldDblLeft = r.Left + r.Width * (mi_XMax - mi_XDisplayMax) / (mi_XMax - mi_XMin) - mi_rcLeftSld.Width / 2
                If mi_LeftSldDblLeft >= r.Left - mi_rcLeftSld.Width / 2 And mi_LeftSldDblLeft >= 0 Then
                    mi_rcLeftSld.X = mi_LeftSldDblLeft
                End If
                mi_RightSldDblLeft = r.Right - r.Width * (mi_XDisplayMin - mi_XMin) / (mi_XMax - mi_XMin) - mi_rcRightSld.Width / 2
                If mi_RightSldDblLeft <= r.Right - mi_rcRightSld.Width / 2 And mi_RightSldDblLeft >= 0 Then
                    mi_rcRightSld.X = mi_RightSldDblLeft
                End If
            End If
        Else
            ' Vertical orientation repeats the same four mappings along Top/Bottom and Height,
            ' with the same acceptance checks on Y.
            If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                mi_LeftSldDblTop = r.Top + r.Height * (mi_XDisplayMin - mi_XMin) / (mi_XMax - mi_XMin) - mi_rcLeftSld.Height / 2
                If mi_LeftSldDblTop >= r.Top - mi_rcLeftSld.Height / 2 And mi_LeftSldDblTop >= 0 Then
                    mi_rcLeftSld.Y = mi_LeftSldDblTop
                End If

                mi_RightSldDblTop = r.Bottom - r.Height * (mi_XMax - mi_XDisplayMax) / (mi_XMax - mi_XMin) - mi_rcRightSld.Height / 2
                If mi_RightSldDblTop <= r.Bottom - mi_rcRightSld.Height / 2 And mi_RightSldDblTop >= 0 Then
                    mi_rcRightSld.Y = mi_RightSldDblTop
                End If
            Else
                mi_LeftSldDblTop = r.Top + r.Height * (mi_XMax - mi_XDisplayMax) / (mi_XMax - mi_XMin) - mi_rcLeftSld.Height / 2
                If mi_LeftSldDblTop >= r.Top - mi_rcLeftSld.Height / 2 And mi_LeftSldDblTop >= 0 Then
                    mi_rcLeftSld.Y = mi_LeftSldDblTop
                End If

                mi_RightSldDblTop = r.Bottom - r.Height * (mi_XDisplayMin - mi_XMin) / (mi_XMax - mi_XMin) - mi_rcRightSld.Height / 2
                If mi_RightSldDblTop <= r.Bottom - mi_rcRightSld.Height / 2 And mi_RightSldDblTop >= 0 Then
                    mi_rcRightSld.Y = mi_RightSldDblTop
                End If
            End If
        End If
        ' Keeps the normal path from falling into the error label.
        Exit Sub
ErrHand:
    End Sub

    ''// Draw X display slider
    Private Sub DrawXDisplaySld(ByVal g As Graphics)
        ' Slider positions are recomputed on every draw, so they follow the current
        ' mi_XDisplayMin/mi_XDisplayMax without a separate update call.
        SetXDisplaySld()
        If m_Orientation = ScrollBarOrientation.Horizontal Then
            ' Both sliders use the same icon. When LoadSliderIcon found no icon, black outline
            ' rectangles of the slider bounds are drawn instead.
            If mi_XDispSldUpPic IsNot Nothing Then
                g.DrawIcon(mi_XDispSldUpPic, mi_rcLeftSld.Left, mi_rcLeftSld.Top)
                g.DrawIcon(mi_XDispSldUpPic, mi_rcRightSld.Left, mi_rcRightSld.Top)
            Else
                g.DrawRectangle(Pens.Black, mi_rcLeftSld)
                g.DrawRectangle(Pens.Black, mi_rcRightSld)
            End If
        Else
            If mi_YDispSldLeftPic IsNot Nothing Then
                g.DrawIcon(mi_YDispSldLeftPic, mi_rcLeftSld.Left, mi_rcLeftSld.Top)
                g.DrawIcon(mi_YDispSldLeftPic, mi_rcRightSld.Left, mi_rcRightSld.Top)
            Else
                g.DrawRectangle(Pens.Black, mi_rcLeftSld)
                g.DrawRectangle(Pens.Black, mi_rcRightSld)
            End If
        End If
    End Sub

    ''// Load slider icon
    Private Sub LoadSliderIcon()
        ' Reads the "ProjectResources" resource set from the executing assembly. GetObject returns
        ' Nothing for a missing name, which leaves the field Nothing, so the drawing code falls
        ' back to rectangles. DirectCast throws if the object is not an Icon.
        Dim rm As New Resources.ResourceManager("ProjectResources", Reflection.Assembly.GetExecutingAssembly())
        mi_XDispSldUpPic = DirectCast(rm.GetObject("ico10"), Icon)
        mi_XDispSldDownPic = DirectCast(rm.GetObject("ico11"), Icon)
        mi_YDispSldRightPic = DirectCast(rm.GetObject("ico12"), Icon)
        mi_YDispSldLeftPic = DirectCast(rm.GetObject("ico13"), Icon)

        rm = Nothing
    End Sub

    ''' <summary>
    ''' Returns the separator index i (1-based) when the point lies in the gap between track i-1 and
    ''' track i, or 0 when it lies in no gap. The same value is written to Index. Example,
    ''' horizontal: track 0 with Bottom 110 and track 1 with Top 120 give 1 for Y=115.
    ''' </summary>
    Private Function GetTrackSep(ByVal X As Integer, ByVal Y As Integer, ByRef Index As Integer) As Integer
        Dim i As Integer
        Dim nRect1 As Rectangle
        Dim nRect2 As Rectangle
        Dim nSepTrackID As Integer = 0
        ' With a single track, or with sizing disabled, no separator is reported, so
        ' SetMouseCursor never offers the resize cursor.
        If m_Tracks.Count = 1 Or m_EnableTrackSizing = False Then
            nSepTrackID = 0
            Index = nSepTrackID
            Return nSepTrackID
        End If
        If m_Orientation = ScrollBarOrientation.Horizontal Then
            For i = 1 To m_Tracks.Count - 1
                nRect1 = m_Tracks(i - 1).Rect
                nRect2 = m_Tracks(i).Rect
                If Y >= nRect1.Bottom And Y <= nRect2.Top Then
                    nSepTrackID = i
                    Exit For
                End If
            Next 'i
        Else
            ' In vertical orientation tracks run from right to left, so the gap lies between track
            ' i's Right and track i-1's Left.
            For i = 1 To m_Tracks.Count - 1
                nRect1 = m_Tracks(i - 1).Rect
                nRect2 = m_Tracks(i).Rect
                If X <= nRect1.Left And X >= nRect2.Right Then
                    nSepTrackID = i
                    Exit For
                End If
            Next 'i
        End If
        Index = nSepTrackID
        Return nSepTrackID
    End Function

    ''// Set mousepointer cursor
    Private Sub SetCursor(ByVal Index As Integer)
        ' Index codes come from SetMouseCursor. Sliders and panning show a hand. A separator shows
        ' a split cursor across the track stacking. Between the X sliders the cursor sizes along
        ' the X axis, and between the Y sliders it sizes across it. Any other code, such as 0 or
        ' -1, restores the default.
        Select Case Index
            Case 1, 2, 3, 8
                Me.Cursor = Cursors.Hand
            Case 4
                If m_Orientation = ScrollBarOrientation.Horizontal Then
                    Me.Cursor = Cursors.HSplit
                Else
                    Me.Cursor = Cursors.VSplit
                End If
            Case 6
                If m_Orientation = ScrollBarOrientation.Horizontal Then
                    Me.Cursor = Cursors.SizeWE
                Else
                    Me.Cursor = Cursors.SizeNS
                End If
            Case 7
                If m_Orientation = ScrollBarOrientation.Horizontal Then
                    Me.Cursor = Cursors.SizeNS
                Else
                    Me.Cursor = Cursors.SizeWE
                End If
            Case Else
                Me.Cursor = Cursors.Default
        End Select
    End Sub

    ''// Input is mouse pointer position
    ''// Index is the place where the mouse click.
    Private Sub SetMouseCursor(ByVal X As Integer, ByVal Y As Integer)
        ' Index starts at 0, and the checks run in priority order: X sliders, Y display slider,
        ' track separator, between X sliders, between Y sliders, then the track area. A matched
        ' branch ends the search even when its flag (visibility or panning) leaves Index at 0. The
        ' separator test also stores the hit separator in mi_ResizeTrackID, which ResizeTrack
        ' later uses.
        Dim Index As Integer
        If mi_rcLeftSld.Contains(X, Y) Then    ''Get Left X Display Slider object between X and Y position
            If m_XSliderVisible Then Index = 1
        ElseIf mi_rcRightSld.Contains(X, Y) Then        ''Get Right X Display Slider object between X and Y position
            If m_XSliderVisible Then Index = 2
        ElseIf GetYDisplaySldClick(X, Y) = 1 Then
            Index = 3
        ElseIf GetTrackSep(X, Y, mi_ResizeTrackID) > 0 Then
            '// Get the track to be resized
            Index = 4
        ElseIf GetBetweenXSliders(X, Y) > -1 Then
            '// Get Slider object between X and Y position
            If m_XSliderVisible Then Index = 6
        ElseIf GetBetweenYSliders(X, Y) > -1 Then
            '// Get Slider object between X and Y position
            Index = 7
        ElseIf GetTrackAtPoint(X, Y) > -1 Then  ''Check cursor position in the Tracks area
            If m_EnablePanning Then Index = 8
        Else
            ' A point outside every hit area gets -1, which SetCursor maps to the default cursor.
            Index = -1
        End If

        SetCursor(Index)
    End Sub

    ''// Resize the Track when a Track Separation is updated
    Private Sub ResizeTrack(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Moves the separator at mi_ResizeTrackID to the mouse position. With the left button only
        ' the two neighbouring tracks change. With any other button every track on each side is
        ' resized to equal sizes. Pixel rectangles and fractional StartPos/StopPos are both
        ' rewritten.
        Dim i, nIndex, nNearestValue As Integer
        Dim nRect As New Rectangle
        '// Get the Plot Area
        nRect.X = Me.Width * m_AreaLeft
        ' The plot area fractions are converted to pixels. Assigning the products to Integer
        ' fields rounds them.
        nRect.Width = Me.Width * m_AreaWidth
        nRect.Y = Me.Height * m_AreaTop
        nRect.Height = Me.Height * m_AreaHeight

        Dim nRect1 As Rectangle
        Dim nRect2 As Rectangle, rc As Rectangle

        If m_Orientation = ScrollBarOrientation.Horizontal Then
            ' The separation is a fraction of the plot area height, as in SetTrackSizeBySep. It is
            ' converted to pixels here.
            Dim nSep As Integer = nRect.Height * m_TrackSeparation
            ' The upper track's new bottom sits half a separation above the mouse. Example: plot
            ' Top 0, Height 400 and m_TrackSeparation 0.05 give nSep 20, so mouse Y 200 puts it at
            ' 190 and StopPos at 0.475.
            nNearestValue = e.Y - nSep / 2
            If e.Button = Windows.Forms.MouseButtons.Left Then
                nRect1 = m_Tracks(mi_ResizeTrackID - 1).Rect
                nRect2 = m_Tracks(mi_ResizeTrackID).Rect
                ' The clamps keep the upper track at least 2 pixels tall and leave room below for
                ' the separator plus 2 pixels of the lower track.
                If nNearestValue <= nRect1.Top + 2 Then
                    nNearestValue = nRect1.Top + 2
                End If
                If nNearestValue >= nRect2.Bottom - nSep - 2 Then
                    nNearestValue = nRect2.Bottom - nSep - 2
                End If

                nRect1.Height = nNearestValue - nRect1.Top
                m_Tracks(mi_ResizeTrackID - 1).Rect = nRect1
                m_Tracks(mi_ResizeTrackID - 1).StopPos = CDbl(nNearestValue - nRect.Top) / nRect.Height


            Else
                ' The bounds leave room for ID-1 separators plus 2 pixels per track above, and for
                ' the remaining tracks and separators below.
                If nNearestValue <= nRect.Top + nSep * (mi_ResizeTrackID - 1) + 2 * (mi_ResizeTrackID) Then
                    nNearestValue = nRect.Top + nSep * (mi_ResizeTrackID - 1) + 2 * (mi_ResizeTrackID)
                End If
                If nNearestValue >= nRect.Bottom - nSep * (m_Tracks.Count - mi_ResizeTrackID) - 2 * (m_Tracks.Count - mi_ResizeTrackID + 1) Then
                    nNearestValue = nRect.Bottom - nSep * (m_Tracks.Count - mi_ResizeTrackID) - 2 * (m_Tracks.Count - mi_ResizeTrackID + 1)
                End If

                Dim StartPos, StopPos As Double
                ' Despite its name, StopPos here is a track height in pixels: the space above the
                ' separator, minus the gaps, divided evenly. Example: ID=2, nNearestValue 190, top
                ' 0, nSep 20 gives (190 - 20)/2 = 85, so the tracks span 0..85 and 105..190.
                StopPos = (nNearestValue - nRect.Top - (mi_ResizeTrackID - 1) * nSep) / mi_ResizeTrackID

                For i = 0 To mi_ResizeTrackID - 1
                    nRect1 = m_Tracks(i).Rect
                    nRect1.Y = nRect.Top + i * (StopPos + nSep)
                    nRect1.Height = StopPos
                    m_Tracks(i).Rect = nRect1
                    m_Tracks(i).StartPos = (nRect1.Top - nRect.Top) / nRect.Height
                    m_Tracks(i).StopPos = (nRect1.Bottom - nRect.Top) / nRect.Height
                Next 'i
            End If

            ' The lower track's new top sits half a separation below the mouse. In the example
            ' above that is 210, and StartPos becomes 0.525.
            nNearestValue = e.Y + nSep / 2
            If e.Button = Windows.Forms.MouseButtons.Left Then
                nRect1 = m_Tracks(mi_ResizeTrackID - 1).Rect
                nRect2 = m_Tracks(mi_ResizeTrackID).Rect
                If nNearestValue <= nRect1.Top + nSep + 2 Then
                    nNearestValue = nRect1.Top + nSep + 2
                End If
                If nNearestValue >= nRect2.Bottom - 2 Then
                    nNearestValue = nRect2.Bottom - 2
                End If

                ' Height is computed from the old Bottom before Y moves, so the lower track's
                ' bottom edge stays put. Setting Y first would shift that bottom as well.
                nRect2.Height = nRect2.Bottom - nNearestValue
                nRect2.Y = nNearestValue
                m_Tracks(mi_ResizeTrackID).Rect = nRect2
                m_Tracks(mi_ResizeTrackID).StartPos = (nNearestValue - nRect.Top) / nRect.Height
            Else
                If nNearestValue <= nRect.Top + nSep * mi_ResizeTrackID + 2 * (mi_ResizeTrackID + 1) Then
                    nNearestValue = nRect.Top + nSep * mi_ResizeTrackID + 2 * (mi_ResizeTrackID + 1)
                End If
                If nNearestValue >= nRect.Bottom - nSep * (m_Tracks.Count - 1 - mi_ResizeTrackID) - 2 * (m_Tracks.Count - mi_ResizeTrackID) Then
                    nNearestValue = nRect.Bottom - nSep * (m_Tracks.Count - 1 - mi_ResizeTrackID) - 2 * (m_Tracks.Count - mi_ResizeTrackID)
                End If

                Dim StartPos, StopPos As Double
                ' Tracks from ID to the end share the space below the new top equally, again as a
                ' pixel height. They are stacked from the plot bottom upward, so the last track
                ' touches the bottom edge.
                StartPos = (nRect.Bottom - nNearestValue - (m_Tracks.Count - 1 - mi_ResizeTrackID) * nSep) / (m_Tracks.Count - mi_ResizeTrackID)

                For i = m_Tracks.Count - 1 To mi_ResizeTrackID Step -1
                    rc = m_Tracks(i).Rect
                    rc.Height = StartPos
                    rc.Y = nRect.Bottom - (m_Tracks.Count - 1 - i) * (StartPos + nSep) - rc.Height
                    m_Tracks(i).Rect = rc
                    m_Tracks(i).StartPos = (rc.Top - nRect.Top) / nRect.Height
                    m_Tracks(i).StopPos = (rc.Bottom - nRect.Top) / nRect.Height

                Next 'i
            End If
        Else
            ' In vertical orientation tracks run right to left, with track 0 at the right. All
            ' fractions are measured from the plot's right edge, and nSep is taken from the plot
            ' width.
            Dim nSep As Integer = nRect.Width * m_TrackSeparation
            ' Half a separation right of the mouse is the new left edge of track ID-1, which lies
            ' right of the gap.
            nNearestValue = e.X + nSep / 2
            If e.Button = Windows.Forms.MouseButtons.Left Then
                nRect1 = m_Tracks(mi_ResizeTrackID - 1).Rect
                nRect2 = m_Tracks(mi_ResizeTrackID).Rect

                If nNearestValue <= nRect2.Left + nSep + 2 Then
                    nNearestValue = nRect2.Left + nSep + 2
                End If
                If nNearestValue >= nRect1.Right - 2 Then
                    nNearestValue = nRect1.Right - 2
                End If

                ' Width is taken from the old Right before X moves, so the track's right edge
                ' stays fixed.
                nRect1.Width = nRect1.Right - nNearestValue
                nRect1.X = nNearestValue
                m_Tracks(mi_ResizeTrackID - 1).Rect = nRect1
                m_Tracks(mi_ResizeTrackID - 1).StopPos = (nRect.Right - nNearestValue) / nRect.Width
            Else
                If nNearestValue >= nRect.Right - nSep * (mi_ResizeTrackID - 1) - 2 * mi_ResizeTrackID Then
                    nNearestValue = nRect.Right - nSep * (mi_ResizeTrackID - 1) - 2 * (mi_ResizeTrackID)
                End If
                If nNearestValue <= nRect.Left + nSep * (m_Tracks.Count - mi_ResizeTrackID) + 2 * (m_Tracks.Count - mi_ResizeTrackID + 1) Then
                    nNearestValue = nRect.Left + nSep * (m_Tracks.Count - mi_ResizeTrackID) + 2 * (m_Tracks.Count - mi_ResizeTrackID + 1)
                End If

                Dim StartPos, StopPos As Double
                ' The tracks right of the gap get equal pixel widths and are placed from the
                ' plot's right edge leftward, each followed by a separator.
                StopPos = (nRect.Right - nNearestValue - (mi_ResizeTrackID - 1) * nSep) / (mi_ResizeTrackID)

                For i = 0 To mi_ResizeTrackID - 1
                    nRect1 = m_Tracks(i).Rect
                    nRect1.Width = StopPos
                    nRect1.X = nRect.Right - i * (StopPos + nSep) - StopPos
                    m_Tracks(i).Rect = nRect1
                    m_Tracks(i).StartPos = (nRect.Right - nRect1.Right) / nRect.Width
                    m_Tracks(i).StopPos = (nRect.Right - nRect1.Left) / nRect.Width
                Next 'i
            End If

            ' Half a separation left of the mouse is the new right edge of track ID.
            nNearestValue = e.X - nSep / 2
            If e.Button = Windows.Forms.MouseButtons.Left Then
                nRect1 = m_Tracks(mi_ResizeTrackID - 1).Rect
                nRect2 = m_Tracks(mi_ResizeTrackID).Rect
                If nNearestValue <= nRect2.Left + 2 Then
                    nNearestValue = nRect2.Left + 2
                End If
                If nNearestValue >= nRect1.Right - nSep - 2 Then
                    nNearestValue = nRect1.Right - nSep - 2
                End If

                ' The track's left edge is kept, and only its width changes to end at
                ' nNearestValue.
                nRect2.Width = nNearestValue - nRect2.X
                m_Tracks(mi_ResizeTrackID).Rect = nRect2
                m_Tracks(mi_ResizeTrackID).StartPos = (nRect.Right - nNearestValue) / nRect.Width
            Else
                If nNearestValue >= nRect.Right - mi_ResizeTrackID * nSep - 2 * (mi_ResizeTrackID + 1) Then
                    nNearestValue = nRect.Right - mi_ResizeTrackID * nSep - 2 * (mi_ResizeTrackID + 1)
                End If

                If nNearestValue <= nRect.Left + nSep * (m_Tracks.Count - 1 - mi_ResizeTrackID) + 2 * (m_Tracks.Count - mi_ResizeTrackID) Then
                    nNearestValue = nRect.Left + nSep * (m_Tracks.Count - 1 - mi_ResizeTrackID) + 2 * (m_Tracks.Count - mi_ResizeTrackID)
                End If

                Dim StartPos, StopPos As Double
                ' The tracks left of the gap share the space equally and are placed from the
                ' plot's left edge. The last track sits at the left edge.
                StartPos = (nNearestValue - nRect.Left - (m_Tracks.Count - 1 - mi_ResizeTrackID) * nSep) / (m_Tracks.Count - mi_ResizeTrackID)

                For i = m_Tracks.Count - 1 To mi_ResizeTrackID Step -1
                    nRect1 = m_Tracks(i).Rect
                    nRect1.Width = StartPos
                    nRect1.X = nRect.Left + (m_Tracks.Count - 1 - i) * (StartPos + nSep)
                    m_Tracks(i).Rect = nRect1
                    m_Tracks(i).StartPos = (nRect.Right - nRect1.Right) / nRect.Width
                    m_Tracks(i).StopPos = (nRect.Right - nRect1.Left) / nRect.Width
                Next 'i
            End If
        End If

        Dim nStartIndex As Integer
        Dim nEndIndex As Integer
        ' The left button changed only the two neighbouring tracks, so only their client
        ' rectangles are refreshed. The other branch moved every track.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            nStartIndex = mi_ResizeTrackID - 1
            nEndIndex = mi_ResizeTrackID
        Else
            nStartIndex = 0
            nEndIndex = m_Tracks.Count - 1
        End If

        For i = nStartIndex To nEndIndex
            rc = m_Tracks(i).Rect
            ' A border value of 1 insets the client area by 2 pixels on each side. For example,
            ' Rect (10,10,100,50) becomes (12,12,96,46). nRect1 is only scratch here, and all four
            ' fields are overwritten.
            If m_TrackBorder = 1 Then
                nRect1.X = rc.Left + 2
                nRect1.Width = rc.Width - 4
                nRect1.Y = rc.Top + 2
                nRect1.Height = rc.Height - 4
                m_Tracks(i).ClientRect = nRect1
            Else
                m_Tracks(i).ClientRect = rc
            End If
        Next 'i
        ' Redraws once, after all rectangles are consistent.
        DrawGraph()
    End Sub

    ''// Set Sizes of all Tracks by Track Separation property
    Private Sub SetTrackSizeBySep()
        Dim SizePercent As Double
        Dim i As Integer
        ' Each track gets an equal fraction after the gaps are taken out. Example: 3 tracks and
        ' separation 0.05 give (1 - 0.1)/3 = 0.3, so the tracks span 0..0.3, 0.35..0.65 and
        ' 0.7..1.0.
        SizePercent = (1 - m_TrackSeparation * (m_Tracks.Count - 1)) / m_Tracks.Count

        For i = 0 To m_Tracks.Count - 1
            m_Tracks(i).StartPos = (i * (SizePercent + m_TrackSeparation))
            m_Tracks(i).StopPos = m_Tracks(i).StartPos + SizePercent
        Next 'i

    End Sub

    ''' <summary>
    ''' Used by DrawAnnotation to put scale edge pixels in ascending order.
    ''' </summary>
    Private Sub Swap(ByRef A As Integer, ByRef B As Integer)
        Dim nTemp As Integer
        nTemp = A
        A = B
        B = nTemp
    End Sub
#End Region


    '******************* Global Procedures ************************
    '**************************************************************
#Region "Global Procedures"

    ''' <summary>
    ''' Returns 0 for zero or negative input, where Math.Log10 would give a non-finite value. The
    ''' result is narrowed to Single, so 1000 gives 3, but converting back with 10^ may not restore
    ''' the exact input.
    ''' </summary>
    Private Function MyLog10(ByVal X As Double) As Single
        Dim nResult As Single
        If X <= 0 Then
        Else
            nResult = Math.Log10(X)
        End If
        Return nResult
    End Function

    ''' <summary>
    ''' True copies the public X values into the mi_ fields. For types above TREND_DATA_LINEAR it takes
    ''' log10, so the pixel mapping stays linear; for example, 1000 becomes 3. False writes the
    ''' values back with 10^, so 3 becomes 1000 again.
    ''' </summary>
    Private Sub X_Convert(ByVal nFlag As Boolean)
        If nFlag = True Then    'Convert only if needed
            If m_XDataType > TREND_DATATYPE.TREND_DATA_LINEAR Then
                mi_XMax = MyLog10(m_XMax)
                mi_XMin = MyLog10(m_XMin)
                mi_XDisplayMax = MyLog10(m_XDisplayMax)
                mi_XDisplayMin = MyLog10(m_XDisplayMin)
                mi_DataCursorX = MyLog10(m_DataCursorX)
                ' mi_InitXMin is converted from itself in place. Each True call therefore applies
                ' log10 once more, and each False call applies 10^ once more, so logarithmic calls
                ' must alternate. The linear branches leave it untouched.
                mi_InitXMin = MyLog10(mi_InitXMin)
            Else
                mi_XMax = (m_XMax)
                mi_XMin = (m_XMin)
                mi_XDisplayMax = (m_XDisplayMax)
                mi_XDisplayMin = (m_XDisplayMin)
                mi_DataCursorX = (m_DataCursorX)
            End If
        Else    'Convert back
            If m_XDataType > TREND_DATATYPE.TREND_DATA_LINEAR Then
                ' Values that MyLog10 turned into 0 because they were not positive come back as
                ' 10^0 = 1.
                m_XMax = 10 ^ mi_XMax
                m_XMin = 10 ^ mi_XMin
                m_XDisplayMax = 10 ^ mi_XDisplayMax
                m_XDisplayMin = 10 ^ mi_XDisplayMin
                m_DataCursorX = 10 ^ mi_DataCursorX
                mi_InitXMin = 10 ^ mi_InitXMin
            Else
                m_XMax = mi_XMax
                m_XMin = mi_XMin
                m_XDisplayMax = mi_XDisplayMax
                m_XDisplayMin = mi_XDisplayMin

                m_DataCursorX = mi_DataCursorX
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads one scale's limits into the mi_Y fields, or writes them back. Only one set of mi_Y
    ''' fields exists for all scales, so the values always belong to the scale converted last, and
    ''' callers convert just before they read them.
    ''' </summary>
    Private Sub Y_Convert(ByRef objRef As ScaleItem, ByVal Flag As Boolean)
        With objRef
            If Flag Then    'Convert only if needed
                If .DataType > TREND_DATATYPE.TREND_DATA_LINEAR Then


                    mi_YMax = MyLog10(.Max)
                    mi_YMin = MyLog10(.Min)
                    mi_YDisplayMax = MyLog10(.DisplayMax)
                    mi_YDisplayMin = MyLog10(.DisplayMin)

                Else

                    mi_YMax = .Max
                    mi_YMin = .Min
                    mi_YDisplayMax = .DisplayMax
                    mi_YDisplayMin = .DisplayMin

                End If
            Else
                If .DataType > TREND_DATATYPE.TREND_DATA_LINEAR Then

                    .Max = 10 ^ (mi_YMax)
                    .Min = 10 ^ (mi_YMin)
                    .DisplayMax = 10 ^ (mi_YDisplayMax)
                    .DisplayMin = 10 ^ (mi_YDisplayMin)
                Else

                    .Max = mi_YMax
                    .Min = mi_YMin
                    .DisplayMax = mi_YDisplayMax
                    .DisplayMin = mi_YDisplayMin
                End If

            End If
        End With


    End Sub


    ''' <summary>
    ''' Draws a power label: the base at the top-left of rc and the exponent in a font 2 points
    ''' smaller. The exponent starts 6 pixels left of rc's right edge and is raised by its own
    ''' height less 4 pixels, so it reads as a superscript. The Font constructor throws unless
    ''' fntFont.Size exceeds 2.
    ''' </summary>
    Private Sub DrawLog10(ByVal g As Graphics, ByVal sBase As String, ByVal sExponent As String, ByVal fntFont As System.Drawing.Font, ByVal nColor As Color, ByVal rc As Rectangle)

        Dim fntLabel_sml As Font = New Font(fntFont.Name, fntFont.Size - 2, fntFont.Style)

        Using br As New SolidBrush(nColor)
            g.DrawString(sBase, fntFont, br, rc.Left, rc.Top)
            g.DrawString(sExponent, fntLabel_sml, br, rc.Right - 6, rc.Top - fntLabel_sml.Height + 4)
        End Using

        If (Not fntLabel_sml Is Nothing) Then
            fntLabel_sml.Dispose()
            fntLabel_sml = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Each annotation with text is placed at its X value on the X axis and its Y value on the
    ''' chosen scale of its track, then drawn clipped to that track's client area. It gets an
    ''' optional shadow, a gradient background, a border and text.
    ''' </summary>
    Private Sub DrawAnnotation(ByVal g As Global.System.Drawing.Graphics)
        For Each oAnnotation In m_Annotations
            If oAnnotation.Text <> "" Then
                ' Out-of-range track or scale indexes are reset to 0 on the annotation itself, so
                ' the change persists after drawing.
                If oAnnotation.TrackID > m_Tracks.Count - 1 Then
                    oAnnotation.TrackID = 0
                End If

                ' A track with no scales gives bScale False, and its annotations are skipped.
                bScale = m_Tracks(oAnnotation.TrackID).Scales.Count > 0
                If oAnnotation.ScaleID > m_Tracks(oAnnotation.TrackID).Scales.Count - 1 Then
                    oAnnotation.ScaleID = 0
                End If

                ' The X value is brought into the same log space as mi_XDisplayMin/Max, which
                ' X_Convert must already have filled.
                If m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                    xDataValue = oAnnotation.XValue
                Else
                    xDataValue = MyLog10(oAnnotation.XValue)
                End If
                ' Annotations are kept when X lies within the display range widened by half its
                ' span on each side. Display 10..20 accepts 5..25, and clipping trims what falls
                ' outside the track.
                bXLess = xDataValue < (mi_XDisplayMin - (mi_XDisplayMax - mi_XDisplayMin) / 2)
                bXMore = xDataValue > (mi_XDisplayMax + (mi_XDisplayMax - mi_XDisplayMin) / 2)

                If bScale And Not (bXLess Or bXMore) Then
                    fTextHeight = g.MeasureString(oAnnotation.Text, oAnnotation.Font).Height
                    fTextWidth = g.MeasureString(oAnnotation.Text, oAnnotation.Font).Width

                    ' Converts the X value to a pixel position along the X axis.
                    nXAxisPos = GetXAxisByValue(xDataValue)

                    track = m_Tracks(oAnnotation.TrackID).Rect
                    ' Loads this scale's limits into the shared mi_Y fields, and nValueRange is
                    ' read from them on the next line.
                    Y_Convert(m_Tracks(oAnnotation.TrackID).Scales.Item(oAnnotation.ScaleID), True)
                    nValueRange = mi_YDisplayMax - mi_YDisplayMin
                    ' On a logarithmic scale YValue goes through MyLog10, into the space of that range.
                    If m_Tracks(oAnnotation.TrackID).Scales.Item(oAnnotation.ScaleID).DataType > TREND_DATATYPE.TREND_DATA_LINEAR Then
                        yDataValue = MyLog10(oAnnotation.YValue)
                    Else
                        yDataValue = oAnnotation.YValue
                    End If

                    'Convert into local rectangle Rect varible for Plot area
                    If (m_Orientation = ScrollBarOrientation.Horizontal) Then
                        ' Scale StartPos and StopPos are fractions of the track height. The swap
                        ' keeps nStart no greater than nStop when StartPos exceeds StopPos.
                        nStart = track.Top + CInt(m_Tracks(oAnnotation.TrackID).Scales.Item(oAnnotation.ScaleID).StartPos * track.Height)
                        nStop = track.Top + CInt(m_Tracks(oAnnotation.TrackID).Scales.Item(oAnnotation.ScaleID).StopPos * track.Height)
                        If nStart > nStop Then
                            Swap(nStart, nStop)
                        End If
                        rctScale.Y = nStart
                        rctScale.Height = nStop - nStart
                    Else

                        ' In vertical orientation scale fractions are measured leftward from the
                        ' track's right edge.
                        nStart = track.Right - CInt(m_Tracks(oAnnotation.TrackID).Scales.Item(oAnnotation.ScaleID).StartPos * track.Width)
                        nStop = track.Right - CInt(m_Tracks(oAnnotation.TrackID).Scales.Item(oAnnotation.ScaleID).StopPos * track.Width)
                        If nStart > nStop Then
                            Swap(nStart, nStop)
                        End If
                        rctScale.X = nStart
                        rctScale.Width = nStop - nStart
                    End If

                    ' LeftTop starts the text at the point, RightBottom ends it there, and any
                    ' other mode centres it.
                    If m_Orientation = ScrollBarOrientation.Horizontal Then
                        If oAnnotation.XAlignMode = ValueAlignment.LeftTop Then
                            nTextX = nXAxisPos
                        ElseIf oAnnotation.XAlignMode = ValueAlignment.RightBottom Then
                            nTextX = nXAxisPos - fTextWidth
                        Else
                            nTextX = nXAxisPos - CInt(fTextWidth / 2)
                        End If
                        If m_Tracks(oAnnotation.TrackID).Scales.Item(oAnnotation.ScaleID).Invert = False Then
                            ' For example, rctScale.Top=100, Height=200, display 0..50 and YValue 25
                            ' give 100 + 200*25/50 = 200. Invert measures the same distance from
                            ' the opposite edge instead.
                            dYAxisPos = rctScale.Top + rctScale.Height * (mi_YDisplayMax - yDataValue) / nValueRange
                        Else
                            dYAxisPos = rctScale.Bottom - rctScale.Height * (mi_YDisplayMax - yDataValue) / nValueRange
                        End If
                        If oAnnotation.YAlignMode = ValueAlignment.LeftTop Then
                            nTextY = dYAxisPos
                        ElseIf oAnnotation.YAlignMode = ValueAlignment.RightBottom Then
                            nTextY = dYAxisPos - fTextHeight
                        Else
                            nTextY = dYAxisPos - CInt(fTextHeight / 2)
                        End If
                    Else
                        ' In vertical orientation the X axis runs vertically, so XAlignMode
                        ' positions the text in Y.
                        If oAnnotation.XAlignMode = ValueAlignment.LeftTop Then
                            nTextY = nXAxisPos
                        ElseIf oAnnotation.XAlignMode = ValueAlignment.RightBottom Then
                            nTextY = nXAxisPos - fTextHeight
                        Else
                            nTextY = nXAxisPos - CInt(fTextHeight / 2)
                        End If
                        If m_Tracks(oAnnotation.TrackID).Scales.Item(oAnnotation.ScaleID).Invert = False Then
                            ' Larger values lie toward the right. Example: Right 300, Width 200
                            ' and display 0..50 put 50 at 300 and 0 at 100. Invert measures from
                            ' the left edge instead.
                            dYAxisPos = rctScale.Right - rctScale.Width * (mi_YDisplayMax - yDataValue) / nValueRange
                        Else
                            dYAxisPos = rctScale.Left + rctScale.Width * (mi_YDisplayMax - yDataValue) / nValueRange
                        End If
                        If oAnnotation.YAlignMode = ValueAlignment.LeftTop Then
                            nTextX = dYAxisPos
                        ElseIf oAnnotation.YAlignMode = ValueAlignment.RightBottom Then
                            nTextX = dYAxisPos - fTextWidth
                        Else
                            nTextX = dYAxisPos - CInt(fTextWidth / 2)
                        End If
                    End If

                    ' Each annotation replaces the clip with its own track's client rectangle, so
                    ' text cannot spill into a neighbouring track.
                    g.SetClip(m_Tracks(oAnnotation.TrackID).ClientRect)
                    rcText.Width = fTextWidth
                    rcText.Height = fTextHeight
                    ' The user offsets are applied after alignment, so they shift the aligned box.
                    rcText.X = nTextX + oAnnotation.XOffset
                    rcText.Y = nTextY + oAnnotation.YOffset

                    With oAnnotation
                        ' A background is drawn only when either gradient colour has a nonzero
                        ' alpha.
                        If .BackFillStartColor.A > 0 Or .BackFillEndColor.A > 0 Then
                            Dim pathBox As New GraphicsPath
                            ' The shadow is a black box at alpha 96, shifted right and down by
                            ' BackShadowWidth. It is drawn first so the box covers it, and Reset
                            ' empties the path before the box rectangle is added.
                            If .BackShadowWidth > 0 Then
                                rcTextShadow = rcText
                                rcTextShadow.X = rcText.X + .BackShadowWidth
                                rcTextShadow.Y = rcText.Y + .BackShadowWidth
                                pathBox.AddRectangle(rcTextShadow)
                                DrawGradientPath(g, pathBox, rcTextShadow, Color.FromArgb(96, Color.Black), Color.FromArgb(96, Color.Black), 0)
                                pathBox.Reset()
                            End If
                            pathBox.AddRectangle(rcText)
                            DrawGradientPath(g, pathBox, rcText, .BackFillStartColor, .BackFillEndColor, .BackGradientMode)

                            If (Not pathBox Is Nothing) Then
                                pathBox.Dispose()
                                pathBox = Nothing
                            End If
                        End If

                        If .BorderWidth > 0 Then
                            Dim pen As New Pen(.BorderColor, .BorderWidth)
                            g.DrawRectangle(pen, rcText)
                            If (Not pen Is Nothing) Then
                                pen.Dispose()
                                pen = Nothing
                            End If
                        End If

                        Dim brush As New SolidBrush(.TextColor)
                        ' The text starts 1 pixel inside the box's left edge.
                        g.DrawString(oAnnotation.Text, oAnnotation.Font, brush, rcText.X + 1, rcText.Y)

                        If (Not brush Is Nothing) Then
                            brush.Dispose()
                            brush = Nothing
                        End If
                    End With
                End If
            End If
        Next 'oAnnotation
        ' Clears the per-track clip once after the loop, so later drawing on g is unclipped.
        g.ResetClip()
    End Sub

#End Region

End Class
