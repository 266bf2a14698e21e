' Part of the Trend UserControl that draws chart decorations (embossed or shadowed text, legend
' boxes with gradient or picture fills) and copies between device contexts with BitBlt. It keeps
' three off-screen bitmaps (m_Image, mi_StaticImage and, while a data cursor mode is active,
' mi_BeforeDataCursorImage), and rebuilds them at control size on each resize. Mouse input runs as
' a small state machine: OnMouseDown stores in mi_MouseClick what the press hit, OnMouseMove
' performs the matching drag and raises cstPan or cstTrackResized, and OnMouseUp sets it back to
' -1. Arrow, Home, End and page keys step the data cursor through the X buffer, shift the X
' display window when the cursor leaves it, raise cstDataCursorChanged, then redraw either the
' dynamic layer or only the cursor image.
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Math
Imports System.Runtime.InteropServices

Partial Public Class Trend
    Inherits UserControl

#Region " Property Definition "
#End Region

#Region " Local Function Result Definition "
#End Region

#Region " Global Structure Definition "
    ''' <summary>
    ''' Sequential layout fixes the two fields in memory in declared order: the Integer first, then
    ''' the Double.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure BROKENPOINT
        Dim VarID As Integer
        Dim X As Double
    End Structure
#End Region

#Region " Public Event "
    ''' <summary>
    ''' Raised only at the end of OnKeyDown, carrying m_DataCursorX as it stands after the key was
    ''' handled.
    ''' </summary>
    Public Event cstDataCursorChanged As cstDataCursorChangedEventHandler
    ''' <summary>
    ''' Raised on every mouse move while a track separator is being dragged (state 4), not only when
    ''' the button is released.
    ''' </summary>
    Public Event cstTrackResized As cstTrackResizedEventHandler
    ''' <summary>
    ''' Raised on every mouse move while an X or Y slider, the space between two sliders, or the
    ''' panned data is being dragged.
    ''' </summary>
    Public Event cstPan As cstPanEventHandler

    Public Delegate Sub cstDataCursorChangedEventHandler(ByVal nCursorXValue As Double)
    Public Delegate Sub cstPanEventHandler()
    Public Delegate Sub cstTrackResizedEventHandler()
#End Region

#Region " Local Function Definition "

    ''' <summary>
    ''' Horizontal placement comes from the StringFormat, and vertical placement from moving a
    ''' one-line-high copy of rc. Layers are drawn back to front: the offset shadow, then the emboss
    ''' edges chosen by nStyle, then the main text in nColor. Because the main text is drawn last,
    ''' it always covers the other layers.
    ''' </summary>
    Private Sub Draw3DText(ByVal g As Graphics, ByVal nText As String, ByVal nFont As Font, ByVal rc As Rectangle, ByVal nColor As Color, ByVal nAlignMode As Integer, ByVal nStyle As Integer, ByVal nShadowWidth As Integer, ByVal nShadowColor As Color)
        Dim sf As New StringFormat, rcShadow As Rectangle, rcSmboss As Rectangle, rc2 As Rectangle = rc, br As SolidBrush
        ' The layout rectangle is cut to the measured text height, so modes 0 to 2 leave it at
        ' rc.Top and the other modes only have to move Y.
        rc2.Height = g.MeasureString(nText, nFont).Height
        Select Case nAlignMode
            Case 0 'Left Top
                sf.Alignment = StringAlignment.Near
            Case 1 'Center Top
                sf.Alignment = StringAlignment.Center
            Case 2 'Right Top
                sf.Alignment = StringAlignment.Far
            Case 3 'Left Center
                sf.Alignment = StringAlignment.Near
                ' Example: rc.Top 10, rc.Height 40 and a text 16 high give Y = 10 + 20 - 8 = 22,
                ' which centres the line in rc.
                rc2.Y = rc.Top + rc.Height / 2 - g.MeasureString(nText, nFont).Height / 2
            Case 4 'Center Center
                sf.Alignment = StringAlignment.Center
                rc2.Y = rc.Top + rc.Height / 2 - g.MeasureString(nText, nFont).Height / 2
            Case 5 'Right Center
                sf.Alignment = StringAlignment.Far
                rc2.Y = rc.Top + rc.Height / 2 - g.MeasureString(nText, nFont).Height / 2
            Case 6 'Left Bottom
                sf.Alignment = StringAlignment.Near
                ' Bottom modes put the text's lower edge on rc.Bottom. For rc.Bottom 50 and a text
                ' 16 high, Y is 34.
                rc2.Y = rc.Bottom - g.MeasureString(nText, nFont).Height
            Case 7 'Center Bottom
                sf.Alignment = StringAlignment.Center
                rc2.Y = rc.Bottom - g.MeasureString(nText, nFont).Height
            Case 8 'Right Bottom
                sf.Alignment = StringAlignment.Far
                rc2.Y = rc.Bottom - g.MeasureString(nText, nFont).Height
        End Select
        ' The shadow uses the same StringFormat, moved right and down by nShadowWidth pixels. A
        ' width of zero or less draws no shadow.
        If nShadowWidth > 0 Then
            rcShadow = rc2
            rcShadow.X = rc2.X + nShadowWidth
            rcShadow.Y = rc2.Y + nShadowWidth
            br = New SolidBrush(nShadowColor)
            g.DrawString(nText, nFont, br, rcShadow, sf)
            If Not br Is Nothing Then br.Dispose() : br = Nothing
        End If
        rcSmboss = rc2
        ' Each style draws a one-pixel offset copy: 1 is a white edge up-left; 2 is a dark edge
        ' down-right; 3 draws both for a raised look; 4 is a white edge down-right; 5 is a dark
        ' edge up-left; 6 draws both the other way round. White uses alpha 144 and black alpha
        ' 196. Any other style, including 0, draws no emboss.
        Select Case nStyle
            Case 1
                rcSmboss.X = rc2.X - 1 : rcSmboss.Y = rc2.Y - 1
                br = New SolidBrush(Color.FromArgb(144, Color.White))
                g.DrawString(nText, nFont, br, rcSmboss, sf)
                If Not br Is Nothing Then br.Dispose() : br = Nothing
            Case 2
                rcSmboss.X = rc2.X + 1 : rcSmboss.Y = rc2.Y + 1
                br = New SolidBrush(Color.FromArgb(196, Color.Black))
                g.DrawString(nText, nFont, br, rcSmboss, sf)
                If Not br Is Nothing Then br.Dispose() : br = Nothing
            Case 3
                rcSmboss.X = rc2.X - 1 : rcSmboss.Y = rc2.Y - 1
                br = New SolidBrush(Color.FromArgb(144, Color.White))
                g.DrawString(nText, nFont, br, rcSmboss, sf)
                If Not br Is Nothing Then br.Dispose() : br = Nothing
                rcSmboss.X = rc2.X + 1 : rcSmboss.Y = rc2.Y + 1
                br = New SolidBrush(Color.FromArgb(196, Color.Black))
                g.DrawString(nText, nFont, br, rcSmboss, sf)
                If Not br Is Nothing Then br.Dispose() : br = Nothing
            Case 4
                rcSmboss.X = rc2.X + 1 : rcSmboss.Y = rc2.Y + 1
                br = New SolidBrush(Color.FromArgb(144, Color.White))
                g.DrawString(nText, nFont, br, rcSmboss, sf)
                If Not br Is Nothing Then br.Dispose() : br = Nothing
            Case 5
                rcSmboss.X = rc2.X - 1 : rcSmboss.Y = rc2.Y - 1
                br = New SolidBrush(Color.FromArgb(196, Color.Black))
                g.DrawString(nText, nFont, br, rcSmboss, sf)
                If Not br Is Nothing Then br.Dispose() : br = Nothing
            Case 6
                rcSmboss.X = rc2.X - 1 : rcSmboss.Y = rc2.Y - 1
                br = New SolidBrush(Color.FromArgb(196, Color.Black))
                g.DrawString(nText, nFont, br, rcSmboss, sf)
                If Not br Is Nothing Then br.Dispose() : br = Nothing
                rcSmboss.X = rc2.X + 1 : rcSmboss.Y = rc2.Y + 1
                br = New SolidBrush(Color.FromArgb(144, Color.White))
                g.DrawString(nText, nFont, br, rcSmboss, sf)
                If Not br Is Nothing Then br.Dispose() : br = Nothing
        End Select
        ' The main text is drawn last so it sits on top of the shadow and emboss copies.
        br = New SolidBrush(nColor)
        g.DrawString(nText, nFont, br, rc2, sf)
        If Not br Is Nothing Then br.Dispose() : br = Nothing
        If Not sf Is Nothing Then sf.Dispose() : sf = Nothing
    End Sub

    'Chart region operation
    Private Function GetRectByPt(ByVal Pt() As Point) As Rectangle
        ' Returns the bounding box of the points. Pt must hold at least one element, because Pt(0)
        ' is read without a check. Width and height are plain differences, so a single point gives
        ' a zero-size rectangle. Example: (2,5), (8,1), (4,9) give X 2, Y 1, Width 6, Height 8.
        Dim X As Integer, rc As Rectangle
        Dim MinX As Integer = Pt(0).X
        For X = 1 To Pt.GetUpperBound(0)
            If Pt(X).X < MinX Then MinX = Pt(X).X
        Next X
        Dim MaxX As Integer = Pt(0).X
        For X = 1 To Pt.GetUpperBound(0)
            If Pt(X).X > MaxX Then MaxX = Pt(X).X
        Next X
        Dim MinY As Integer = Pt(0).Y
        For X = 1 To Pt.GetUpperBound(0)
            If Pt(X).Y < MinY Then MinY = Pt(X).Y
        Next X
        Dim MaxY As Integer = Pt(0).Y
        For X = 1 To Pt.GetUpperBound(0)
            If Pt(X).Y > MaxY Then MaxY = Pt(X).Y
        Next X
        rc.X = MinX : rc.Y = MinY
        rc.Width = MaxX - MinX
        rc.Height = MaxY - MinY
        GetRectByPt = rc
    End Function
    Private Sub DoResize()
        ' Any error while the bitmaps are created jumps to L0, and DoResize ends without reporting
        ' it.
        On Error GoTo L0

        ' Both sides must exceed one pixel before any bitmap is replaced, so a collapsed control
        ' keeps its previous bitmaps.
        If Me.Width > 1 And Me.Height > 1 Then
            ' The old bitmap is disposed before the new one is assigned, so each resize holds one
            ' image of each kind.
            If Not m_Image Is Nothing Then m_Image.Dispose()
            m_Image = New Bitmap(Me.Width, Me.Height)
            If Not mi_StaticImage Is Nothing Then mi_StaticImage.Dispose()
            mi_StaticImage = New Bitmap(Me.Width, Me.Height)
            ' The cursor backup image is allocated only when a data cursor mode is active;
            ' otherwise an old one is dropped, and the DataCursorMode setter makes it anew.
            If m_DataCursorMode > TREND_CURSOR.TREND_NONE Then
                If Not mi_BeforeDataCursorImage Is Nothing Then mi_BeforeDataCursorImage.Dispose()
                mi_BeforeDataCursorImage = New Bitmap(Me.Width, Me.Height)
            ElseIf Not mi_BeforeDataCursorImage Is Nothing Then
                mi_BeforeDataCursorImage.Dispose() : mi_BeforeDataCursorImage = Nothing
            End If
        End If
L0:
    End Sub

    ''' <summary>
    ''' The caller owns the returned path and must dispose it, as DrawLegend does after each item.
    ''' </summary>
    Private Function CreateLegendPath(ByVal rc As Rectangle) As GraphicsPath
        Dim nPath As New GraphicsPath
        nPath.AddRectangle(rc)
        Return nPath
    End Function
    Private Sub DrawLegendPath(ByVal g As Graphics, _
                         ByVal nPath As GraphicsPath, _
                         ByVal nStartColor As Color, _
                         ByVal nEndColor As Color, _
                         ByVal nGradientMode As Integer, _
                         ByVal nBorderColor As Color, _
                         ByVal nBorderWidth As Integer, _
                         ByVal nPicture As Image, _
                         ByVal nPictureTransparent As Boolean, _
                         ByVal nPictureTransColor As Color, _
                         ByVal nShadowWidth As Integer, _
                         ByVal nShadowColor As Color, _
                         ByVal nText As String, _
                         ByVal nTextFont As Font, _
                         ByVal nTextAlign As Integer, _
                         ByVal nTextXOffset As Integer, _
                         ByVal nTextYOffset As Integer, _
                         ByVal nTextColor As Color)
        ' The shadow pass works on a translated copy of the path, then the real pass draws the
        ' fill or picture, the border and the text at the original bounds. Text sits 2 pixels
        ' right of the box when nTextAlign is 0. Otherwise it ends 2 pixels left of the box: for
        ' rc.Left 100 and a text 40 wide, it starts at 58. In both cases it is raised 2 pixels
        ' above the box's top, plus the given offsets.
        Dim rc As Rectangle, tx As Integer, mx As Matrix, nPath2 As GraphicsPath

        If nShadowWidth > 0 Then
            mx = New Matrix
            ' A clone is translated so the caller's path stays where it is for the main pass
            ' below.
            nPath2 = nPath.Clone
            mx.Translate(nShadowWidth, nShadowWidth)
            nPath2.Transform(mx)
            ' The shadow text is placed from these translated bounds, so it shifts by the same
            ' nShadowWidth as the shadow box.
            rc = Rectangle.Truncate(nPath2.GetBounds)
            ' Passing the shadow colour as both gradient ends gives a solid shadow fill.
            DrawGradientPath(g, nPath2, rc, nShadowColor, nShadowColor, 0)
            If nBorderWidth > 0 Then
                Using shadowPen As New Pen(nShadowColor, nBorderWidth)
                    g.DrawPath(shadowPen, nPath2)
                End Using
            End If
            Using shadowBrush As New SolidBrush(nShadowColor)
                If nTextAlign = 0 Then 'Left
                    g.DrawString(nText, nTextFont, shadowBrush, rc.Right + 2 + nTextXOffset, rc.Top - 2 + nTextYOffset)
                Else 'Right
                    tx = g.MeasureString(nText, nTextFont).Width
                    g.DrawString(nText, nTextFont, shadowBrush, rc.Left - 2 - tx + nTextXOffset, rc.Top - 2 + nTextYOffset)
                End If
            End Using
            If Not mx Is Nothing Then mx.Dispose() : mx = Nothing
            nPath2.Dispose()
        End If

        ' The bounds are taken again from the untranslated path, so the fill, border and text use
        ' the real position.
        rc = Rectangle.Truncate(nPath.GetBounds)
        If nPicture Is Nothing Then
            DrawGradientPath(g, nPath, rc, nStartColor, nEndColor, nGradientMode)
        Else
            If nPictureTransparent = True Then
                ' The picture is cloned so MakeTransparent changes only the copy. The copy is
                ' disposed right after drawing.
                Dim bm1 As Bitmap = nPicture.Clone
                bm1.MakeTransparent(nPictureTransColor)
                g.DrawImage(bm1, rc)
                If Not bm1 Is Nothing Then bm1.Dispose() : bm1 = Nothing
            Else
                g.DrawImage(nPicture, rc)
            End If
        End If
        If nBorderWidth > 0 Then
            Using borderPen As New Pen(nBorderColor, nBorderWidth)
                g.DrawPath(borderPen, nPath)
            End Using
        End If
        Using textBrush As New SolidBrush(nTextColor)
            If nTextAlign = 0 Then 'Left
                g.DrawString(nText, nTextFont, textBrush, rc.Right + 2 + nTextXOffset, rc.Top - 2 + nTextYOffset)
            Else 'Right
                tx = g.MeasureString(nText, nTextFont).Width
                g.DrawString(nText, nTextFont, textBrush, rc.Left - 2 - tx + nTextXOffset, rc.Top - 2 + nTextYOffset)
            End If
        End Using
    End Sub
    Private Sub DrawLegend(ByVal g As Graphics)
        Dim itm As LegendItem, rc As Rectangle, nPath As GraphicsPath
        For Each itm In m_Legends
            With itm
                ' The item's X and Y are fractions of the control size, while Width and Height are
                ' in pixels. Example: X 0.8 on a control 500 wide gives rc.X 400.
                rc.X = .X * Me.Width : rc.Y = .Y * Me.Height
                rc.Width = .Width : rc.Height = .Height
                nPath = CreateLegendPath(rc)
                ' Every legend's shadow uses the same black at alpha 96; only the shadow width
                ' comes from the item.
                DrawLegendPath(g, nPath, _
                               .FillStartColor, .FillEndColor, .GradientMode, _
                               .BorderColor, .BorderWidth, _
                               .Picture, .PictureTransparent, .PictureTransColor, _
                               .ShadowWidth, _
                               Color.FromArgb(96, Color.Black), _
                               .Text, .TextFont, .TextAlign, .TextXOffset, .TextYOffset, .TextColor)
            End With
            ' Each item's path is disposed inside the loop, so none outlives its own drawing.
            nPath.Dispose()
        Next itm
    End Sub
    ''' <summary>
    ''' Copies a Width by Height block from the top-left of the source to the top-left of the
    ''' target. While the HDCs are held, neither Graphics can be used for GDI+ drawing, so both are
    ''' released right after the copy.
    ''' </summary>
    Private Sub MyBitBlt(ByVal SourceGraphics As Graphics, ByVal TargetGraphics As Graphics, ByVal Width As Integer, ByVal Height As Integer)
        Dim hdc1 As IntPtr = SourceGraphics.GetHdc
        Dim hdc2 As IntPtr = TargetGraphics.GetHdc
        BitBlt(hdc2, 0, 0, Width, Height, hdc1, 0, 0, SRCCOPY)
        SourceGraphics.ReleaseHdc(hdc1)
        TargetGraphics.ReleaseHdc(hdc2)
    End Sub
#End Region

#Region " Event Function Definition "
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        ' The base handler runs first, then the off-screen bitmaps are rebuilt at the new size.
        DoResize()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' With Resume Next, a failing hit test moves on to the next statement rather than ending
        ' the handler.
        On Error Resume Next
        MyBase.OnMouseDown(e)

        ' The track under the press is stored for every click, even when a slider takes the click.
        ' OnKeyDown later needs it to be 0 or more.
        m_ClickTrackID = GetTrackAtPoint(e.X, e.Y)
        ' Hit tests run in priority order and the first match wins: 1 left X slider, 2 right X
        ' slider, 3 Y display slider, 4 track separator, TDATACURSOR or 8 inside a track, 6
        ' between the X sliders, 7 between the Y sliders, and -1 for anything else.
        If mi_rcLeftSld.Contains(e.X, e.Y) Then
            ' When the X sliders are hidden, a press on their rectangle sets no state, and the
            ' later hit tests are not tried.
            If m_XSliderVisible Then mi_MouseClick = 1
        ElseIf mi_rcRightSld.Contains(e.X, e.Y) Then
            If m_XSliderVisible Then mi_MouseClick = 2
        ElseIf Me.GetYDisplaySldClick(e.X, e.Y) = 1 Then
            mi_MouseClick = 3
        ElseIf Me.GetTrackSep(e.X, e.Y, mi_ResizeTrackID) > 0 Then
            mi_MouseClick = 4
        ElseIf m_ClickTrackID > -1 Then
            ' A left press starts a data cursor drag, but only while a cursor mode is active. Any
            ' other button starts panning if m_EnablePanning is set.
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If m_DataCursorMode > TREND_CURSOR.TREND_NONE Then
                    mi_MouseClick = MouseState.TDATACURSOR
                    ShowMouseCursorLine(e)
                End If
            Else
                If m_EnablePanning Then
                    mi_MouseClick = 8
                    ' GetDeltaXY gets the press point here, before OnMouseMove calls PanXYData for
                    ' state 8.
                    GetDeltaXY(m_ClickTrackID, 0, e.X, e.Y, 0)
                End If
            End If
        ElseIf Me.GetBetweenXSliders(e.X, e.Y) > -1 Then
            If m_XSliderVisible Then
                mi_MouseClick = 6
                GetDeltaXY(0, 0, e.X, e.Y, 0)
            End If
        ElseIf Me.GetBetweenYSliders(e.X, e.Y) > -1 Then
            mi_MouseClick = 7
            ' The Y track and scale found by GetBetweenYSliders go to GetDeltaXY with a last
            ' argument of 1, where the X cases above pass 0.
            GetDeltaXY(mi_YTwoSldTrackID, mi_YTwoSldScaleID, e.X, e.Y, 1)
        Else
            mi_MouseClick = -1
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        On Error Resume Next
        MyBase.OnMouseMove(e)

        ' Moves with no button pressed only update the mouse pointer shape from the hit position.
        If e.Button = Windows.Forms.MouseButtons.None Then
            SetMouseCursor(e.X, e.Y)
        Else
            ' Left drags handle every state. Other buttons handle only states 4 and 8, so a right
            ' drag that began on a slider does nothing.
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If mi_MouseClick = 1 Then
                    MoveXLeftSld(e.X, e.Y)
                    RaiseEvent cstPan()
                End If
                If mi_MouseClick = 2 Then
                    MoveXRightSld(e.X, e.Y)
                    RaiseEvent cstPan()
                End If
                If mi_MouseClick = 3 Then
                    MoveYDisplaySld(e.X, e.Y)
                    RaiseEvent cstPan()
                End If
                If mi_MouseClick = 4 Then
                    ResizeTrack(e)
                    RaiseEvent cstTrackResized()
                End If
                If mi_MouseClick = MouseState.TDATACURSOR Then
                    ShowMouseCursorLine(e)
                End If
                If mi_MouseClick = 6 Then
                    MoveXTwoSlds(e.X, e.Y)
                    RaiseEvent cstPan()
                End If
                If mi_MouseClick = 7 Then
                    MoveYTwoSlds(e.X, e.Y)
                    RaiseEvent cstPan()
                End If
            Else
                ' Track resizing follows any button, because OnMouseDown sets state 4 whichever
                ' button was pressed.
                If mi_MouseClick = 4 Then
                    ResizeTrack(e)
                    RaiseEvent cstTrackResized()
                End If
                If mi_MouseClick = 8 Then
                    PanXYData(e.X, e.Y)
                    RaiseEvent cstPan()
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Resetting the state means later moves with the button up, or a new press elsewhere, do
        ' not continue the old drag.
        mi_MouseClick = -1
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        ' DrawGraph is skipped for a disposed or hidden control.
        If Me.IsDisposed = False Then
            If Me.Visible = True Then DrawGraph()
        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The base background is painted only in the designer or when BackColor is Transparent.
        If (Me.DesignMode = True) Or (Me.BackColor = Color.Transparent) Then
            MyBase.OnPaintBackground(e)
        End If
        ' With m_BackTransparent set, the paint surface's current content is copied into
        ' mi_StaticImage at full control size before OnPaint runs. Both HDCs are released before g
        ' is disposed.
        If m_BackTransparent = True Then
            If Not mi_StaticImage Is Nothing Then
                Dim g As Graphics = Graphics.FromImage(mi_StaticImage)
                Dim hdc1 As IntPtr = e.Graphics.GetHdc
                Dim hdc2 As IntPtr = g.GetHdc
                BitBlt(hdc2, 0, 0, Me.Width, Me.Height, hdc1, 0, 0, SRCCOPY)
                e.Graphics.ReleaseHdc(hdc1)
                g.ReleaseHdc(hdc2)
                g.Dispose() : g = Nothing
            End If
        End If
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            ' The arrow keys are claimed as input keys so they reach OnKeyDown, instead of being
            ' used by the form to move focus.
            Case Keys.Up, Keys.Down, Keys.Left, Keys.Right
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        On Error GoTo L0
        Dim bChanged As Boolean, bCanMove As Boolean = False
        MyBase.OnKeyDown(e)
        ' Keys do nothing until a mouse press has landed on a track, because OnMouseDown leaves
        ' m_ClickTrackID below 0 otherwise.
        If m_ClickTrackID < 0 Then Exit Sub

        ' Keyboard stepping works only when m_DataCursorMode equals 2.
        If m_DataCursorMode <> 2 Then Exit Sub
        ' Feeding and the sliders move only the mi_ window; the keys page from the one shown.
        ' GetIndexByCursorX takes display units, so its lookups read the mi_ fields.
        X_Convert(False)

        Select Case e.KeyCode
            Case Keys.Left, Keys.Up
                If e.KeyCode = Keys.Left Then
                    ' Only the key that matches the orientation steps through the data: Left when
                    ' m_Orientation is 0, Up when it is 1. The other key moves the pixel position
                    ' by one, limited to the clicked track's rectangle, and leaves m_DataCursorX
                    ' unchanged.
                    If m_Orientation = 0 Then
                        bCanMove = True
                    Else
                        bCanMove = False
                        mi_DataCursorPosX -= 1
                        If mi_DataCursorPosX < m_Tracks(m_ClickTrackID).Rect.Left Then mi_DataCursorPosX = m_Tracks(m_ClickTrackID).Rect.Left
                    End If
                End If
                If e.KeyCode = Keys.Up Then
                    If m_Orientation = 1 Then
                        bCanMove = True
                    Else
                        bCanMove = False
                        mi_DataCursorPosY -= 1
                        If mi_DataCursorPosY < m_Tracks(m_ClickTrackID).Rect.Top Then mi_DataCursorPosY = m_Tracks(m_ClickTrackID).Rect.Top
                    End If
                End If
                If bCanMove Then
                    ' The current cursor's sample index is found, then moved one step. In forward
                    ' direction "back" means index - 1, stopping at 0. Otherwise it means index +
                    ' 1, stopping at LatestBufIndex(0).
                    Dim Index As Integer = GetIndexByCursorX(mi_DataCursorX, 0)
                    If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                        If Index > 0 Then Index -= 1
                    Else
                        If Index < LatestBufIndex(0) Then Index += 1
                    End If
                    m_DataCursorX = mi_XDataBuf(Index, 0)
                    Dim XMin, XMax, XDisplaySize As Double
                    ' If the cursor has left the window, the window shifts by half its width and
                    ' is clamped to m_XMin..m_XMax, keeping its size where possible. Example:
                    ' window 100..200 and cursor 95 give 50..150. With m_XMin 80 the result is
                    ' 80..180.
                    If m_Direction = BS_Direction.BS_DRI_FORWARD Then 'Right Side To Left Side
                        If m_DataCursorX < m_XDisplayMin Then
                            XDisplaySize = m_XDisplayMax - m_XDisplayMin
                            XMin = m_XDisplayMin - XDisplaySize / 2
                            If XMin < m_XMin Then XMin = m_XMin
                            XMax = XMin + XDisplaySize
                            If XMax > m_XMax Then XMax = m_XMax
                            ' cstSetXDisplay is called only when the window really moves. bChanged
                            ' then selects the full dynamic redraw at the end.
                            If XMin <> m_XDisplayMin Or XMax <> m_XDisplayMax Then cstSetXDisplay(XMin, XMax) : bChanged = True
                        End If
                    Else 'Left Side To Right Side
                        If m_DataCursorX > m_XDisplayMax Then
                            XDisplaySize = m_XDisplayMax - m_XDisplayMin
                            XMax = m_XDisplayMax + XDisplaySize / 2
                            If XMax > m_XMax Then XMax = m_XMax
                            XMin = XMax - XDisplaySize
                            If XMin < m_XMin Then XMin = m_XMin
                            If XMin <> m_XDisplayMin Or XMax <> m_XDisplayMax Then cstSetXDisplay(XMin, XMax) : bChanged = True
                        End If
                    End If
                End If
            Case Keys.Right, Keys.Down
                If e.KeyCode = Keys.Right Then
                    If m_Orientation = 0 Then
                        bCanMove = True
                    Else
                        bCanMove = False
                        mi_DataCursorPosX += 1
                        If mi_DataCursorPosX > m_Tracks(m_ClickTrackID).Rect.Right Then mi_DataCursorPosX = m_Tracks(m_ClickTrackID).Rect.Right
                    End If
                End If
                If e.KeyCode = Keys.Down Then
                    If m_Orientation = 1 Then
                        bCanMove = True
                    Else
                        bCanMove = False
                        mi_DataCursorPosY += 1
                        If mi_DataCursorPosY > m_Tracks(m_ClickTrackID).Rect.Bottom Then mi_DataCursorPosY = m_Tracks(m_ClickTrackID).Rect.Bottom
                    End If
                End If
                If bCanMove Then
                    Dim Index As Integer = GetIndexByCursorX(mi_DataCursorX, 0)
                    ' This mirrors the backward step: forward direction moves to index + 1,
                    ' stopping at LatestBufIndex(0). Otherwise it moves to index - 1, stopping at
                    ' 0.
                    If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                        If Index < LatestBufIndex(0) Then Index += 1
                    Else
                        If Index > 0 Then Index -= 1
                    End If
                    m_DataCursorX = mi_XDataBuf(Index, 0)
                    Dim XMin, XMax, XDisplaySize As Double
                    If m_Direction = BS_Direction.BS_DRI_FORWARD Then 'Right Side To Left Side
                        ' This mirrors the scroll above, toward the other end. Example: window
                        ' 100..200 and cursor 205 give 150..250. With m_XMax 230 the result is
                        ' 130..230.
                        If m_DataCursorX > m_XDisplayMax Then
                            XDisplaySize = m_XDisplayMax - m_XDisplayMin
                            XMax = m_XDisplayMax + XDisplaySize / 2
                            If XMax > m_XMax Then XMax = m_XMax
                            XMin = XMax - XDisplaySize
                            If XMin < m_XMin Then XMin = m_XMin
                            If XMin <> m_XDisplayMin Or XMax <> m_XDisplayMax Then cstSetXDisplay(XMin, XMax) : bChanged = True
                        End If
                    Else 'Left Side To Right Side
                        If m_DataCursorX < m_XDisplayMin Then
                            XDisplaySize = m_XDisplayMax - m_XDisplayMin
                            XMin = m_XDisplayMin - XDisplaySize / 2
                            If XMin < m_XMin Then XMin = m_XMin
                            XMax = XMin + XDisplaySize
                            If XMax > m_XMax Then XMax = m_XMax
                            If XMin <> m_XDisplayMin Or XMax <> m_XDisplayMax Then cstSetXDisplay(XMin, XMax) : bChanged = True
                        End If
                    End If
                End If
            Case Keys.Home

                ' Home jumps to the first sample inside the window. If the looked-up sample lies
                ' before m_XDisplayMin, the next one is used. The window itself does not move.
                Dim Index As Integer = GetIndexByCursorX(mi_XDisplayMin, 0)
                If mi_XDataBuf(Index, 0) < m_XDisplayMin Then
                    If Index < LatestBufIndex(0) Then Index += 1
                End If
                m_DataCursorX = mi_XDataBuf(Index, 0)
            Case Keys.End

                ' End jumps to the last sample that is not past m_XDisplayMax, stepping back one
                ' index if needed. The window does not move.
                Dim Index As Integer = GetIndexByCursorX(mi_XDisplayMax, 0)
                If mi_XDataBuf(Index, 0) > m_XDisplayMax Then
                    If Index > 0 Then Index -= 1
                End If
                m_DataCursorX = mi_XDataBuf(Index, 0)
            Case Keys.PageUp

                Dim XMin, XMax, XDisplaySize As Double
                XDisplaySize = m_XDisplayMax - m_XDisplayMin
                ' The target is one window width before the cursor. For a logarithmic X type it
                ' goes through MyLog10, because GetIndexByCursorX takes display units.
                Dim Index As Integer = GetIndexByCursorX(If(m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR, m_DataCursorX - XDisplaySize, MyLog10(m_DataCursorX - XDisplaySize)), 0)
                m_DataCursorX = mi_XDataBuf(Index, 0)
                ' The window moves back a full width, clamped. Example: window 100..200 gives
                ' 0..100 when m_XMin is 0 or less, and 20..120 when m_XMin is 20.
                XMin = m_XDisplayMin - XDisplaySize
                If XMin < m_XMin Then XMin = m_XMin
                XMax = XMin + XDisplaySize
                If XMax > m_XMax Then XMax = m_XMax
                If XMin <> m_XDisplayMin Or XMax <> m_XDisplayMax Then cstSetXDisplay(XMin, XMax) : bChanged = True
            Case Keys.PageDown

                Dim XMin, XMax, XDisplaySize As Double
                XDisplaySize = m_XDisplayMax - m_XDisplayMin
                ' PageDown mirrors PageUp: the target is one window width after the cursor, and
                ' the window moves forward a full width, clamped at m_XMax.
                Dim Index As Integer = GetIndexByCursorX(If(m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR, m_DataCursorX + XDisplaySize, MyLog10(m_DataCursorX + XDisplaySize)), 0)
                m_DataCursorX = mi_XDataBuf(Index, 0)
                XMax = m_XDisplayMax + XDisplaySize
                If XMax > m_XMax Then XMax = m_XMax
                XMin = XMax - XDisplaySize
                If XMin < m_XMin Then XMin = m_XMin
                If XMin <> m_XDisplayMin Or XMax <> m_XDisplayMax Then cstSetXDisplay(XMin, XMax) : bChanged = True
        End Select
        ' The line is drawn at mi_DataCursorX, so the key's position is converted back to it, as
        ' cstSetXDisplay already did when the window moved.
        If Not bChanged Then X_Convert(True)
        ' The Select has no Case Else, so any key reaches this point. For example, a letter key
        ' still raises the event with an unchanged cursor and shows the cursor image again.
        RaiseEvent cstDataCursorChanged(m_DataCursorX)
        If bChanged Then cstRedrawDynamic() Else ShowDataCursorImage()
' An error anywhere above jumps here, so neither the event nor a redraw follows.
L0:
    End Sub
#End Region

End Class
