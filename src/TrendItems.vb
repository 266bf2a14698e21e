' The configuration objects that Trend keeps in its collections. Users and the designer set the
' public properties; the Friend fields are Trend's own bookkeeping.

Public Class TrackItem
    Public Property Scales As New ScaleItemCollection()
    ' StartPos and StopPos are fractions of the plot area, along the height (width when vertical).
    Public Property StartPos As Double = 0
    Public Property StopPos As Double = 1
    Public Property XTicMode As Integer = TicMode.Inside
    Public Property XTicColor As Color = Color.Black
    Public Property XTicLineStyle As Integer = 0
    Public Property XTicOffset As Integer = 0
    Public Property BackFillStartColor As Color = Color.White
    Public Property BackFillEndColor As Color = Color.White
    Public Property BackGradientMode As Integer = 0
    Public Property BackPicture As Image
    <Browsable(False)> Public Property Rect As Rectangle
    <Browsable(False)> Public Property ClientRect As Rectangle
End Class

Public Class ScaleItem
    Public Property Min As Double = 0
    Public Property Max As Double = 100
    Public Property DisplayMin As Double = 0
    Public Property DisplayMax As Double = 100
    Public Property DataType As Integer = TREND_DATATYPE.TREND_DATA_LINEAR
    Public Property Invert As Boolean = False
    Public Property Visible As Boolean = True
    ' Fractions of the track, as for TrackItem.
    Public Property StartPos As Double = 0
    Public Property StopPos As Double = 1
    Public Property TicMode As Integer = Scale_Tic_Style.STIC_CROSS
    Public Property TicOffset As Integer = 0
    Public Property TicColor As Color = Color.Black
    Public Property TicLineStyle As Integer = 0
    ' The tic counts, label alignment, format, font and colour take Trend's X defaults.
    Public Property MajorTicNum As Integer = 5
    Public Property MinorTicNum As Integer = 4
    Public Property LabelVisible As Boolean = True
    Public Property LabelAlignMode As Integer = LB_ALIGN.LB_ALIGCENTER
    Public Property LabelOffset As Integer = 0
    Public Property LabelFormat As String = "##0.0"
    Public Property LabelFont As Font = New Font("Arial", 9, FontStyle.Regular)
    Public Property LabelColor As Color = Color.Blue
    Public Property SliderVisible As Boolean = True
    ' Where DrawYDisplaySld last drew the two display sliders, for hit testing.
    Friend rcYDisplaySld(1) As Rectangle
End Class

Public Class VarItem
    Public Property TrackID As Integer = 0
    Public Property ScaleID As Integer = 0
    Public Property Visible As Boolean = True
    Public Property GraphType As GraphType = GraphType.DOT
    Public Property LineColor As Color = Color.Blue
    Public Property LineWidth As Integer = 1
    Public Property AreaFill As Boolean = False
    Public Property SetPointValue As Double = 0
    Public Property PointShape As Integer = 0
    Public Property PointSize As Integer = 6
    Public Property PointBorderWidth As Integer = 1
    Public Property PointBorderColor As Color = Color.Black
    Public Property PointFillStartColor As Color = Color.LimeGreen
    Public Property PointFillEndColor As Color = Color.Red
    Public Property PointGradientMode As Integer = 0
    Public Property PointShadowWidth As Integer = 0
    ' Where PrintDigital centres the latest value, as fractions of the control size.
    Public Property DigitalX As Double = 0
    Public Property DigitalY As Double = 0
    Public Property DigitalColor As Color = Color.Black
    ' The X step of cstAddY, cstAddYArray and cstAddYCandleData, and the X they last stored.
    Public Property DeltaX As Double = 1
    <Browsable(False)> Public Property LastX As Double = 0

    Friend m_BufIndex As Integer
    Friend m_tmpBufIndex As Integer
    Friend m_IsBufferFull As Boolean
    Friend m_tmpIsBufferFull As Boolean
    Friend m_tmpLastX As Double
    ' The statistics that StatEnabled keeps, over all data and over the shown window.
    Public m_StatMin As Double
    Public m_StatMax As Double
    Public m_StatAvg As Double
    Public m_StatMinToX As Double
    Public m_StatMaxToX As Double
    Public m_StatVisibleMin As Double
    Public m_StatVisibleMax As Double
    Public m_StatVisibleAvg As Double

    ' The number of points held, the highest 1-based position the buffer accessors take.
    Friend ReadOnly Property CurrentBufIndex As Integer
        Get
            If m_IsBufferFull Then Return Trend.g_BufferSize
            Return m_BufIndex
        End Get
    End Property
