' Draws a multi-track trend chart into off-screen bitmaps and moves its X display window when the
' user drags the sliders. SelvenoCtrl_Init sets the default styles and creates the bitmaps, and
' SelvenoCtrl_Terminate releases them. DrawGraph builds the picture in layers. The static parts go
' into mi_StaticImage, which is copied into m_Image; the changing parts are drawn over that copy,
' and the result is drawn on screen. When a data cursor is on, a snapshot kept in
' mi_BeforeDataCursorImage lets the cursor be redrawn without rebuilding the tracks. The X pan
' methods shift mi_XDisplayMin and mi_XDisplayMax together, keeping their span, and then call
' cstRedrawDynamic.
Imports Microsoft.VisualBasic
Imports System
Imports System.Math
Imports System.Resources
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Imaging


#Region "Trend : UserControl"
Partial Public Class Trend
    Inherits System.Windows.Forms.UserControl

#Region " Control Method "
    ''' <summary>
    ''' Must run before any drawing, because it sets the defaults that DrawGraph reads and creates
    ''' m_Image and mi_StaticImage at the control's current size. New Bitmap throws if Width or
    ''' Height is zero, so the control needs a positive size at this point.
    ''' </summary>
    Private Sub SelvenoCtrl_Init()
        ' UserPaint with AllPaintingInWmPaint lets the control paint everything itself in WM_PAINT
        ' without a separate background erase, and ResizeRedraw repaints the whole control on each
        ' resize.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
        ' SupportsTransparentBackColor must be on before BackColor can be set to
        ' Color.Transparent, because Windows Forms rejects a transparent BackColor otherwise.
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        UpdateStyles()

        m_BackTransparent = False
        If m_BackTransparent Then
            BackColor = Color.Transparent
        Else
            BackColor = SystemColors.Control
        End If

        m_AutoRedraw = True

        m_BorderWidth = 0
        m_BorderColor = m_def_BorderColor
        m_BorderLight = m_def_BorderLight
        m_BorderShadow = m_def_BorderShadow
        m_InLineWidth = 6
        m_InLineStyle = 2
        m_OutLineWidth = 10
        m_OutLineStyle = 1
        m_BorderGradientMode = 4    'Inverse Forward Diagonal
        m_BorderShape = 0       '0-Rectangle,1-Rounded Rectangle,2-Circle,3-Ellipse
        'Default - Single-Raised Outline
        m_BorderMode = 2        'DrawingEdge '0-< None >,1-< Mono >,2-Single-Raised Outline,3-Deep-Raised Outline,4-Button
        m_BackFillStartColor = m_def_BackFillStartColor
        m_BackFillEndColor = m_def_BackFillEndColor
        m_BackGradientMode = 0   'Horizontal Gradient
        m_GraphicSmooth = 2     'SmoothingMode
        m_Effect = 0            'Null
        m_Orientation = 0
        m_Direction = 0         'Forward
        m_AreaLeft = m_def_AreaLeft
        m_AreaWidth = m_def_AreaWidth
        m_AreaTop = m_def_AreaTop
        m_AreaHeight = m_def_AreaHeight

        m_BufferSize = m_def_BufferSize

        m_XMax = 20
        m_XMin = 0
        mi_InitXMin = m_XMin

        m_XDisplayMax = 20
        m_XDisplayMin = 0

        m_XDataType = 0         'Numeric
        m_XMajorTicNum = 5
        m_XMinorTicNum = 4
        m_XLabelVisible = True
        m_XLabelAlign = 2       'Center
        m_XLabelOffset = 0
        m_XLabelFormat = "##0.0"

        m_MajorTicLen = 7
        m_MinorTicLen = 4
        m_XGridVisible = True
        m_GridStyle = 2 '0-Dots,1-Dash,2-Solid
        m_GridColor = m_def_GridColor
        m_GridMove = True
        m_GridFore = False

        m_DisplayMode = 0       'Swept Display Mode
        m_SweepLineColor = m_def_SweepLineColor
        m_SweepLineWidth = 1

        m_DigitalStyle = 0      'None Digital display
        m_DigitalFormat = "##0.0"

        m_EnableTrackSizing = True
        m_EnablePanning = True
        m_XSliderVisible = True

        m_StatEnabled = False
        m_Pause = False

        m_DataCursorMode = 0
        m_DataCursorColor = m_def_DataCursorColor
        m_DataCursorWidth = 1
        m_DataCursorStyle = 0

        m_DataCursorWindowTextColor = m_def_DataCursorWindowTextColor
        m_DataCursorWindowBackFillStartColor = m_def_DataCursorWindowBackFillStartColor
        m_DataCursorWindowBackFillEndColor = m_def_DataCursorWindowBackFillEndColor
        m_DataCursorWindowBackGradientMode = 0
        m_DataCursorWindowBorderColor = m_def_DataCursorWindowBorderColor
        m_DataCursorWindowBorderWidth = 1
        m_DataCursorWindowShadowWidth = 2

        m_TrackSeparation = m_def_TrackSeparation
        m_TrackBorder = 1

        m_GraphicSmooth = 2

        ' X_Convert runs only after every X default above is assigned, so it works from these
        ' values.
        X_Convert(True)
        LoadSliderIcon()
        ' Both bitmaps match the control size, so DrawGraph can copy mi_StaticImage onto m_Image
        ' at 0,0 and cover it exactly.
        m_Image = New Bitmap(Me.Width, Me.Height)
        mi_StaticImage = New Bitmap(Me.Width, Me.Height)
        ' The snapshot bitmap is made only when a data cursor mode above TREND_NONE is set; while
        ' it is Nothing, MakeDataCursorImage returns at once.
        If m_DataCursorMode > TREND_CURSOR.TREND_NONE AndAlso mi_BeforeDataCursorImage Is Nothing Then mi_BeforeDataCursorImage = New Bitmap(Me.Width, Me.Height)
    End Sub

    ''' <summary>
    ''' Each collection is cleared and set to Nothing only when it holds items, so an empty
    ''' collection keeps its reference. Each bitmap is disposed before its field is cleared, and the
    ''' data buffers are then dropped.
    ''' </summary>
    Private Sub SelvenoCtrl_Terminate()

        If m_Marks.Count > 0 Then
            m_Marks.Clear()
            m_Marks = Nothing
        End If

        If m_Annotations.Count > 0 Then
            m_Annotations.Clear()
            m_Annotations = Nothing
        End If

        If m_XBands.Count > 0 Then
            m_XBands.Clear()
            m_XBands = Nothing
        End If

        If m_Legends.Count > 0 Then
            m_Legends.Clear()
            m_Legends = Nothing
        End If

        If m_Captions.Count > 0 Then
            m_Captions.Clear()
            m_Captions = Nothing
        End If

        If m_Vars.Count > 0 Then
            m_Vars.Clear()
            m_Vars = Nothing
        End If

        If m_Tracks.Count > 0 Then
            m_Tracks.Clear()
            m_Tracks = Nothing
        End If

        ' Bitmaps hold GDI+ handles, so they are disposed here instead of being left to the
        ' garbage collector.
        If m_BackPicture IsNot Nothing Then m_BackPicture.Dispose() : m_BackPicture = Nothing
        If m_Image IsNot Nothing Then m_Image.Dispose() : m_Image = Nothing
        If mi_StaticImage IsNot Nothing Then mi_StaticImage.Dispose() : mi_StaticImage = Nothing
        If mi_BeforeDataCursorImage IsNot Nothing Then mi_BeforeDataCursorImage.Dispose() : mi_BeforeDataCursorImage = Nothing

        If mi_XDispSldUpPic IsNot Nothing Then mi_XDispSldUpPic.Dispose() : mi_XDispSldUpPic = Nothing
        If mi_XDispSldDownPic IsNot Nothing Then mi_XDispSldDownPic.Dispose() : mi_XDispSldDownPic = Nothing
        If mi_YDispSldLeftPic IsNot Nothing Then mi_YDispSldLeftPic.Dispose() : mi_YDispSldLeftPic = Nothing
        If mi_YDispSldRightPic IsNot Nothing Then mi_YDispSldRightPic.Dispose() : mi_YDispSldRightPic = Nothing

        ' The array buffers hold no unmanaged handles, so dropping the references is enough.
        mi_XDataBuf = Nothing : mi_YDataBuf = Nothing

        mi_CandleXDateBuf = Nothing
        mi_CandleOpenBuf = Nothing : mi_CandleCloseBuf = Nothing
        mi_CandleMaxBuf = Nothing : mi_CandleMinBuf = Nothing

        mi_tmpYDataBuf = Nothing : mi_tmpXDataBuf = Nothing
        mi_tmpCandleXDateBuf = Nothing : mi_tmpCandleOpenBuf = Nothing
        mi_tmpCandleCloseBuf = Nothing : mi_tmpCandleMaxBuf = Nothing
        mi_tmpCandleMinBuf = Nothing
        mi_BrokenPoints = Nothing
    End Sub
