#Region "Imports"

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports TALSALIA.Win.TrendComponent.Design

#End Region

#Region "Trend Control"

<LicenseProvider(GetType(CSTINCLicenseProvider))> _
<DefaultProperty("Value")> _
<DefaultEvent("cstDataCursorChanged")> _
<Designer(GetType(TrendDesigner))> _
<Editor(GetType(TrendComponentEditor), GetType(System.ComponentModel.ComponentEditor))> _
Partial Public Class Trend
    Inherits System.Windows.Forms.UserControl

#Region " Controls implementation"

    ''' <summary>
    ''' Holds the licence returned by the check in the constructor so that Dispose can release it.
    ''' </summary>
    Private _license As License = Nothing
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows.Forms Form Designer.
        InitializeComponent()

        ' LicenseManager.Validate throws LicenseException when no valid licence is granted, so
        ' construction stops here and SelvenoCtrl_Init never runs. Because this comes after
        ' InitializeComponent, the font and name are already set when the check fails.
        _license = LicenseManager.Validate(GetType(Trend), Me)

        ' Keep this after the licence check. Moving it above would run initialisation even when
        ' construction then fails.
        SelvenoCtrl_Init()
    End Sub

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Other managed objects are touched only when disposing is True. On the finalizer path
        ' they may already have been finalised.
        If disposing Then
            SelvenoCtrl_Terminate()

            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        ' This is outside the If disposing block, so the licence is released on both the Dispose
        ' path and the finalizer path. Clearing the field afterwards stops a second Dispose call
        ' from disposing it twice.
        If Not _license Is Nothing Then
            _license.Dispose()
            _license = Nothing
        End If

        ' The base class is disposed last, so the control is still whole while the cleanup above
        ' runs.
        MyBase.Dispose(disposing)
    End Sub

    ' Required by the Windows.Forms Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "selvenoTrend"
    End Sub

#End Region

#Region "Trend Constants"
    Const SLIDERSIZE1 As Integer = 10
    Const SLIDERSIZE2 As Integer = 8

    '## Default Property Values

    Const m_def_BackTransparent As Boolean = False
    Const m_def_AutoRedraw As Boolean = True

    'Border Constants
    Const m_def_BorderWidth As Integer = 0
    ''' <summary>
    ''' Color is a structure, so it cannot be declared Const. The colour defaults are therefore
    ''' instance fields, unlike the numeric defaults.
    ''' </summary>
    Private m_def_BorderColor As Color = Color.DarkGray
    Private m_def_BorderLight As Color = Color.LightGray
    Private m_def_BorderShadow As Color = Color.Black
    Const m_def_InLineWidth As Integer = 6
    Const m_def_InLineStyle As Integer = 2
    Const m_def_OutLineWidth As Integer = 10
    Const m_def_OutLineStyle As Integer = 1
    Const m_def_BorderGradientMode As Integer = 4
    Const m_def_BorderShape As Integer = 0
    Const m_def_BorderMode As Integer = 2

    'Background Constants

    Private m_def_BackFillStartColor As Color = Color.Gray
    Private m_def_BackFillEndColor As Color = Color.Black
    Const m_def_BackGradientMode As Integer = 0

    'X/Y Display area Constants
    Const m_def_GraphicSmooth As Integer = 2
    Const m_def_Effect As Integer = 0
    Const m_def_Orientation As Integer = 0
    Const m_def_Direction As Integer = 0

    ''' <summary>
    ''' Left plus width comes to 0.91, and top plus height comes to 0.83.
    ''' </summary>
    Const m_def_AreaLeft As Double = 0.16
    Const m_def_AreaTop As Double = 0.15
    Const m_def_AreaWidth As Double = 0.75
    Const m_def_AreaHeight As Double = 0.68

    Const m_def_BufferSize As Integer = 100

    'X scale constants
    Const m_def_XDataType As Integer = 0
    ''' <summary>
    ''' By default the display range equals the full range, 0 to 20.
    ''' </summary>
    Const m_def_XMax As Double = 20
    Const m_def_XMin As Double = 0
    Const m_def_XDisplayMax As Double = 20
    Const m_def_XDisplayMin As Double = 0
    Const m_def_XMajorTicNum As Integer = 5
    Const m_def_XMinorTicNum As Integer = 4
    Const m_def_XLabelVisible As Boolean = True
    Const m_def_XLabelAlign As Integer = 2
    Const m_def_XLabelOffset As Integer = 0
    ''' <summary>
    ''' With "##0.0", 7 shows as "7.0", 0.3 as "0.3" and 12.34 as "12.3". The 0 before the point
    ''' keeps a leading digit for values under 1.
    ''' </summary>
    Const m_def_XLabelFormat As String = "##0.0"

    'Grid Constants
    Const m_def_MajorTicLen As Integer = 7
    Const m_def_MinorTicLen As Integer = 4
    Const m_def_XGridVisible As Boolean = True
    Const m_def_GridStyle As Integer = 2
    Private m_def_GridColor As Color = Color.Black
    Const m_def_GridMove As Boolean = True
    Const m_def_GridFore As Boolean = False

    'Displaymode Constants
    Const m_def_DisplayMode As Integer = 0

    Private m_def_SweepLineColor As Color = Color.Black
    Const m_def_SweepLineWidth As Integer = 1
    Const m_def_DigitalStyle As Integer = 0
    ''' <summary>
    ''' This is the same pattern as the X label format, so 12.34 shows as "12.3".
    ''' </summary>
    Const m_def_DigitalFormat As String = "##0.0"
    Const m_def_EnableTrackSizing As Boolean = True
    Const m_def_EnablePanning As Boolean = True
    Const m_def_XSliderVisible As Boolean = True
    Const m_def_StatEnabled As Boolean = False
    Const m_def_DataCursorMode As Integer = 0
    Private m_def_DataCursorColor As Color = Color.SpringGreen
    Const m_def_DataCursorWidth As Integer = 1
    Const m_def_DataCursorStyle As Integer = 0
    Private m_def_DataCursorWindowTextColor As Color = Color.Black
    Private m_def_DataCursorWindowBackFillStartColor As Color = Color.LightYellow
    Private m_def_DataCursorWindowBackFillEndColor As Color = Color.Black
    Const m_def_DataCursorWindowBackGradientMode As Integer = 0
    Private m_def_DataCursorWindowBorderColor As Color = Color.White
    Const m_def_DataCursorWindowBorderWidth As Integer = 1
    Const m_def_DataCursorWindowShadowWidth As Integer = 2

    Const m_def_TrackSeparation As Double = 0.1
    Const m_def_TrackBorder As Integer = 1

    Const m_def_Pause As Boolean = False
