' A form with a Trend of two tracks: two lines on the first, candlesticks on the second, fed by a timer.
Public Class MainForm
    Inherits Form

    Private WithEvents tmrFeed As New Timer With {.Interval = 250}
    Private ReadOnly trdMain As Trend
    Private nTick As Integer
    Private dLastClose As Double = 50

    Public Sub New()
        Text = "Trend example"
        ClientSize = New Size(640, 440)

        trdMain = New Trend() ' Without a licence this ends in a LicenseException.
        trdMain.Dock = DockStyle.Fill
        For i As Integer = 0 To 1
            Dim oTrack As New TrackItem With {.StartPos = i * 0.55, .StopPos = i * 0.55 + 0.45}
            oTrack.Scales.Add(New ScaleItem)
            trdMain.Tracks.Add(oTrack)
        Next
        trdMain.Vars.Add(New VarItem With {.TrackID = 0, .LineColor = Color.Blue})
        trdMain.Vars.Add(New VarItem With {.TrackID = 0, .LineColor = Color.Red})
        trdMain.Vars.Add(New VarItem With {.TrackID = 1, .GraphType = GraphType.CANDLEBAR})
        trdMain.BufferSize = 200
        trdMain.cstAllocateBuffer()

        Dim btnAbout As New Button With {.Text = "About", .Dock = DockStyle.Bottom}
        AddHandler btnAbout.Click, Sub() trdMain.selvenoShowAbout()
        Controls.Add(trdMain)
        Controls.Add(btnAbout)
        tmrFeed.Start()
    End Sub

    Private Sub tmrFeed_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrFeed.Tick
        nTick += 1
        trdMain.cstAddY(0, 50 + 40 * Math.Sin(nTick / 5))
        trdMain.cstAddY(1, 50 + 30 * Math.Cos(nTick / 7))
        Dim dOpen As Double = dLastClose
        dLastClose = Math.Max(10, Math.Min(90, dOpen + 10 * Math.Sin(nTick * 1.3)))
        trdMain.cstAddYCandleData(2, Date.Today.AddDays(nTick), dOpen, dLastClose, Math.Max(dOpen, dLastClose) + 5, Math.Min(dOpen, dLastClose) - 5)
    End Sub

    <STAThread>
    Public Shared Sub Main()
        Try
            Application.Run(New MainForm())
        Catch ex As LicenseException
            Console.Error.WriteLine(ex.Message)
            Environment.ExitCode = 1
        End Try
    End Sub
End Class
