''' <summary>
''' Tests a flip clock form, Start, both as a running program and by driving its private state.
''' Reach.Field fetches a non-public instance field of Start by name, and a wrong name gives
''' Nothing. JobTests launches the built program and clicks it, then shows a form and compares
''' screen pixels with its tile images. FlipRulesTests sets fields and calls tmrOra_Tick directly,
''' so each rule is checked on one tick without a timer.
''' </summary>
Friend Module Reach
    Function Field(name As String) As FieldInfo
        Return GetType(Start).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
    End Function
End Module

Public Class JobTests

    <Fact>
    Public Sub StartsAtTheBottomRightAndEndsOnAClick()
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' Inside the clock only when it stands at the bottom right, 30 px up: not when centred, nor
        ' when it sits on the bottom edge.
        Dim click = $"mousemove {area.Right - 20} {area.Bottom - 30 - 110} click 1"
        ' UseShellExecute False starts mono directly, and the assembly path is quoted so a path
        ' with spaces stays one argument.
        Using clock = Process.Start(New ProcessStartInfo("mono", $"""{GetType(Start).Assembly.Location}""") With {.UseShellExecute = False})
            Try
                Dim limit = Now.AddSeconds(30)
                ' Clicks about every half second so the program has time to appear, and gives up
                ' after 30 seconds.
                Do Until clock.WaitForExit(500) OrElse Now > limit
                    Process.Start("xdotool", click).WaitForExit()
                Loop
                Assert.True(clock.HasExited, "the clock did not end on a click at the bottom right")
                Assert.Equal(0, clock.ExitCode)
            Finally
                ' Kills a clock left running so a failed run leaves no window behind.
                If Not clock.HasExited Then clock.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FlipsItsTilesToTheCurrentTime()
        Using clock As New Start
            clock.Show()
            ' Far enough from the next minute that no flip starts before the screen is read.
            Dim limit = Now.AddSeconds(60)
            ' Fields come back as Object and are compared late bound. The loop waits until both
            ' tiles show the current time and neither flip flag is set.
            Do Until Now > limit OrElse (Now.Second < 58 AndAlso Field("OraH").GetValue(clock) = Now.Hour AndAlso Field("OraM").GetValue(clock) = Now.Minute AndAlso
                    Not Field("OraChange").GetValue(clock) AndAlso Not Field("MinChange").GetValue(clock))
                Application.DoEvents()
            Loop
            Assert.True(Now <= limit, "the clock did not reach the current time")
            ' About 400 ms of message pumping lets the last paint reach the screen before it is
            ' copied.
            For i = 1 To 20
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Next

            Dim colour = Function(name As String) New Bitmap(IO.Path.Combine(My.Application.Info.DirectoryPath, name)).GetPixel(0, 0).ToArgb()
            ' Reads a 100 by 50 block column by column, and both sides use the same order, so the
            ' lists compare pixel for pixel.
            Dim pixels = Function(image As Bitmap, left As Integer, top As Integer) (From x In Enumerable.Range(left, 100) From y In Enumerable.Range(top, 50) Select image.GetPixel(x, y).ToArgb()).ToList()
            Using shot As New Bitmap(clock.ClientSize.Width, clock.ClientSize.Height)
                Using g = Graphics.FromImage(shot)
                    ' Copies the client area from the screen, so the form must be visible and
                    ' uncovered.
                    g.CopyFromScreen(clock.PointToScreen(Point.Empty), Point.Empty, shot.Size)
                End Using
                ' The top halves of the hour and minute tiles, as they stand on the screen.
                For Each tile In {(Edge:=10, Shown:=Now.Hour), (Edge:=120, Shown:=Now.Minute)}
                    ' The NumbersUp image for the shown value is what the tile's top half should
                    ' show at client position (Edge, 10).
                    Dim up = pixels(Field("NumbersUp").GetValue(clock)(tile.Shown), 0, 0)
                    Assert.Equal(up, pixels(shot, tile.Edge, 10))
                    Assert.Equal(colour("Back.png"), up(0))
                    Assert.Contains(colour("Text.png"), up)
                Next
            End Using
        End Using
    End Sub
End Class

Public Class FlipRulesTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each Fact starts from a fresh form.
    ''' </summary>
    Private ReadOnly Clock As New Start

    ''' <summary>
    ''' Arguments come as name and value pairs, so ("OraH", 23) sets OraH to 23 before the tick.
    ''' </summary>
    Private Sub Tick(ParamArray fields() As Object)
        For i = 0 To fields.Length - 1 Step 2
            Field(fields(i)).SetValue(Clock, fields(i + 1))
        Next
        GetType(Start).GetMethod("tmrOra_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Clock, {Nothing, EventArgs.Empty})
    End Sub

    ' Sets a flip under way from the given tile, its counter at 50, ticks once and gives the step taken.
    Private Function Flip(tile As String, from As Integer, counter As String, change As String) As Integer
        Tick(tile, from, counter, 50, change, True)
        ' The counter drops by the step taken, so a counter left at 40 means a step of 10.
        Return 50 - Field(counter).GetValue(Clock)
    End Function

    ' The step each tick takes at a distance to the current time: more than 10, 4 and 1, else.
    Private Shared Function StepFor(distance As Integer) As Integer
        Return If(distance > 10, 50, If(distance > 4, 25, If(distance > 1, 10, 5)))
    End Function

    <Fact>
    Public Sub WrapsTo00AtTheEndOfAFlip()
        ' Counters at -50 mark flips at their end, so 23 and 59 should wrap to 0, with counters
        ' reset to 50 and the flags cleared.
        Tick("OraH", 23, "HOra", -50, "OraChange", True, "OraM", 59, "HMin", -50, "MinChange", True)
        For Each part In {("OraH", "HOra", "OraChange"), ("OraM", "HMin", "MinChange")}
            Assert.Equal(0, Field(part.Item1).GetValue(Clock))
            Assert.Equal(50, Field(part.Item2).GetValue(Clock))
            Assert.False(Field(part.Item3).GetValue(Clock))
        Next
    End Sub

    <Fact>
    Public Sub StepsByDistanceWith0CountedAs24Or60()
        Dim seen As New List(Of (Expected As Integer, Taken As Integer)), started As Date
        ' Targets come from started, so a minute turning mid-run would give wrong expectations,
        ' and the run repeats.
        Do ' again when the minute turns meanwhile
            started = Now
            seen.Clear()
            For Each part In {(Tile:="OraH", Counter:="HOra", Change:="OraChange", Full:=24, Current:=started.Hour),
                              (Tile:="OraM", Counter:="HMin", Change:="MinChange", Full:=60, Current:=started.Minute)}
                ' Hour 0 counts as 24, so at 0:07 the hour target is 24 and distance 11 starts
                ' from 13.
                Dim target = If(part.Current = 0, part.Full, part.Current)
                For Each distance In {11, 10, 5, 4, 2, 1}
                    ' Target 3 with distance 5 starts from 8 and expects a step of 25.
                    seen.Add((StepFor(distance), Flip(part.Tile, If(target > distance, target - distance, target + distance), part.Counter, part.Change)))
                Next
                ' From tile 0 the distance is the target itself, so at minute 7 the minute tile
                ' expects a step of 25.
                seen.Add((StepFor(target), Flip(part.Tile, 0, part.Counter, part.Change)))
            Next
        Loop Until Now.Minute = started.Minute
        Assert.Equal(seen.Select(Function(s) s.Expected), seen.Select(Function(s) s.Taken))
    End Sub
End Class