#End Region

#Region "Trend Variables"

    'local variable(s) to hold property value(s)
    Dim m_BackTransparent As Boolean
    Private m_BackFillStartColor As Color
    Private m_BackFillEndColor As Color
    Dim m_BackGradientMode As Integer
    Dim m_BackPicture As Image

    'Background properties
    Dim m_AutoRedraw As Boolean

    ' Border properties
    Dim m_BorderColor As Color
    Dim m_BorderLight As Color
    Dim m_BorderShadow As Color
    Dim m_BorderWidth As Integer
    Dim m_InLineStyle As Integer
    Dim m_InLineWidth As Integer
    Dim m_OutLineStyle As Integer
    Dim m_OutLineWidth As Integer
    Dim m_BorderGradientMode As Integer
    Dim m_BorderShape As Integer
    Dim m_BorderMode As Integer

    Dim m_GraphicSmooth As Integer
    Dim m_Effect As Integer
    Dim m_Orientation As Integer


    'Direction property of the X dimension
    Dim m_Direction As Integer

    Dim m_AreaLeft As Double
    Dim m_AreaWidth As Double
    Dim m_AreaTop As Double
    Dim m_AreaHeight As Double

    Dim m_BufferSize As Integer

    Dim m_XDataType As Integer
    Dim m_XMax As Double
    Dim m_XMin As Double
    Dim m_XDisplayMax As Double
    Dim m_XDisplayMin As Double
    Dim m_XMajorTicNum As Integer
    Dim m_XMinorTicNum As Integer

    Dim m_XLabelColor As Color = Color.Blue
    Dim m_XLabelFont As Font = New Font("Arial", 9, FontStyle.Regular)
    Dim m_XLabelVisible As Boolean
    Dim m_XLabelAlign As Integer
    Dim m_XLabelOffset As Integer
    Dim m_XLabelFormat As String


    Dim m_MajorTicLen As Integer
    Dim m_MinorTicLen As Integer
    Dim m_XGridVisible As Boolean
    Dim m_GridStyle As Integer
    Dim m_GridColor As Color
    Dim m_GridMove As Boolean
    Dim m_GridFore As Boolean

    Dim m_DisplayMode As Integer

    Dim m_SweepLineColor As Color
    Dim m_SweepLineWidth As Integer

    Dim m_DigitalStyle As Integer
    Dim m_DigitalFont As Font = New Font("Arial", 9, FontStyle.Regular)
    Dim m_DigitalFormat As String

    Dim m_EnableTrackSizing As Boolean
    Dim m_EnablePanning As Boolean

    Dim m_XSliderVisible As Boolean

    Dim m_StatEnabled As Boolean

    Dim m_TrackSeparation As Double
    Dim m_TrackBorder As Integer

    Dim m_Pause As Boolean

    Dim m_DataCursorMode As Integer
    Dim m_DataCursorColor As Color
    Dim m_DataCursorWidth As Integer
    Dim m_DataCursorStyle As Integer
    Dim m_DataCursorTrackID As Integer
    Dim m_DataCursorX As Double

    ''' <summary>
    ''' Starts at -1 rather than the Integer default of 0 that the other IDs here get.
    ''' </summary>
    Dim m_ClickTrackID As Integer = -1

    Dim m_DataCursorWindowText As String
    Dim m_DataCursorWindowTextFont As Font = New Font("Arial", 9, FontStyle.Regular)
    Dim m_DataCursorWindowTextColor As Color
    Dim m_DataCursorWindowBackFillStartColor As Color
    Dim m_DataCursorWindowBackFillEndColor As Color
    Dim m_DataCursorWindowBackGradientMode As Integer
    Dim m_DataCursorWindowBorderColor As Color
    Dim m_DataCursorWindowBorderWidth As Integer
    Dim m_DataCursorWindowShadowWidth As Integer

    Dim m_Image As Bitmap
    Dim m_Tracks As TrackItemCollection = New TrackItemCollection()
    Dim m_Legends As LegendItemCollection = New LegendItemCollection()
    Dim m_Captions As CaptionItemCollection = New CaptionItemCollection()
    Dim m_Vars As VarItemCollection = New VarItemCollection()

    Dim m_XBands As BandItemCollection = New BandItemCollection()

    Dim m_Annotations As AnnotationItemCollection = New AnnotationItemCollection()
    Dim m_Marks As MarkItemCollection = New MarkItemCollection()

    'Save the ID of the var being in-line valued
    Dim m_MouseValueOfVarID As Integer

    'Miscellaneous
    'static bitmap
    Dim mi_StaticImage As Bitmap

    'DataCursor bitmap
    Dim mi_BeforeDataCursorImage As Bitmap

    'Dynamic Array to hold the data values
    Dim mi_YDataBuf(,) As Double
    Dim mi_XDataBuf(,) As Double
    Dim mi_tmpYDataBuf(,) As Double
    Dim mi_tmpXDataBuf(,) As Double
    Dim mi_CandleXDateBuf(,) As DateTime
    Dim mi_CandleOpenBuf(,) As Double
    Dim mi_CandleCloseBuf(,) As Double
    Dim mi_CandleMaxBuf(,) As Double
    Dim mi_CandleMinBuf(,) As Double
    Dim mi_tmpCandleXDateBuf(,) As DateTime
    Dim mi_tmpCandleOpenBuf(,) As Double
    Dim mi_tmpCandleCloseBuf(,) As Double
    Dim mi_tmpCandleMaxBuf(,) As Double
    Dim mi_tmpCandleMinBuf(,) As Double

    'defined point
    Dim mi_BrokenPoints() As BROKENPOINT
    Dim mi_MinBufIndex As Integer
    Dim mi_MaxBufIndex As Integer
    Dim mi_BufOffset As Integer

    'for mouse-click event
    Dim mi_MouseClick As Integer
    Dim mi_ResizeTrackID As Integer

    Dim mi_YTwoSldTrackID As Integer
    Dim mi_YTwoSldScaleID As Integer

    'Two sliders
    Dim mi_XDispSldUpPic As Icon
    Dim mi_XDispSldDownPic As Icon
    Dim mi_YDispSldLeftPic As Icon
    Dim mi_YDispSldRightPic As Icon

    Dim mi_rcLeftSld As Rectangle
    Dim mi_rcRightSld As Rectangle
    Dim mi_LeftSldDblLeft As Double
    Dim mi_LeftSldDblTop As Double
    Dim mi_RightSldDblLeft As Double
    Dim mi_RightSldDblTop As Double

    Dim mi_YDispSldTrack As Integer
    Dim mi_YDispSldScale As Integer
    Dim mi_YDispSldIndex As Integer
    Dim mi_TwoSldDeltaX As Integer
    Dim mi_TwoSldDeltaY As Integer

    'Datacursor
    Dim mi_DataCursorPosX As Integer
    Dim mi_DataCursorPosY As Integer
    'Sweep line
    Dim mi_SweepValue As Double
    Dim mi_SpanValue As Double
    Dim mi_SweepLinePos As Integer

    'variables
    Dim mi_tmpXMax As Double
    Dim mi_InitXMin As Double
    Dim mi_XMax As Double
    Dim mi_XMin As Double
    Dim mi_XDisplayMax As Double
    Dim mi_XDisplayMin As Double

    Dim mi_DataCursorX As Double

    Dim mi_YMax As Double
    Dim mi_YMin As Double
    Dim mi_YDisplayMax As Double
    Dim mi_YDisplayMin As Double

    ''' <summary>
    ''' This is the GDI raster operation that copies the source rectangle straight onto the
    ''' destination.
    ''' </summary>
    Private Const SRCCOPY As Integer = &HCC0020

    ''' <summary>
    ''' SetLastError is True so that Marshal.GetLastWin32Error can give the failure reason when
    ''' BitBlt returns False.
    ''' </summary>
    <DllImport("GDI32.DLL", EntryPoint:="BitBlt", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function BitBlt(ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
    End Function

#End Region

#Region "Trend Events"

    ''' <summary>
    ''' These take the delegate types of the cst* events in Trend.12.vb, which Trend raises and
    ''' the DefaultEvent attribute on the class names.
    ''' </summary>
    Public Event selvenoDataCursorChanged As cstDataCursorChangedEventHandler
    Public Event selvenoTrackResized As cstTrackResizedEventHandler
    Public Event selvenoPan As cstPanEventHandler

#End Region

#Region "Trend Methods"

    'Show about dialog
    Public Sub selvenoShowAbout()
        frmAbout.DefInstance.ShowDialog()
    End Sub

#End Region

End Class
#End Region
