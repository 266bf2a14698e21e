Public Class SmokeTests
    <Fact>
    Public Sub Draws()
        Dim t = ShownTrend()
        t.Vars.Add(New VarItem)
        t.cstAllocateBuffer()
        For i = 1 To 10 : t.cstAddY(0, i * 5) : Next
        t.cstRedraw()
        t.Image.Save("/tmp/smoke.png")
        Dim g = Graphics.FromImage(t.Image)
        For Each m In {"ShowXYData", "DrawXMoveElements", "DrawXDisplaySld", "DrawXGrid"}
            Try
                Invoke(t, m, g)
            Catch ex As Exception
                IO.File.AppendAllText("/tmp/dbg.txt", m & ": " & ex.ToString() & vbLf)
            End Try
        Next
        For Each f In {"mi_XDisplayMin", "mi_XDisplayMax", "mi_XMin", "mi_XMax", "mi_rcLeftSld", "mi_rcRightSld"}
            IO.File.AppendAllText("/tmp/dbg.txt", f & "=" & GetType(Trend).GetField(f, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(t).ToString() & vbLf)
        Next
    End Sub
End Class