#End Region

#Region " Drawing Method "

    ''' <summary>
    ''' Rebuilds the whole chart and returns at once if either bitmap is missing. Under On Error
    ''' Resume Next a failing step is skipped and the rest still runs, so a partial picture can
    ''' reach the screen instead of raising an exception.
    ''' </summary>
    Private Sub DrawGraph()
        On Error Resume Next
        If m_Image Is Nothing Then Exit Sub
        If mi_StaticImage Is Nothing Then Exit Sub

        Dim gr As Graphics, cg As Graphics

        ' Static layer: background, track clients, tic lines, Y labels, legend and captions. These
        ' stay unchanged until the next full redraw.
        gr = Graphics.FromImage(mi_StaticImage)
        SetGraphicSmooth(gr, True)

        ' With a transparent back colour the bitmap is not cleared, so whatever it already held
        ' stays under the new drawing.
        If m_BackTransparent Then
        Else
            gr.Clear(Me.BackColor)
        End If

        DrawBackground(gr)
        ' ResizeFunction is called after the background and before any track is drawn, so the
        ' track drawing that follows sees whatever it sets.
        ResizeFunction()
        If m_Tracks.Count > 0 Then DrawAllTrack(gr)
        If m_Legends.Count > 0 Then DrawLegend(gr)
        If m_Captions.Count > 0 Then PrintCaption(gr)
        gr.Dispose() : gr = Nothing

        ' Dynamic layer: the static image is first copied into m_Image, so data, marks and sliders
        ' are drawn on a fresh copy each time.
        cg = Graphics.FromImage(m_Image)
        SetGraphicSmooth(cg, True)
        cg.DrawImage(mi_StaticImage, 0, 0)

        ' DrawDynamic takes the pre-cursor snapshot at its end and lays the glass effect on it
        ' there, since the effect is drawn here only after it.
        If m_Tracks.Count > 0 Then DrawDynamic(cg)
        If m_Effect > 0 Then DrawBackGlassEffect(cg)
        cg.Dispose() : cg = Nothing

        ' With a data cursor on, m_Image is rebuilt from the snapshot plus the cursor line before
        ' it is shown.
        If m_DataCursorMode > TREND_CURSOR.TREND_NONE Then MakeDataCursorImage()

        ' CreateGraphics draws straight onto the window outside a Paint event; the finished
        ' picture stays in m_Image.
        cg = Me.CreateGraphics
        cg.DrawImage(m_Image, 0, 0)
        cg.Dispose() : cg = Nothing

    End Sub

    ''' <summary>
    ''' Draws the parts that change between redraws onto m_Image. m_GridFore decides whether the
    ''' grid goes over or under the data. When it is true, ShowXYData runs first and the Y grid is
    ''' drawn after it; otherwise the data is drawn after the grid. The X grid and labels come from
    ''' DrawXMoveElements when m_GridMove is set, and from DrawXGrid and PrintXLabel when it is not.
    ''' </summary>
    Private Sub DrawDynamic(ByVal g As Graphics)

        On Error Resume Next
        Dim i As Integer

        For i = 0 To m_Tracks.Count - 1
            ' Bands are drawn here in mode 2 only when X bands exist; when there are none,
            ' DrawAllTrackClient has already drawn mode 1 into the static image.
            If m_XBands.Count > 0 Then DrawBand(g, i, 2)
        Next i

        If m_GridFore Then ShowXYData(g)
        ' Grids are drawn here, on top of bands or data, only in the cases where
        ' DrawAllTrackClient left them out of the static image.
        If m_XBands.Count > 0 Or m_GridFore Then DrawYGrid(g)

        If m_GridMove Then
            DrawXMoveElements(g)
        Else
            If m_XBands.Count > 0 Or m_GridFore Then DrawXGrid(g)
            If m_XLabelVisible Then PrintXLabel(g)
        End If

        If Not m_GridFore Then ShowXYData(g)
        If m_Marks.Count > 0 Then DrawMark(g)
        If m_XSliderVisible Then DrawXDisplaySld(g)
        If m_DigitalStyle > 0 Then PrintDigital(g)
        If m_Annotations.Count > 0 Then DrawAnnotation(g)

        ' Takes a snapshot of the finished dynamic layer so that MakeDataCursorImage can later
        ' redraw the cursor line without drawing the tracks again.
        If m_DataCursorMode > TREND_CURSOR.TREND_NONE Then
            Dim gg As Graphics
            gg = Graphics.FromImage(mi_BeforeDataCursorImage)
            gg.DrawImage(m_Image, 0, 0)
            If m_Effect > 0 Then DrawBackGlassEffect(gg)
            gg.Dispose() : gg = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Redraws only the data cursor and shows it, for cursor moves that need no full DrawGraph.
    ''' </summary>
    Private Sub ShowDataCursorImage()
        If m_Tracks.Count = 0 Then Exit Sub

        Dim cg As Graphics

        MakeDataCursorImage()
        cg = Me.CreateGraphics
        cg.DrawImage(m_Image, 0, 0)
        cg.Dispose() : cg = Nothing
    End Sub

    ''' <summary>
    ''' Restores m_Image from the snapshot before drawing the line, so the line at the previous
    ''' cursor position is wiped rather than left behind. Exits when there are no tracks or no
    ''' snapshot. DrawCursorLine receives 1 only while mi_MouseClick equals MouseState.TDATACURSOR,
    ''' and 0 otherwise.
    ''' </summary>
    Private Sub MakeDataCursorImage()
        If m_Tracks.Count = 0 Then Exit Sub
        If mi_BeforeDataCursorImage Is Nothing Then Exit Sub
        Dim cg As Graphics
        cg = Graphics.FromImage(m_Image)
        SetGraphicSmooth(cg, True)
        cg.DrawImage(mi_BeforeDataCursorImage, 0, 0)

        If mi_MouseClick = MouseState.TDATACURSOR Then
            DrawCursorLine(cg, 1)
        Else
            DrawCursorLine(cg, 0)
        End If

        cg.Dispose() : cg = Nothing
    End Sub

    ''' <summary>
    ''' Draws the static track parts in order: client backs first, then for each track the Y tic
    ''' lines, the X tic lines when the grid does not move, and a border when m_TrackBorder is 1. Y
    ''' labels and Y display sliders for all tracks are drawn last.
    ''' </summary>
    Private Sub DrawAllTrack(ByVal g As Graphics)

        Dim i As Integer
        Call DrawAllTrackClient(g)

        For i = 0 To m_Tracks.Count - 1
            ' X tic lines go into the static image only when the grid does not move, since a
            ' static picture cannot follow a moving grid.
            If Not m_GridMove Then
                DrawTrackXTicLine(g, i)
                DrawTrackYTicLine(g, i)
            Else
                DrawTrackYTicLine(g, i)
            End If
            If m_TrackBorder = 1 Then DrawTrackBorder(g, i)
        Next i

        PrintYLabel(g)
        DrawAllYDisplaySld(g)
    End Sub

    ''' <summary>
    ''' Fills each track's client area. Bands and grids go into the static image only when nothing
    ''' has to be drawn over them later, which means there are no X bands and the grid is not in
    ''' front. Otherwise DrawDynamic draws them on each pass.
    ''' </summary>
    Private Sub DrawAllTrackClient(ByVal g As Graphics)
        Dim i As Integer

        For i = 0 To m_Tracks.Count - 1
            DrawTrackClientBack(g, i)
            If m_XBands.Count = 0 Then DrawBand(g, i, 1)
        Next i

        If Not m_GridFore AndAlso m_XBands.Count = 0 Then
            If Not m_GridMove Then
                DrawXGrid(g)
                DrawYGrid(g)
            Else
                DrawYGrid(g)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the client rectangle with a gradient between the track's two back colours. When
    ''' BackPicture is set, the picture is stretched into ClientRect instead and the gradient is
    ''' skipped.
    ''' </summary>
    Private Sub DrawTrackClientBack(ByVal g As Graphics, ByVal nTrackID As Integer)

        Dim gp As GraphicsPath

        With m_Tracks(nTrackID)
            If .BackPicture Is Nothing Then
                gp = New GraphicsPath
                gp.AddRectangle(.ClientRect)

                ' The gradient bounds are the path's bounds truncated to whole pixels.
                DrawGradientPath(g, gp, System.Drawing.Rectangle.Truncate(gp.GetBounds), .BackFillStartColor,
                                 .BackFillEndColor, .BackGradientMode)

                If gp IsNot Nothing Then
                    gp.Dispose()
                    gp = Nothing
                End If
            Else
                g.DrawImage(.BackPicture, .ClientRect)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Draws a two-pixel sunken frame. The outer line uses m_BorderShadow on top and left and white
    ''' on right and bottom. The inner line, one pixel inside, is black on top and left and
    ''' m_BorderColor on right and bottom.
    ''' </summary>
    Private Sub DrawTrackBorder(ByVal g As Graphics, ByVal nTrackID As Integer)

        Dim mi_TrackRect As Rectangle, myPen As Pen
        mi_TrackRect = m_Tracks(nTrackID).Rect

        With g
            myPen = New Pen(m_BorderShadow)
            .DrawLine(myPen, mi_TrackRect.Left, mi_TrackRect.Top, mi_TrackRect.Right, mi_TrackRect.Top)
            .DrawLine(myPen, mi_TrackRect.Left, mi_TrackRect.Bottom, mi_TrackRect.Left, mi_TrackRect.Top)
            If myPen IsNot Nothing Then myPen.Dispose() : myPen = Nothing

            ' Pens.White and Pens.Black are shared system pens, so they are not disposed; only the
            ' pens created here with New are.
            .DrawLine(Pens.White, mi_TrackRect.Right, mi_TrackRect.Top, mi_TrackRect.Right, mi_TrackRect.Bottom)
            .DrawLine(Pens.White, mi_TrackRect.Right, mi_TrackRect.Bottom, mi_TrackRect.Left, mi_TrackRect.Bottom)

            .DrawLine(Pens.Black, mi_TrackRect.Left + 1, mi_TrackRect.Top + 1, mi_TrackRect.Right - 1, mi_TrackRect.Top + 1)
            .DrawLine(Pens.Black, mi_TrackRect.Left + 1, mi_TrackRect.Bottom - 1, mi_TrackRect.Left + 1, mi_TrackRect.Top + 1)

            myPen = New Pen(m_BorderColor)
            .DrawLine(myPen, mi_TrackRect.Right - 1, mi_TrackRect.Top + 1, mi_TrackRect.Right - 1, mi_TrackRect.Bottom - 1)
            .DrawLine(myPen, mi_TrackRect.Right - 1, mi_TrackRect.Bottom - 1, mi_TrackRect.Left + 1, mi_TrackRect.Bottom - 1)
            If myPen IsNot Nothing Then myPen.Dispose() : myPen = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Draws the major tic labels of each visible scale whose labels are on. It calls Y_Convert for
    ''' each scale and then reads mi_YDisplayMax and mi_YDisplayMin, so the labels use the values in
    ''' place after that call. Labels run from the display maximum down to the minimum in
    ''' MajorTicNum equal steps, so MajorTicNum must be at least 2 for the spacing to be finite.
    ''' </summary>
    Private Sub PrintYLabel(ByVal g As Graphics)
        Dim i As Integer
        Dim mi_TrackRect As Rectangle, mi_ScalRect As Rectangle, mi_LabelRect As Rectangle
        Dim mi_Value As Double, mi_Label As String, mi_StrLen As Integer, mi_FirstLen As Integer, mi_Vlen As Integer
        Dim nTop As Integer, nBottom As Integer
        Dim oScale As ScaleItem, myBrush As SolidBrush, oTrack As TrackItem

        For Each oTrack In m_Tracks
            With oTrack
                mi_TrackRect = .Rect
                If .Scales.Count > 0 Then
                    For Each oScale In .Scales
                        With oScale
                            If .Visible And .LabelVisible Then
                                Call Y_Convert(oScale, True)
                                If m_Orientation = TrendOrientation.Vertical Then
                                    ' The scale covers StartPos to StopPos as fractions of the
                                    ' track height, measured from its top. With Top 50, Height
                                    ' 200, StartPos 0.5 and StopPos 1, it spans 150 to 250. The
                                    ' swap keeps nTop the smaller value when StartPos exceeds
                                    ' StopPos.
                                    nTop = mi_TrackRect.Top + CInt(.StartPos * mi_TrackRect.Height)
                                    nBottom = mi_TrackRect.Top + CInt(.StopPos * mi_TrackRect.Height)
                                    If nTop > nBottom Then Swap(nTop, nBottom)
                                    mi_ScalRect.Y = nTop
                                    mi_ScalRect.Height = nBottom - nTop
                                Else
                                    ' In horizontal orientation the fractions are measured
                                    ' leftwards from the track's right edge and then put in order
                                    ' the same way.
                                    nTop = mi_TrackRect.Right - CInt(.StartPos * mi_TrackRect.Width)
                                    nBottom = mi_TrackRect.Right - CInt(.StopPos * mi_TrackRect.Width)
                                    If nTop > nBottom Then Swap(nTop, nBottom)
                                    mi_ScalRect.X = nTop
                                    mi_ScalRect.Width = nBottom - nTop
                                End If

                                For i = 1 To .MajorTicNum
                                    ' With a display range of 0 to 100 and five tics, i = 1 to 5
                                    ' gives 100, 75, 50, 25 and 0.
                                    mi_Value = mi_YDisplayMax - (i - 1) * (mi_YDisplayMax - mi_YDisplayMin) / (.MajorTicNum - 1)

                                    If .DataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                                        'Numeric
                                        mi_Label = Format(mi_Value, .LabelFormat)
                                    Else
                                        'logy
                                        If InStr(.LabelFormat, "E", CompareMethod.Binary) > 0 Then
                                            ' On a log scale the value is an exponent. If the
                                            ' format holds an uppercase E (binary compare, so a
                                            ' lowercase e does not count), the label is 10 raised
                                            ' to that exponent. Otherwise only the base "10" is
                                            ' kept here, and the exponent is added when drawing.
                                            mi_Label = Format(10 ^ mi_Value, .LabelFormat)
                                        Else
                                            mi_Label = "10"
                                        End If
                                    End If

                                    ' The size is measured on mi_Label, which in the plain log
                                    ' case is just "10", so the measured width leaves out the
                                    ' exponent text.
                                    mi_StrLen = g.MeasureString(mi_Label, .LabelFont).Height
                                    mi_Vlen = g.MeasureString(mi_Label, .LabelFont).Width
                                    mi_LabelRect.Width = mi_Vlen
                                    mi_LabelRect.Height = mi_StrLen

                                    If m_Orientation = TrendOrientation.Vertical Then
                                        ' mi_FirstLen holds the width of the first label and is
                                        ' the shared reference for aligning every later label of
                                        ' the scale.
                                        If i = 1 Then mi_FirstLen = mi_Vlen
                                        If Not .Invert Then
                                            ' Each label is centred on its tic: the tic's offset
                                            ' along the scale minus half the text height. Without
                                            ' Invert the first (maximum) label is at the top; with
                                            ' Invert it is at the bottom.
                                            mi_LabelRect.Y = mi_ScalRect.Top + (mi_ScalRect.Height * (i - 1)) / (.MajorTicNum - 1) - mi_StrLen / 2
                                        Else
                                            mi_LabelRect.Y = mi_ScalRect.Bottom - (mi_ScalRect.Height * (i - 1)) / (.MajorTicNum - 1) - mi_StrLen / 2
                                        End If

                                        mi_LabelRect.Width = mi_Vlen

                                        ' With STIC_CROSS the labels go left of the track, and
                                        ' otherwise right of it, 10 pixels plus TicOffset and
                                        ' LabelOffset from the edge. LB_ALIGRIGHT gives every
                                        ' label the same X, LB_ALIGLEFT ends every label at the
                                        ' same point, and LB_ALIGCENTER centres each label on the
                                        ' first label's centre.
                                        If .TicMode = Scale_Tic_Style.STIC_CROSS Then
                                            If .LabelAlignMode = LB_ALIGN.LB_ALIGRIGHT Then
                                                mi_LabelRect.X = mi_TrackRect.Left - .TicOffset - 10 - mi_FirstLen - .LabelOffset
                                            ElseIf .LabelAlignMode = LB_ALIGN.LB_ALIGLEFT Then
                                                mi_LabelRect.X = mi_TrackRect.Left - .TicOffset - 10 - .LabelOffset - mi_LabelRect.Width
                                            ElseIf .LabelAlignMode = LB_ALIGN.LB_ALIGCENTER Then
                                                mi_LabelRect.X = mi_TrackRect.Left - .TicOffset - 10 - mi_FirstLen / 2 - mi_Vlen / 2 - .LabelOffset
                                            End If
                                        Else
                                            If .LabelAlignMode = LB_ALIGN.LB_ALIGRIGHT Then
                                                mi_LabelRect.X = mi_TrackRect.Right + .TicOffset + 10 + .LabelOffset
                                            ElseIf .LabelAlignMode = LB_ALIGN.LB_ALIGLEFT Then
                                                mi_LabelRect.X = mi_TrackRect.Right + .TicOffset + 10 + .LabelOffset + mi_FirstLen - mi_LabelRect.Width
                                            ElseIf .LabelAlignMode = LB_ALIGN.LB_ALIGCENTER Then
                                                mi_LabelRect.X = mi_TrackRect.Right + .TicOffset + 10 + mi_FirstLen / 2 - mi_Vlen / 2 + .LabelOffset
                                            End If
                                        End If
                                    Else
                                        ' In horizontal orientation the labels sit below the track
                                        ' with STIC_CROSS and above it otherwise. They run
                                        ' leftwards from the scale's right edge unless Invert is
                                        ' set.
                                        If .TicMode = Scale_Tic_Style.STIC_CROSS Then
                                            mi_LabelRect.Y = mi_TrackRect.Bottom + .TicOffset + 10 + .LabelOffset
                                        Else
                                            mi_LabelRect.Y = mi_TrackRect.Top - .TicOffset - 10 - .LabelOffset - mi_LabelRect.Height
                                        End If

                                        If Not .Invert Then
                                            mi_LabelRect.X = mi_ScalRect.Right - (mi_ScalRect.Width * (i - 1)) / (.MajorTicNum - 1)

                                        Else
                                            mi_LabelRect.X = mi_ScalRect.Left + (mi_ScalRect.Width * (i - 1)) / (.MajorTicNum - 1)
                                        End If

                                        ' LB_ALIGLEFT puts the label's end on the tic and
                                        ' LB_ALIGCENTER centres the label on it; any other value
                                        ' leaves the label's start at the tic.
                                        If .LabelAlignMode = LB_ALIGN.LB_ALIGLEFT Then
                                            mi_LabelRect.X = mi_LabelRect.Left - mi_Vlen
                                        ElseIf .LabelAlignMode = LB_ALIGN.LB_ALIGCENTER Then
                                            mi_LabelRect.X = mi_LabelRect.Left - mi_Vlen / 2
                                        End If
                                    End If

                                    myBrush = New SolidBrush(.LabelColor)

                                    If .DataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                                        'Numeric
                                        g.DrawString(mi_Label, .LabelFont, myBrush, mi_LabelRect.Left, mi_LabelRect.Top)
                                    Else
                                        If InStr(.LabelFormat, "E", CompareMethod.Binary) > 0 Then
                                            'logy
                                            g.DrawString(mi_Label, .LabelFont, myBrush, mi_LabelRect.Left, mi_LabelRect.Top)
                                        Else
                                            ' Passes the base "10" and the formatted exponent to
                                            ' DrawLog10, along with the measured label rectangle.
                                            Dim v As String = Format(mi_Value, .LabelFormat)
                                            DrawLog10(g, "10", v, .LabelFont, .LabelColor, mi_LabelRect)
                                        End If
                                    End If

                                    ' A brush is created and disposed for each label, taking its
                                    ' colour from the scale.
                                    If myBrush IsNot Nothing Then myBrush.Dispose() : myBrush = Nothing
                                Next i
                            End If
                        End With
                    Next oScale
                End If
            End With
        Next oTrack

    End Sub

    ''' <summary>
    ''' Draws the X major tic labels once, beside the last track in m_Tracks, so that list must not
    ''' be empty; DrawGraph runs DrawDynamic only when it is not. The tics are m_XMajorTicNum equal
    ''' steps across the X display range, so that count must be at least 2.
    ''' </summary>
    Private Sub PrintXLabel(ByVal g As Graphics)
        Dim i As Integer
        Dim mi_TrackRect As Rectangle, mi_LabelRect As Rectangle
        Dim mi_Value As Double, mi_Label As String, mi_FirstLen As Integer
        Dim myBrush As SolidBrush

        Dim mi_StrLen As Integer, mi_Vlen As Integer

        For i = 1 To m_XMajorTicNum
            If m_DisplayMode = DisplayModeEnum.SweptDisplayModeEnum Then
                ' In swept mode the labels run from the display minimum in equal steps; a range of
                ' 0 to 20 with five tics gives 0, 5, 10, 15 and 20.
                mi_Value = mi_XDisplayMin + (i - 1) * (mi_XDisplayMax - mi_XDisplayMin) / (m_XMajorTicNum - 1)
            Else
                ' In the other mode the labels start at mi_SpanValue. A value past mi_SweepValue
                ' is replaced by one counted back from mi_SpanValue by the number of tics still
                ' left. With span 10, step 5 and sweep 22, tic 4 would be 25 and becomes 10 - 1 *
                ' 5 = 5.
                mi_Value = mi_SpanValue + (i - 1) * (mi_XDisplayMax - mi_XDisplayMin) / (m_XMajorTicNum - 1)
                If mi_SweepValue < mi_Value Then
                    mi_Value = mi_SpanValue - (m_XMajorTicNum - i) * (mi_XDisplayMax - mi_XDisplayMin) / (m_XMajorTicNum - 1)
                End If
            End If

            If m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                ' Any y, m, d, h or s in the format, in either case, makes the value a date.
                If InStr(m_XLabelFormat.ToLower, "y", CompareMethod.Binary) <> 0 Or
                   InStr(m_XLabelFormat.ToLower, "m", CompareMethod.Binary) <> 0 Or
                   InStr(m_XLabelFormat.ToLower, "d", CompareMethod.Binary) <> 0 Or
                   InStr(m_XLabelFormat.ToLower, "h", CompareMethod.Binary) <> 0 Or
                   InStr(m_XLabelFormat.ToLower, "s", CompareMethod.Binary) <> 0 Then
                    ' The default "##0.0" contains none of those letters, so it is formatted as a
                    ' number; a format such as "HH:mm:ss" goes through DoubleToDate instead.
                    mi_Label = DoubleToDate(mi_Value).ToString(m_XLabelFormat)
                Else
                    mi_Label = Format(mi_Value, m_XLabelFormat)
                End If
            Else
                'logy
                If InStr(m_XLabelFormat, "E", CompareMethod.Binary) > 0 Then
                    ' Log X values are exponents and are handled as for Y labels: an uppercase E
                    ' gives 10 raised to the value, and otherwise "10" is drawn with the exponent
                    ' added by DrawLog10.
                    mi_Label = Format(10 ^ mi_Value, m_XLabelFormat)
                Else
                    mi_Label = "10"
                End If
            End If

            mi_StrLen = g.MeasureString(mi_Label, m_XLabelFont).Height
            mi_Vlen = g.MeasureString(mi_Label, m_XLabelFont).Width
            mi_LabelRect.Width = mi_Vlen
            mi_LabelRect.Height = mi_StrLen
            ' The position comes from the last track's rectangle and that track's XTicOffset.
            mi_TrackRect = m_Tracks(m_Tracks.Count - 1).Rect

            If m_Orientation = TrendOrientation.Vertical Then
                ' In vertical orientation the labels go below the last track by 10 pixels plus
                ' XTicOffset and m_XLabelOffset. They run left to right when the direction is
                ' forward and right to left otherwise.
                mi_LabelRect.Y = mi_TrackRect.Bottom + m_Tracks(m_Tracks.Count - 1).XTicOffset + 10 + m_XLabelOffset

                If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                    mi_LabelRect.X = mi_TrackRect.Left + (mi_TrackRect.Width * (i - 1)) / (m_XMajorTicNum - 1)
                Else
                    mi_LabelRect.X = mi_TrackRect.Right - (mi_TrackRect.Width * (i - 1)) / (m_XMajorTicNum - 1)
                End If

                If m_XLabelAlign = LB_ALIGN.LB_ALIGLEFT Then
                    mi_LabelRect.X = mi_LabelRect.Left - mi_Vlen
                ElseIf m_XLabelAlign = LB_ALIGN.LB_ALIGCENTER Then
                    mi_LabelRect.X = mi_LabelRect.Left - mi_Vlen / 2
                End If
            Else
                ' In horizontal orientation the labels are stacked down the left side, centred on
                ' their tics, top to bottom when forward. Alignment uses the first label's width
                ' as for Y labels, and any align value other than RIGHT or LEFT centres the label.
                If i = 1 Then mi_FirstLen = mi_Vlen

                If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                    mi_LabelRect.Y = mi_TrackRect.Top + (mi_TrackRect.Height * (i - 1)) / (m_XMajorTicNum - 1) - mi_StrLen / 2
                Else
                    mi_LabelRect.Y = mi_TrackRect.Bottom - (mi_TrackRect.Height * (i - 1)) / (m_XMajorTicNum - 1) - mi_StrLen / 2
                End If

                If m_XLabelAlign = LB_ALIGN.LB_ALIGRIGHT Then
                    mi_LabelRect.X = mi_TrackRect.Left - m_Tracks(m_Tracks.Count - 1).XTicOffset - 10 - mi_FirstLen - m_XLabelOffset
                ElseIf m_XLabelAlign = LB_ALIGN.LB_ALIGLEFT Then
                    mi_LabelRect.X = mi_TrackRect.Left - m_Tracks(m_Tracks.Count - 1).XTicOffset - 10 - m_XLabelOffset - mi_LabelRect.Width
                Else
                    mi_LabelRect.X = mi_TrackRect.Left - m_Tracks(m_Tracks.Count - 1).XTicOffset - 10 - mi_FirstLen / 2 - mi_Vlen / 2 - m_XLabelOffset
                End If
            End If

            myBrush = New SolidBrush(m_XLabelColor)

            If m_XDataType = TREND_DATATYPE.TREND_DATA_LINEAR Then
                g.DrawString(mi_Label, m_XLabelFont, myBrush, mi_LabelRect.Left, mi_LabelRect.Top)
            Else
                If InStr(m_XLabelFormat, "E", CompareMethod.Binary) > 0 Then
                    'logy
                    g.DrawString(mi_Label, m_XLabelFont, myBrush, mi_LabelRect.Left, mi_LabelRect.Top)
                Else
                    Dim v As String = Format(mi_Value, m_XLabelFormat)
                    DrawLog10(g, "10", v, m_XLabelFont, m_XLabelColor, mi_LabelRect)
                End If
            End If

            If myBrush IsNot Nothing Then myBrush.Dispose() : myBrush = Nothing
        Next i

    End Sub

#End Region

#Region " Mouse Event Process Method "

    ''' <summary>
    ''' Pans the X display window to follow the mouse while keeping its span; m_ClickTrackID must
    ''' index an existing track. The window maximum is the full X range times the point's distance
    ''' from the track's far edge, less mi_TwoSldDeltaX, as a fraction of the track length. Example
    ''' (vertical, forward): range 0 to 20, Right 200, Width 200, X 150 and offset 10 give 20 - 20 *
    ''' 40 / 200 = 16, so a 5-wide window becomes 11 to 16.
    ''' </summary>
    Private Sub PanXYData(ByVal X As Integer, ByVal Y As Integer)
        Dim mi_DeltaX As Double, myRect As Rectangle

        mi_DeltaX = mi_XDisplayMax - mi_XDisplayMin
        myRect = m_Tracks(m_ClickTrackID).Rect

        If m_Orientation = TrendOrientation.Vertical Then
            If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                'calculate track cursor x value based upon x xlider
                mi_XDisplayMax = mi_XMax - (mi_XMax - mi_XMin) * (myRect.Right - X - mi_TwoSldDeltaX) / myRect.Width
            Else
                mi_XDisplayMax = mi_XMax - (mi_XMax - mi_XMin) * (X - mi_TwoSldDeltaX - myRect.Left) / myRect.Width
            End If
        Else
            If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                mi_XDisplayMax = mi_XMax - (mi_XMax - mi_XMin) * (myRect.Bottom - Y - mi_TwoSldDeltaX) / myRect.Height
            Else
                mi_XDisplayMax = mi_XMax - (mi_XMax - mi_XMin) * (Y - mi_TwoSldDeltaX - myRect.Top) / myRect.Height
            End If
        End If

        ' The clamps keep the whole window inside mi_XMin to mi_XMax, and the minimum is then
        ' derived from the maximum so the span never changes.
        If mi_XDisplayMax < mi_XMin + mi_DeltaX Then mi_XDisplayMax = mi_XMin + mi_DeltaX
        If mi_XDisplayMax > mi_XMax Then mi_XDisplayMax = mi_XMax

        mi_XDisplayMin = mi_XDisplayMax - mi_DeltaX
        Call cstRedrawDynamic()
    End Sub

    ''' <summary>
    ''' Returns 1 when the point lies between the centres of the left and right X sliders and within
    ''' the left slider's extent across them; otherwise returns -1. Vertical orientation checks X
    ''' along the sliders and Y across them, and horizontal orientation swaps the axes.
    ''' </summary>
    Private Function GetBetweenXSliders(ByVal X As Integer, ByVal Y As Integer) As Integer
        GetBetweenXSliders = -1

        If m_Orientation = TrendOrientation.Vertical Then
            If (X > mi_rcLeftSld.Left + mi_rcLeftSld.Width / 2) And (X < mi_rcRightSld.Left + mi_rcRightSld.Width / 2) And
               (Y > mi_rcLeftSld.Top) And (Y < mi_rcLeftSld.Top + mi_rcLeftSld.Height) Then
                GetBetweenXSliders = 1
            End If
        Else
            If (Y > mi_rcLeftSld.Top + mi_rcLeftSld.Height / 2) And (Y < mi_rcRightSld.Top + mi_rcRightSld.Height / 2) And
               (X > mi_rcLeftSld.Left) And (X < mi_rcLeftSld.Left + mi_rcLeftSld.Width) Then
                GetBetweenXSliders = 1
            End If
        End If

    End Function

    ''' <summary>
    ''' Finds the first visible Y display slider pair whose gap holds the point and returns its
    ''' scale index, or -1 if there is none. The track index goes to mi_YTwoSldTrackID, so callers
    ''' need both fields, because the same scale index can occur on several tracks. The gap test
    ''' accepts either slider on top, since And binds tighter than Or, and the cross-axis test uses
    ''' only slider 0's extent.
    ''' </summary>
    Private Function GetBetweenYSliders(ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim i As Integer, n As Integer
        Dim oScale As ScaleItem

        ' Both fields are reset first, so a miss leaves -1 in each.
        mi_YTwoSldTrackID = -1
        mi_YTwoSldScaleID = -1

        If m_Orientation = TrendOrientation.Vertical Then
            For i = 0 To m_Tracks.Count - 1
                For n = 0 To m_Tracks(i).Scales.Count - 1
                    oScale = m_Tracks(i).Scales(n)
                    ' Scales whose sliders are hidden are skipped, so they can never be picked.
                    If Not oScale.SliderVisible Then Continue For
                    If ((Y >= oScale.rcYDisplaySld(0).Top + oScale.rcYDisplaySld(0).Height / 2) And _
                        (Y <= oScale.rcYDisplaySld(1).Top + oScale.rcYDisplaySld(1).Height / 2) Or _
                        (Y <= oScale.rcYDisplaySld(0).Top + oScale.rcYDisplaySld(0).Height / 2) _
                        And (Y >= oScale.rcYDisplaySld(1).Top + oScale.rcYDisplaySld(1).Height / 2)) And _
                        ((X >= oScale.rcYDisplaySld(0).Left) And (X <= oScale.rcYDisplaySld(0).Right)) Then
                        mi_YTwoSldTrackID = i
                        mi_YTwoSldScaleID = n
                        ' GoTo leaves both loops at the first hit, so later tracks and scales are
                        ' not checked.
                        GoTo lblFound
                    End If
                Next n
            Next i
        Else
            For i = 0 To m_Tracks.Count - 1
                For n = 0 To m_Tracks(i).Scales.Count - 1
                    oScale = m_Tracks(i).Scales(n)
                    If Not oScale.SliderVisible Then Continue For
                    If ((X >= oScale.rcYDisplaySld(0).Left + oScale.rcYDisplaySld(0).Width / 2) And _
                        (X <= oScale.rcYDisplaySld(1).Left + oScale.rcYDisplaySld(1).Width / 2) Or _
                        (X <= oScale.rcYDisplaySld(0).Left + oScale.rcYDisplaySld(0).Width / 2) _
                        And (X >= oScale.rcYDisplaySld(1).Left + oScale.rcYDisplaySld(1).Width / 2)) And _
                        ((Y >= oScale.rcYDisplaySld(0).Top) And (Y <= oScale.rcYDisplaySld(0).Bottom)) Then
                        mi_YTwoSldTrackID = i
                        mi_YTwoSldScaleID = n
                        GoTo lblFound
                    End If
                Next n
            Next i
        End If
lblFound:
        Return mi_YTwoSldScaleID
    End Function

    ''' <summary>
    ''' Performs the same computation as PanXYData but measures on the last track's rectangle rather
    ''' than the clicked one, so it does not depend on m_ClickTrackID.
    ''' </summary>
    Private Sub MoveXTwoSlds(ByVal X As Integer, ByVal Y As Integer)
        Dim mi_DeltaX As Double, myRect As Rectangle

        mi_DeltaX = mi_XDisplayMax - mi_XDisplayMin
        myRect = m_Tracks(m_Tracks.Count - 1).Rect

        If m_Orientation = TrendOrientation.Vertical Then
            If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                'calculate track cursor x value based upon x xlider
                mi_XDisplayMax = mi_XMax - (mi_XMax - mi_XMin) * (myRect.Right - X - mi_TwoSldDeltaX) / myRect.Width
            Else
                mi_XDisplayMax = mi_XMax - (mi_XMax - mi_XMin) * (X - mi_TwoSldDeltaX - myRect.Left) / myRect.Width
            End If
        Else
            If m_Direction = BS_Direction.BS_DRI_FORWARD Then
                mi_XDisplayMax = mi_XMax - (mi_XMax - mi_XMin) * (myRect.Bottom - Y - mi_TwoSldDeltaX) / myRect.Height
            Else
                mi_XDisplayMax = mi_XMax - (mi_XMax - mi_XMin) * (Y - mi_TwoSldDeltaX - myRect.Top) / myRect.Height
            End If
        End If

        ' With a range of 0 to 20 and a span of 5, a result of 3 is raised to 5 and a result of 22
        ' is lowered to 20, giving windows of 0 to 5 and 15 to 20.
        If mi_XDisplayMax < mi_XMin + mi_DeltaX Then mi_XDisplayMax = mi_XMin + mi_DeltaX
        If mi_XDisplayMax > mi_XMax Then mi_XDisplayMax = mi_XMax

        mi_XDisplayMin = mi_XDisplayMax - mi_DeltaX
        Call cstRedrawDynamic()
    End Sub


#End Region

End Class
#End Region
