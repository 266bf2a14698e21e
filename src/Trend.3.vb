' Declares the public, designer-facing properties of the Trend user control: appearance, plot
' area, X axis, grid, scrolling, data cursor, statistics and the item collections. Most setters
' follow one pattern: return if the value is unchanged, return silently if it is out of range,
' store it in the matching m_ field, then repaint with Refresh only when m_AutoRedraw is True.
' With auto-redraw off, several properties can be changed and painted once. X-axis setters also
' call X_Convert(True) and SetXDisplaySld, and their getters call X_Convert(False) first. Pause
' snapshots the shared data buffers and per-variable indexes into mi_tmp arrays and copies them
' back on resume.
#Region "Imports"

Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

#End Region


Partial Public Class Trend
    Inherits System.Windows.Forms.UserControl

#Region "Properties"
    ''' <summary>
    ''' Hides the inherited Font from the property grid and from code typed as Trend. The getter
    ''' always returns Nothing and the setter discards its value. The fonts this file stores are
    ''' XLabelFont, DigitalFont and DataCursorWindowtextFont.
    ''' </summary>
    <Browsable(False)> _
    Public Shadows Property Font() As Font
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Font)
        End Set
    End Property

    ''' <summary>
    ''' Read-only and hidden from the property grid; callers get whatever m_Image references at the
    ''' time of the call.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property Image() As System.Drawing.Image
        Get
            Return m_Image
        End Get
    End Property

    <Browsable(True), DefaultValue(CStr(Nothing))> _
    Public Property BackPicture() As System.Drawing.Image
        Get
            Return m_BackPicture
        End Get
        Set(ByVal Value As System.Drawing.Image)
            ' There is no equality check here, unlike the color setters, so assigning the same
            ' image again still repaints when auto-redraw is on. The DefaultValue of a null string
            ' lets the designer treat an unset picture as the default.
            m_BackPicture = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    Public Property BackFillStartColor() As System.Drawing.Color
        Get
            Return m_BackFillStartColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            ' Returning early on an unchanged value avoids a needless repaint. Color equality
            ' compares the color's known-color and name state as well as ARGB, so replacing
            ' Color.Red with Color.FromArgb(255, 0, 0) is not equal and still goes on to store and
            ' refresh.
            If m_BackFillStartColor = Value Then Exit Property
            m_BackFillStartColor = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    Public Property BackFillEndColor() As System.Drawing.Color
        Get
            Return m_BackFillEndColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_BackFillEndColor = Value Then Exit Property
            m_BackFillEndColor = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property BackGradientMode() As Integer
        Get
            Return m_BackGradientMode
        End Get
        Set(ByVal Value As Integer)
            If m_BackGradientMode = Value Then Exit Property
            ' Accepts only 0 to 7. A value such as 8 or -1 is dropped without an error, and the
            ' old mode stays.
            If Value < 0 Or Value > 7 Then Exit Property
            m_BackGradientMode = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property Orientation() As Integer
        Get
            Return m_Orientation
        End Get
        Set(ByVal Value As Integer)
            If m_Orientation = Value Then Exit Property
            ' Only 0 and 1 are accepted.
            If Value < 0 Or Value > 1 Then Exit Property
            m_Orientation = Value
            ' LoadSliderIcon runs before the auto-redraw check, so the slider icon follows the new
            ' orientation even when no repaint happens now.
            LoadSliderIcon()
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property Direction() As Integer
        Get
            Return m_Direction
        End Get
        Set(ByVal Value As Integer)
            If m_Direction = Value Then Exit Property
            If Value < 0 Or Value > 1 Then Exit Property
            m_Direction = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0.16)> _
    Public Property AreaLeft() As Double
        Get
            Return m_AreaLeft
        End Get
        Set(ByVal Value As Double)
            If m_AreaLeft = Value Then Exit Property
            ' Each Area value is a fraction from 0 to 1; 1.5 or -0.1 leaves the old value. The
            ' four Area setters check only their own value, so AreaLeft 0.5 with AreaWidth 0.75 is
            ' accepted even though they add up to 1.25.
            If Value < 0 Or Value > 1 Then Exit Property
            m_AreaLeft = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property


    <DefaultValue(0.15)> _
    Public Property AreaTop() As Double
        Get
            Return m_AreaTop
        End Get
        Set(ByVal Value As Double)
            If m_AreaTop = Value Then Exit Property
            If Value < 0 Or Value > 1 Then Exit Property
            m_AreaTop = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0.75)> _
    Public Property AreaWidth() As Double
        Get
            Return m_AreaWidth
        End Get
        Set(ByVal Value As Double)
            If m_AreaWidth = Value Then Exit Property
            If Value < 0 Or Value > 1 Then Exit Property
            m_AreaWidth = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0.68)> _
    Public Property AreaHeight() As Double
        Get
            Return m_AreaHeight
        End Get
        Set(ByVal Value As Double)
            If m_AreaHeight = Value Then Exit Property
            If Value < 0 Or Value > 1 Then Exit Property
            m_AreaHeight = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    '==============================BufferSize====================
    <DefaultValue(100)> _
    Public Property BufferSize() As Integer
        Get
            Return m_BufferSize
        End Get
        Set(ByVal Value As Integer)
            If m_BufferSize = Value Then Exit Property
            ' Zero or a negative size is ignored. Any accepted size is written both to
            ' m_BufferSize and to g_BufferSize, so the two stay equal.
            If Value < 1 Then Exit Property
            m_BufferSize = Value
            g_BufferSize = Value
            ' ClearAllBuf is called on every accepted change, and there is no Refresh call here.
            ClearAllBuf()
        End Set
    End Property

    '==============================Track============================
    <DefaultValue(0.1)> _
    Public Property TrackSeparation() As Double
        Get
            Return m_TrackSeparation
        End Get
        Set(ByVal Value As Double)
            ' Without an equality check, re-assigning the current separation still calls
            ' SetTrackSizeBySep and repaints. Values above 0.25, such as 0.3, are ignored.
            If Value < 0 Or Value > 0.25 Then Exit Property
            m_TrackSeparation = Value
            SetTrackSizeBySep()
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(1)> _
    Public Property TrackBorder() As Integer
        Get
            Return m_TrackBorder
        End Get
        Set(ByVal Value As Integer)
            If m_TrackBorder = Value Then Exit Property
            If Value < 0 Or Value > 1 Then Exit Property
            m_TrackBorder = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    '==============================X-Axis============================

    <DefaultValue(20.0)> _
    Public Property XMax() As Double
        Get
            ' The getter is not side-effect free: X_Convert(False) runs before m_XMax is read, so
            ' each read of the X-axis properties and of DataCursorX calls it.
            X_Convert(False)
            Return m_XMax
        End Get
        Set(ByVal Value As Double)
            If (m_XMax = Value) Then Exit Property
            m_XMax = Value
            ' While paused, the new maximum is also saved in mi_tmpXMax, because resuming in Pause
            ' copies mi_tmpXMax back into m_XMax; this keeps an XMax set during a pause from being
            ' replaced on resume.
            If m_Pause Then
                mi_tmpXMax = Value
            End If
            ' The conversion runs after the field is stored, and SetXDisplaySld follows it.
            X_Convert(True)
            SetXDisplaySld()
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0.0)> _
    Public Property XMin() As Double
        Get
            X_Convert(False)
            Return m_XMin
        End Get
        Set(ByVal Value As Double)
            If (m_XMin = Value) Then Exit Property
            m_XMin = Value
            ' XMin is the only X setter that also records its value in mi_InitXMin.
            mi_InitXMin = m_XMin
            X_Convert(True)
            SetXDisplaySld()
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(20.0)> _
    Public Property XDisplayMax() As Double
        Get
            X_Convert(False)
            Return m_XDisplayMax
        End Get
        Set(ByVal Value As Double)
            If (m_XDisplayMax = Value) Then Exit Property
            m_XDisplayMax = Value
            X_Convert(True)
            SetXDisplaySld()
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0.0)> _
    Public Property XDisplayMin() As Double
        Get
            X_Convert(False)
            Return m_XDisplayMin
        End Get
        Set(ByVal Value As Double)
            If (m_XDisplayMin = Value) Then Exit Property
            m_XDisplayMin = Value
            X_Convert(True)
            SetXDisplaySld()
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property XDataType() As Integer
        Get
            Return m_XDataType
        End Get
        Set(ByVal Value As Integer)
            If m_XDataType = Value Then Exit Property
            ' Only 0 and 1 are accepted.
            If Value < 0 Or Value > 1 Then Exit Property
            m_XDataType = Value
            ' Any type above TREND_DATA_LINEAR forces GridMove off. Switching back to a linear
            ' type does not turn it on again.
            If m_XDataType > TREND_DATATYPE.TREND_DATA_LINEAR Then m_GridMove = False
            X_Convert(True)
            SetXDisplaySld()
            If m_AutoRedraw Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(5)> _
    Public Property XMajorTicNum() As Integer
        Get
            Return m_XMajorTicNum
        End Get
        Set(ByVal Value As Integer)
            If m_XMajorTicNum = Value Then Exit Property
            ' At least 2 major ticks are required, so 1 is ignored. The upper limit is
            ' m_def_BufferSize, not the current BufferSize, so changing BufferSize does not move
            ' this limit.
            If Value <= 1 Or Value > m_def_BufferSize Then Exit Property
            m_XMajorTicNum = Value
            If m_AutoRedraw = True Then Refresh()
        End Set
    End Property

    <DefaultValue(4)> _
    Public Property XMinorTicNum() As Integer
        Get
            Return m_XMinorTicNum
        End Get
        Set(ByVal Value As Integer)
            If m_XMinorTicNum = Value Then Exit Property
            ' Zero minor ticks is allowed here, unlike the major tick count.
            If Value < 0 Or Value > m_def_BufferSize Then Exit Property
            m_XMinorTicNum = Value
            If m_AutoRedraw = True Then Refresh()
        End Set
    End Property

    Public Property XLabelColor() As System.Drawing.Color
        Get
            Return m_XLabelColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_XLabelColor = Value Then Exit Property
            m_XLabelColor = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    Public Property XLabelFont() As Font
        Get
            Return Me.m_XLabelFont
        End Get
        Set(ByVal Value As Font)
            ' Font setters store the reference with no equality check, so assigning any font, even
            ' the same one, repaints when auto-redraw is on.
            m_XLabelFont = Value
            If m_AutoRedraw = True Then

                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(True)> _
    Public Property XLabelVisible() As Boolean
        Get
            Return m_XLabelVisible
        End Get
        Set(ByVal Value As Boolean)
            If (m_XLabelVisible = Value) Then Exit Property
            m_XLabelVisible = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(2)> _
    Public Property XLabelAlign() As Integer
        Get
            Return m_XLabelAlign
        End Get
        Set(ByVal Value As Integer)
            If (m_XLabelAlign = Value) Then Exit Property
            ' Accepts 0, 1 or 2 only.
            If Value < 0 Or Value > 2 Then Exit Property
            m_XLabelAlign = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property XLabelOffset() As Integer
        Get
            Return m_XLabelOffset
        End Get
        Set(ByVal Value As Integer)
            If (m_XLabelOffset) = Value Then Exit Property
            ' The check is on the magnitude, so -65535 and 65535 are accepted while -70000 is
            ' ignored.
            If Math.Abs(Value) > 65535 Then Exit Property
            m_XLabelOffset = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue("##0.0")> _
    Public Property XLabelFormat() As String
        Get
            Return m_XLabelFormat
        End Get
        Set(ByVal Value As String)
            If m_XLabelFormat = Value Then Exit Property
            ' The format string is stored as given; this setter does not check that it is a valid
            ' numeric format.
            m_XLabelFormat = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(7)> _
    Public Property MajorTicLen() As Integer
        Get
            Return m_MajorTicLen
        End Get
        Set(ByVal Value As Integer)
            If m_MajorTicLen = Value Then Exit Property
            ' The bound is on the absolute value, so negative tick lengths are accepted as long as
            ' their magnitude is within m_def_BufferSize.
            If Math.Abs(Value) > m_def_BufferSize Then Exit Property
            m_MajorTicLen = Value
            If m_AutoRedraw = True Then Refresh()
        End Set
    End Property

    <DefaultValue(4)> _
    Public Property MinorTicLen() As Integer
        Get
            Return m_MinorTicLen
        End Get
        Set(ByVal Value As Integer)
            If m_MinorTicLen = Value Then Exit Property
            If Math.Abs(Value) > m_def_BufferSize Then Exit Property
            m_MinorTicLen = Value
            If m_AutoRedraw = True Then Refresh()
        End Set
    End Property

    <DefaultValue(True)> _
    Public Property XGridVisible() As Boolean
        Get
            Return m_XGridVisible
        End Get
        Set(ByVal Value As Boolean)
            If m_XGridVisible = Value Then Exit Property
            m_XGridVisible = Value
            If m_AutoRedraw = True Then Refresh()
        End Set
    End Property

    <DefaultValue(2)> _
    Public Property GridStyle() As Integer
        Get
            Return m_GridStyle
        End Get
        Set(ByVal Value As Integer)
            If m_GridStyle = Value Then Exit Property
            ' Accepts 0 to 5.
            If Value < 0 Or Value > 5 Then Exit Property
            m_GridStyle = Value
            If m_AutoRedraw = True Then Refresh()
        End Set
    End Property

    Public Property GridColor() As System.Drawing.Color
        Get
            Return m_GridColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_GridColor = Value Then Exit Property
            m_GridColor = Value
            If m_AutoRedraw = True Then Refresh()
        End Set
    End Property

    <DefaultValue(True)> _
    Public Property GridMove() As Boolean
        Get
            Return m_GridMove
        End Get
        Set(ByVal Value As Boolean)
            If m_GridMove = Value Then Exit Property
            m_GridMove = Value
            ' The equality check comes before this override, so setting True while DisplayMode is
            ' 1 stores True, immediately resets it to False and still repaints. GridMove can only
            ' stay True in DisplayMode 0 with a data type up to TREND_DATA_LINEAR.
            If m_DisplayMode = 1 Or m_XDataType > TREND_DATATYPE.TREND_DATA_LINEAR Then m_GridMove = False
            If m_AutoRedraw = True Then Refresh()
        End Set
    End Property
    <DefaultValue(False)> _
    Public Property GridFore() As Boolean
        Get
            Return m_GridFore
        End Get
        Set(ByVal Value As Boolean)
            If m_GridFore = Value Then Exit Property
            m_GridFore = Value
            If m_AutoRedraw = True Then Refresh()
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property DigitalStyle() As Integer
        Get
            Return m_DigitalStyle
        End Get
        Set(ByVal Value As Integer)
            If m_DigitalStyle = Value Then Exit Property
            If Value < 0 Or Value > 1 Then Exit Property
            m_DigitalStyle = Value
            If m_AutoRedraw = True Then Refresh()
        End Set
    End Property

    Public Property DigitalFont() As Font
        Get
            Return Me.m_DigitalFont
        End Get
        Set(ByVal Value As Font)
            Me.m_DigitalFont = Value
            If m_AutoRedraw = True Then

                Refresh()
            End If
        End Set
    End Property

    '==============================Scrolling==========================================
    <DefaultValue(0)> _
    Public Property DisplayMode() As Integer
        Get
            Return m_DisplayMode
        End Get
        Set(ByVal Value As Integer)
            If m_DisplayMode = Value Then Exit Property
            ' Only 0 and 1 are accepted.
            If Value < 0 Or Value > 1 Then Exit Property
            m_DisplayMode = Value
            ' Mode 1 clears GridMove. Returning to mode 0 leaves GridMove False until it is set
            ' again.
            If m_DisplayMode = 1 Then m_GridMove = False
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    Public Property SweepLineColor() As System.Drawing.Color
        Get
            Return m_SweepLineColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_SweepLineColor = Value Then Exit Property
            m_SweepLineColor = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(1)> _
    Public Property SweepLineWidth() As Integer
        Get
            Return m_SweepLineWidth
        End Get
        Set(ByVal Value As Integer)
            If m_SweepLineWidth = Value Then Exit Property
            ' Accepts widths from 1 to 10.
            If Value < 1 Or Value > 10 Then Exit Property
            m_SweepLineWidth = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    '=======================EnableTrackSizing============================================

    <DefaultValue(True)> _
    Public Property EnableTrackSizing() As Boolean
        Get
            Return (m_EnableTrackSizing)
        End Get
        Set(ByVal Value As Boolean)
            If (m_EnableTrackSizing = Value) Then Exit Property
            ' This flag and EnablePanning are only stored; neither setter repaints.
            m_EnableTrackSizing = Value
        End Set
    End Property
    '=======================EnablePanning=======================================
    <DefaultValue(True)> _
    Public Property EnablePanning() As Boolean
        Get
            Return (m_EnablePanning)
        End Get
        Set(ByVal Value As Boolean)
            If (m_EnablePanning = Value) Then Exit Property
            m_EnablePanning = Value
        End Set
    End Property

    <DefaultValue(True)> _
    Public Property XSliderVisible() As Boolean
        Get
            Return (m_XSliderVisible)
        End Get
        Set(ByVal Value As Boolean)
            If (m_XSliderVisible = Value) Then Exit Property
            m_XSliderVisible = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property
    '==============================DataCursor============================
    <DefaultValue(False), Browsable(False)> _
    Public Property Pause() As Boolean
        Get
            Return (m_Pause)
        End Get
        Set(ByVal Value As Boolean)
            ' Any runtime error in the rest of this setter jumps to L0 and is not raised. m_Pause
            ' and g_Pause are assigned before the buffer work, so they keep the new value even if
            ' the copy stops partway.
            On Error GoTo L0
            If m_Pause = Value Then Exit Property
            m_Pause = Value
            g_Pause = Value

            ' Before any data buffer exists, only the two flags change and no snapshot is taken.
            If mi_YDataBuf Is Nothing Then Exit Property

            If m_Pause Then
                ' Each snapshot array is sized BufferSize by variable count. With BufferSize 100
                ' and 3 variables, each is 100 x 3, which is 300 elements.
                ReDim mi_tmpYDataBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_tmpXDataBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_tmpCandleXDateBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_tmpCandleOpenBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_tmpCandleCloseBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_tmpCandleMaxBuf(m_BufferSize - 1, m_Vars.Count - 1)
                ReDim mi_tmpCandleMinBuf(m_BufferSize - 1, m_Vars.Count - 1)

                ' Array.Copy walks a two-dimensional array as one run of elements, so copying
                ' Length elements copies the whole buffer when source and target have the same
                ' shape.
                Array.Copy(mi_YDataBuf, mi_tmpYDataBuf, mi_YDataBuf.Length)
                Array.Copy(mi_XDataBuf, mi_tmpXDataBuf, mi_XDataBuf.Length)

                Array.Copy(mi_CandleXDateBuf, mi_tmpCandleXDateBuf, mi_CandleXDateBuf.Length)
                Array.Copy(mi_CandleOpenBuf, mi_tmpCandleOpenBuf, mi_CandleOpenBuf.Length)
                Array.Copy(mi_CandleCloseBuf, mi_tmpCandleCloseBuf, mi_CandleCloseBuf.Length)
                Array.Copy(mi_CandleMaxBuf, mi_tmpCandleMaxBuf, mi_CandleMaxBuf.Length)
                Array.Copy(mi_CandleMinBuf, mi_tmpCandleMinBuf, mi_CandleMinBuf.Length)

                ' The buffer-full flag, the write index and LastX of each variable are saved with
                ' the data. While paused, the live buffers and indexes can go on changing, and the
                ' saved copies are what the control shows.
                Dim vitem As VarItem
                For Each vitem In m_Vars
                    vitem.m_tmpIsBufferFull = vitem.m_IsBufferFull
                    vitem.m_tmpBufIndex = vitem.m_BufIndex
                    vitem.m_tmpLastX = vitem.LastX
                Next vitem

                ' The current XMax is kept so it can be restored on resume; the XMax setter
                ' updates this copy while paused.
                mi_tmpXMax = m_XMax

            Else
                ' Resuming copies the snapshot back over the live buffers. Data that reached the
                ' live buffers during the pause is replaced by the snapshot.
                Array.Copy(mi_tmpYDataBuf, mi_YDataBuf, mi_tmpYDataBuf.Length)
                Array.Copy(mi_tmpXDataBuf, mi_XDataBuf, mi_tmpXDataBuf.Length)

                Array.Copy(mi_tmpCandleXDateBuf, mi_CandleXDateBuf, mi_tmpCandleXDateBuf.Length)
                Array.Copy(mi_tmpCandleOpenBuf, mi_CandleOpenBuf, mi_tmpCandleOpenBuf.Length)
                Array.Copy(mi_tmpCandleCloseBuf, mi_CandleCloseBuf, mi_tmpCandleCloseBuf.Length)
                Array.Copy(mi_tmpCandleMaxBuf, mi_CandleMaxBuf, mi_tmpCandleMaxBuf.Length)
                Array.Copy(mi_tmpCandleMinBuf, mi_CandleMinBuf, mi_tmpCandleMinBuf.Length)

                Dim vitem As VarItem
                For Each vitem In m_Vars
                    ' Only the buffer-full flag and the write index are copied back; the saved
                    ' LastX is not read in this branch.
                    vitem.m_IsBufferFull = vitem.m_tmpIsBufferFull
                    vitem.m_BufIndex = vitem.m_tmpBufIndex
                Next vitem

                m_XMax = mi_tmpXMax

                ' The axis conversion and the display update run after m_XMax is restored, so they
                ' use the restored maximum.
                X_Convert(True)
                SetUpdateXDisplay()
                ' Only the X and Y snapshot arrays are released here; the candle snapshot arrays
                ' stay allocated until the next pause reallocates them.
                mi_tmpYDataBuf = Nothing
                mi_tmpXDataBuf = Nothing
            End If