End Class

' The fill, border, shadow and picture that DrawMarkPath and DrawLegendPath draw a shape with.
Public MustInherit Class FilledItem
    Public Property BorderColor As Color = Color.Black
    Public Property BorderWidth As Integer = 1
    Public Property FillStartColor As Color = Color.Blue
    Public Property FillEndColor As Color = Color.Blue
    Public Property GradientMode As Integer = 0
    Public Property ShadowWidth As Integer = 0
    Public Property Picture As Image
    Public Property PictureTransparent As Boolean = False
    Public Property PictureTransColor As Color = Color.White
End Class

Public Class MarkItem
    Inherits FilledItem
    Public Property TrackID As Integer = 0
    Public Property ScaleID As Integer = 0
    Public Property XValue As Double = 0
    Public Property YValue As Double = 0
    Public Property XAlignMode As Integer = ClockwiseAlign.center
    Public Property YAlignMode As Integer = ClockwiseAlign.center
    Public Property XOffset As Integer = 0
    Public Property YOffset As Integer = 0
    Public Property Width As Integer = 10
    Public Property Height As Integer = 10
    Public Property Shape As MarkShape = MarkShape.Rectangle
End Class

Public Class LegendItem
    Inherits FilledItem
    ' X and Y are fractions of the control size; Width and Height are pixels.
    Public Property X As Double = 0
    Public Property Y As Double = 0
    Public Property Width As Integer = 20
    Public Property Height As Integer = 10
    Public Property Text As String = ""
    Public Property TextFont As Font = New Font("Arial", 9, FontStyle.Regular)
    Public Property TextColor As Color = Color.Black
    Public Property TextAlign As Integer = 0
    Public Property TextXOffset As Integer = 0
    Public Property TextYOffset As Integer = 0
End Class

Public Class CaptionItem
    ' X and Y are fractions of the control size, as for LegendItem.
    Public Property X As Double = 0
    Public Property Y As Double = 0
    Public Property Text As String = ""
    Public Property TextFont As Font = New Font("Arial", 9, FontStyle.Regular)
    Public Property TextColor As Color = Color.Black
End Class

Public Class BandItem
    ' The band fills its track between the X values XStart and XStop.
    Public Property TrackID As Integer = 0
    Public Property XStart As Double = 0
    Public Property XStop As Double = 0
    Public Property FillStartColor As Color = Color.LightYellow
    Public Property FillEndColor As Color = Color.LightYellow
    Public Property GradientMode As Integer = 0
End Class

Public Class AnnotationItem
    Public Property TrackID As Integer = 0
    Public Property ScaleID As Integer = 0
    Public Property XValue As Double = 0
    Public Property YValue As Double = 0
    Public Property Text As String = ""
    Public Property Font As Font = New Font("Arial", 9, FontStyle.Regular)
    Public Property TextColor As Color = Color.Black
    Public Property XAlignMode As Integer = ValueAlignment.LeftTop
    Public Property YAlignMode As Integer = ValueAlignment.LeftTop
    Public Property XOffset As Integer = 0
    Public Property YOffset As Integer = 0
    Public Property BackFillStartColor As Color = Color.Transparent
    Public Property BackFillEndColor As Color = Color.Transparent
    Public Property BackGradientMode As Integer = 0
    Public Property BackShadowWidth As Integer = 0
    Public Property BorderColor As Color = Color.Black
    Public Property BorderWidth As Integer = 0
End Class

Public Class TrackItemCollection
    Inherits Collection(Of TrackItem)
End Class

Public Class ScaleItemCollection
    Inherits Collection(Of ScaleItem)
End Class

Public Class VarItemCollection
    Inherits Collection(Of VarItem)
End Class

Public Class MarkItemCollection
    Inherits Collection(Of MarkItem)
End Class

Public Class LegendItemCollection
    Inherits Collection(Of LegendItem)
End Class

Public Class CaptionItemCollection
    Inherits Collection(Of CaptionItem)
End Class

Public Class BandItemCollection
    Inherits Collection(Of BandItem)
End Class

Public Class AnnotationItemCollection
    Inherits Collection(Of AnnotationItem)
End Class
