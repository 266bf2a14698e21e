' Named values of the integer settings that Trend compares. Several enums name one set of values
' under different words; each member carries the number that Trend's literals, defaults and
' property ranges use for the same state.

' Orientation (Trend.Orientation): 0 lays the X axis along the width, the scales up the height.
Public Enum TrendOrientation
    Vertical = 0
End Enum

Public Enum XAxisDirection
    eHorizontal = 0
End Enum

Public Enum ScrollBarOrientation
    Horizontal = 0
End Enum

' Direction (Trend.Direction): 0 puts XMin at the left (top) and XMax at the right (bottom).
Public Enum BS_Direction
    BS_DRI_FORWARD = 0
End Enum

Public Enum DisplayDirection
    L2R = 0
End Enum

Public Enum XTickDirection
    eToLeft = 0
End Enum

Public Enum TREND_SCALE_ORIENT
    TREND_LEFT = 0
End Enum

' DisplayMode (Trend.DisplayMode): 0 scrolls, 1 sweeps.
Public Enum DisplayModeEnum
    SweptDisplayModeEnum = 0
End Enum

Public Enum TREND_DISPMODE
    TREND_DISPMODE_STRIP = 0
End Enum

' Mouse states held in mi_MouseClick while a button is down, and the orientation they test.
Public Enum TREND_CLICK
    TREND_HORZ = 0
    TREND_RIGHTSLIDER_LEFT = 1
    TREND_LEFTSLIDER_RIGHT = 2
End Enum

Public Enum MouseState
    TDATACURSOR = 5
End Enum

' DataCursorMode (Trend.DataCursorMode): 0 none, 1 follows the mouse, 2 sticks to the data points.
Public Enum TREND_CURSOR
    TREND_NONE = 0
    TREND_MULTILINE = 1
End Enum

' Line styles of the data cursor (0 to 4) and of the grid (0 to 5, where 5 draws no grid).
Public Enum TREND_LINESTYLE
    TREND_LINESTYLE_DOT = 0
    TREND_LINESTYLE_DASH = 1
    TREND_LINESTYLE_SOLID = 2
    TREND_LINESTYLE_DASHDOT = 3
    TREND_LINESTYLE_DASHDOTDOT = 4
    TREND_LINESTYLE_NONE = 5
End Enum

' DataType of the X axis and of a scale: 0 linear, above 0 logarithmic.
Public Enum TREND_DATATYPE
    TREND_DATA_LINEAR = 0
End Enum

Public Enum ScaleDataType
    NONLOG = 0
End Enum

' ScaleItem.TicMode: 0 draws the scale left of the track (below it when vertical).
Public Enum Scale_Tic_Style
    STIC_CROSS = 0
End Enum

Public Enum TREND_TIC
    TREND_OUT = 0
End Enum

' TrackItem.XTicMode: 0 none, 1 bottom (left), 2 top (right), 3 both.
Public Enum TicMode
    Inside = 1
    Outside = 2
    All = 3
End Enum

' Label alignments (XLabelAlign, ScaleItem.LabelAlignMode) and the X/Y alignments of marks and
' annotations: 0 starts at the point, 1 ends at it, 2 centres on it.
Public Enum ClockwiseAlign
    topleft = 0
    topright = 1
    center = 2
End Enum

Public Enum LB_ALIGN
    LB_ALIGRIGHT = 0
    LB_ALIGLEFT = 1
    LB_ALIGCENTER = 2
End Enum

Public Enum ValueAlignment
    LeftTop = 0
    RightBottom = 1
End Enum

' VarItem.GraphType.
Public Enum GraphType
    DOT = 0
    [STEP] = 1
    DOTLINE = 2
    BAR = 3
    CANDLEBAR = 4
End Enum

' VarItem.PointShape: 1 square, 2 circle, 3 diamond, 4 plus, 5 cross.
Public Enum PointType
    CIRCLE = 2
End Enum

' Gradient modes: 0 fills plainly with the start colour.
Public Enum PointGradientMode
    NONE = 0
End Enum

Public Enum TextureMode
    None = 0
End Enum

' MarkItem.Shape: DrawMark draws the shapes after PointerXYMove.
Public Enum MarkShape
    PointerXYMove = 0
    Rectangle = 1
    Ellipse = 2
    RoundRect = 3
    Diamond = 4
    UpTriangle = 5
    DownTriangle = 6
    LeftTriangle = 7
    RightTriangle = 8
    UpArrow = 9
    DownArrow = 10
    RightArrow = 11
    LeftArrow = 12
End Enum