L0:
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property DataCursorMode() As Integer
        Get
            Return m_DataCursorMode
        End Get
        Set(ByVal Value As Integer)
            If m_DataCursorMode = Value Then Exit Property
            If Value < 0 Or Value > 2 Then Exit Property
            ' Accepts modes 0 to 2.
            m_DataCursorMode = Value
            ' The buffer bitmap is created when there is none, at the control's size at that
            ' moment; a resize with the cursor off drops it.
            If m_DataCursorMode > TREND_CURSOR.TREND_NONE AndAlso mi_BeforeDataCursorImage Is Nothing Then
                mi_BeforeDataCursorImage = New System.Drawing.Bitmap(Me.Width, Me.Height)
            End If
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    Public Property DataCursorColor() As System.Drawing.Color
        Get
            Return m_DataCursorColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_DataCursorColor = Value Then Exit Property
            m_DataCursorColor = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(1)> _
    Public Property DataCursorWidth() As Integer
        Get
            Return m_DataCursorWidth
        End Get
        Set(ByVal Value As Integer)
            If m_DataCursorWidth = Value Then Exit Property
            ' Accepts cursor widths from 1 to 4.
            If Value < 1 Or Value > 4 Then Exit Property
            m_DataCursorWidth = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property DataCursorStyle() As Integer
        Get
            Return m_DataCursorStyle
        End Get
        Set(ByVal Value As Integer)
            If m_DataCursorStyle = Value Then Exit Property
            ' Accepts styles 0 to 4.
            If Value < 0 Or Value > 4 Then Exit Property
            m_DataCursorStyle = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0), Browsable(False)> _
    Public ReadOnly Property DataCursorTrackID() As Integer
        Get
            ' Read-only and hidden from the property grid; this file only reads
            ' m_DataCursorTrackID.
            Return (m_DataCursorTrackID)

        End Get

    End Property

    ''' <summary>
    ''' Read-only; the declared default of -1 differs from the 0 default used by DataCursorTrackID.
    ''' </summary>
    <DefaultValue(-1), Browsable(False)> _
    Public ReadOnly Property ClickTrackID() As Integer
        Get
            Return (m_ClickTrackID)
        End Get
    End Property

    <DefaultValue("Please Set the DataCursorWindowText Property")> _
    Public Property DataCursorWindowtext() As String
        Get
            Return m_DataCursorWindowText
        End Get
        Set(ByVal Value As String)
            If m_DataCursorWindowText = Value Then Exit Property
            ' The text is stored as given, with no length or content check.
            m_DataCursorWindowText = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    Public Property DataCursorWindowtextFont() As Font
        Get
            Return Me.m_DataCursorWindowTextFont
        End Get
        Set(ByVal Value As Font)
            m_DataCursorWindowTextFont = Value
            If m_AutoRedraw = True Then

                Refresh()
            End If
        End Set
    End Property

    Public Property DataCursorWindowTextColor() As System.Drawing.Color
        Get
            Return m_DataCursorWindowTextColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_DataCursorWindowTextColor = Value Then Exit Property
            m_DataCursorWindowTextColor = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    Public Property DataCursorWindowBackFillStartColor() As System.Drawing.Color
        Get
            Return m_DataCursorWindowBackFillStartColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_DataCursorWindowBackFillStartColor = Value Then Exit Property
            m_DataCursorWindowBackFillStartColor = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    Public Property DataCursorWindowBackFillEndColor() As System.Drawing.Color
        Get
            Return m_DataCursorWindowBackFillEndColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_DataCursorWindowBackFillEndColor = Value Then Exit Property
            m_DataCursorWindowBackFillEndColor = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property DataCursorWindowBackGradientMode() As Integer
        Get
            Return m_DataCursorWindowBackGradientMode
        End Get
        Set(ByVal Value As Integer)
            If m_DataCursorWindowBackGradientMode = Value Then Exit Property
            ' Accepts 0 to 7, the same range as BackGradientMode.
            If Value < 0 Or Value > 7 Then Exit Property
            m_DataCursorWindowBackGradientMode = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    Public Property DataCursorWindowBorderColor() As System.Drawing.Color
        Get
            Return m_DataCursorWindowBorderColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_DataCursorWindowBorderColor = Value Then Exit Property
            m_DataCursorWindowBorderColor = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(1)> _
    Public Property DataCursorWindowBorderWidth() As Integer
        Get
            Return m_DataCursorWindowBorderWidth
        End Get
        Set(ByVal Value As Integer)
            If m_DataCursorWindowBorderWidth = Value Then Exit Property
            ' Border and shadow widths both accept 0 to 10, so 0 is allowed.
            If Value < 0 Or Value > 10 Then Exit Property
            m_DataCursorWindowBorderWidth = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue(2)> _
    Public Property DataCursorWindowShadowWidth() As Integer
        Get
            Return m_DataCursorWindowShadowWidth
        End Get
        Set(ByVal Value As Integer)
            If m_DataCursorWindowShadowWidth = Value Then Exit Property
            If Value < 0 Or Value > 10 Then Exit Property
            m_DataCursorWindowShadowWidth = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DefaultValue("##0.0")> _
    Public Property DigitalFormat() As String
        Get
            Return m_DigitalFormat
        End Get
        Set(ByVal Value As String)
            If m_DigitalFormat = Value Then Exit Property
            ' This format string is stored without validation, like XLabelFormat.
            m_DigitalFormat = Value
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property


    <DefaultValue(0.0)> _
    Public Property DataCursorX() As Double
        Get
            X_Convert(False)
            Return (m_DataCursorX)
        End Get
        Set(ByVal Value As Double)
            If (m_DataCursorX = Value) Then Exit Property
            m_DataCursorX = Value
            ' X_Convert(True) runs after the cursor position is stored. Unlike the axis setters,
            ' SetXDisplaySld is not called here.
            X_Convert(True)
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    '========================================================

    <DefaultValue(False)> _
    Public Property StatEnabled() As Boolean
        Get
            Return m_StatEnabled
        End Get
        Set(ByVal Value As Boolean)
            ' There is no equality check, so assigning True again recomputes the statistics.
            ' Setting False only stores the flag.
            m_StatEnabled = Value
            If mi_YDataBuf Is Nothing Then Exit Property
            ' GetFullStatistic is called once per variable index, from 0 to the variable count
            ' minus 1. With no variables, or before the buffers exist, no statistics are computed.
            If m_StatEnabled AndAlso m_Vars.Count > 0 Then
                Dim i As Integer
                For i = 0 To m_Vars.Count - 1
                    GetFullStatistic(i)
                Next i
            End If
        End Set
    End Property

    '========================================================
    '==============================Vars====================================
    '==============================Tracks==================================
    '==============================Captions================================
    '==============================Legends=================================
    '==============================XBands=================================
    '==============================Annotations=============================
    '==============================Marks=================================
    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Editor(GetType(CollectionEditor), GetType(UITypeEditor))> _
    Public Property Vars() As VarItemCollection
        Get
            ' Assigning to the property name sets the return value. The getter then repaints when
            ' auto-redraw is on, so each read of this collection, by code or by the designer,
            ' triggers a Refresh. The other collection getters below work the same way.
            Vars = m_Vars
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Get
        Set(ByVal Value As VarItemCollection)

            ' The setter replaces the collection reference rather than copying items into the
            ' existing collection, and the repaint happens after the swap.
            m_Vars = Value

            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Editor(GetType(CollectionEditor), GetType(UITypeEditor))> _
    Public Property Tracks() As TrackItemCollection
        Get
            Tracks = m_Tracks
            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Get
        Set(ByVal Value As TrackItemCollection)

            m_Tracks = Value

            If m_AutoRedraw = True Then
                Refresh()
            End If
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Editor(GetType(CollectionEditor), GetType(UITypeEditor)), Browsable(True)> _
    Public Property Captions() As CaptionItemCollection
        Get
            Captions = m_Captions
            If m_AutoRedraw Then
                Refresh()
            End If
        End Get
        Set(ByVal Value As CaptionItemCollection)

            m_Captions = Value

            If m_AutoRedraw Then
                Refresh()
            End If
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Editor(GetType(CollectionEditor), GetType(UITypeEditor)), Browsable(True)> _
    Public Property Legends() As LegendItemCollection
        Get
            Legends = m_Legends
            If m_AutoRedraw Then
                Refresh()
            End If
        End Get
        Set(ByVal Value As LegendItemCollection)

            m_Legends = Value

            If m_AutoRedraw Then
                Refresh()
            End If
        End Set
    End Property

    <Editor(GetType(CollectionEditor), GetType(UITypeEditor)), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Browsable(True)> _
    Public Property XBands() As BandItemCollection
        Get
            XBands = m_XBands
            If m_AutoRedraw Then
                Refresh()
            End If
        End Get
        Set(ByVal Value As BandItemCollection)

            m_XBands = Value

            If m_AutoRedraw Then
                Refresh()
            End If
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Editor(GetType(CollectionEditor), GetType(UITypeEditor)), Browsable(True)> _
    Public Property Annotations() As AnnotationItemCollection
        Get
            Annotations = m_Annotations
            If m_AutoRedraw Then
                Refresh()
            End If
        End Get
        Set(ByVal Value As AnnotationItemCollection)

            m_Annotations = Value

            If m_AutoRedraw Then
                Refresh()
            End If
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Editor(GetType(CollectionEditor), GetType(UITypeEditor))> _
    Public Property Marks() As MarkItemCollection
        Get
            Marks = m_Marks
            If m_AutoRedraw Then
                Refresh()
            End If
        End Get
        Set(ByVal Value As MarkItemCollection)

            m_Marks = Value

            If m_AutoRedraw Then
                Refresh()
            End If
        End Set
    End Property

#End Region
End Class
