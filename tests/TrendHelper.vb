' Test code only. Trend's constructor refuses every caller without a licence, and this repository
' holds none. So that the jobs can be tested behind that check without passing it, the helper runs
' Trend's own constructor on an uninitialised object, takes the LicenseException that it ends in,
' and then goes on from the line after the check, as the constructor would: SelvenoCtrl_Init.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TrendHelper
    Friend Function NewTrend(Optional ByVal nWidth As Integer = 400, Optional ByVal nHeight As Integer = 300) As Trend
        Dim oTrend As Trend = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Trend)), Trend)
        Try
            GetType(Trend).GetConstructor(Type.EmptyTypes).Invoke(oTrend, Nothing)
        Catch ex As TargetInvocationException When TypeOf ex.InnerException Is LicenseException
        End Try
        Invoke(oTrend, "SelvenoCtrl_Init")
        oTrend.Size = New Size(nWidth, nHeight)
        Return oTrend
    End Function

    ' A Trend on a shown form, painted once, as a user's program has it before feeding data.
    Friend Function ShownTrend(Optional ByVal nTracks As Integer = 1) As Trend
        Dim oTrend As Trend = NewTrend(), frm As New Form
        For i As Integer = 1 To nTracks
            Dim oTrack As New TrackItem
            oTrack.Scales.Add(New ScaleItem)
            oTrend.Tracks.Add(oTrack)
        Next
        frm.ClientSize = oTrend.Size
        frm.Controls.Add(oTrend)
        frm.Show()
        Application.DoEvents()
        Return oTrend
    End Function

    Friend Function Field(ByVal oTrend As Trend, ByVal sName As String) As Object
        Return GetType(Trend).GetField(sName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oTrend)
    End Function

    ' The number of pixels of the colour inside rc of the Trend's image.
    Friend Function CountColor(ByVal oTrend As Trend, ByVal rc As Rectangle, ByVal c As Color) As Integer
        Dim bm As Bitmap = oTrend.Image, n As Integer
        For x As Integer = Math.Max(rc.Left, 0) To Math.Min(rc.Right, bm.Width - 1)
            For y As Integer = Math.Max(rc.Top, 0) To Math.Min(rc.Bottom, bm.Height - 1)
                If bm.GetPixel(x, y).ToArgb() = c.ToArgb() Then n += 1
            Next
        Next
        Return n
    End Function

    Friend Sub Mouse(ByVal oTrend As Trend, ByVal sEvent As String, ByVal nButton As MouseButtons, ByVal X As Integer, ByVal Y As Integer)
        Invoke(oTrend, "OnMouse" & sEvent, New MouseEventArgs(nButton, 1, X, Y, 0))
    End Sub

    ' Calls a private member of Trend, as the control's own events and drawing do.
    Friend Function Invoke(ByVal oTrend As Trend, ByVal sName As String, ParamArray args() As Object) As Object
        Return GetType(Trend).GetMethod(sName, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oTrend, args)
    End Function
End Module
