' Shows the current time as a flip clock. DrawNumbers first renders 60 two-digit tiles, each split
' into a top half and a bottom half. A 40 ms timer then compares the displayed hour and minute
' with the system clock. When a displayed value differs, the timer runs a flip: HOra or HMin
' counts down from 50 to -50, then the value advances by one, so a large gap is closed one step at
' a time. OnPaint draws the tile halves according to that flip state.
Imports System.Drawing.Drawing2D

Public Class Start
#Region "Variables"
    Private WithEvents tmrOra As New Timer
    ''' <summary>
    ''' Indexed by the number shown, each half being 100x50; hours use 0 to 23 and minutes use all
    ''' 60.
    ''' </summary>
    Private NumbersUp(59) As Bitmap
    Private NumbersDown(59) As Bitmap
    ''' <summary>
    ''' Displayed values start at 0, so after launch the clock flips up to the real time.
    ''' </summary>
    Private OraH As Integer = 0
    Private OraM As Integer = 0
    ''' <summary>
    ''' Flip progress: positive values shrink the old top half, zero or negative values grow the new
    ''' bottom half, and reaching -50 ends the flip.
    ''' </summary>
    Private HOra As Integer = 50
    Private HMin As Integer = 50
    Private OraChange As Boolean = False
    Private MinChange As Boolean = False
#End Region

    ''' <summary>
    ''' Any click on the form ends the application.
    ''' </summary>
    Private Sub Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Click
        End
    End Sub

#Region "Main Form"

    Private Sub Start_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.StartPosition = FormStartPosition.Manual
        ' Bottom-right of the primary screen's working area, 30 pixels above its bottom edge.
        Me.Location = New Point(Screen.PrimaryScreen.WorkingArea.Width - Me.Width, Screen.PrimaryScreen.WorkingArea.Height - Me.Height - 30)
        ' The tiles must exist before the first tick causes a paint.
        DrawNumbers()
        tmrOra.Interval = 40
        tmrOra.Start()
    End Sub

    Private Sub tmrOra_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrOra.Tick

        Dim NOra As String = Format(Now, "HH:mm")
        Dim TOraH As Integer = Integer.Parse(NOra.Substring(0, 2))
        Dim TOraM As Integer = Integer.Parse(NOra.Substring(3, 2))

        If OraChange = False Then
            If Not OraH = TOraH Then
                OraChange = True
            End If
        Else
            ' Step size grows with the gap. With a gap of 1, it takes 20 ticks from 50 to -50 plus
            ' one to finish, about 0.84 s; a gap over 10 takes 3 ticks.
            If HOra > -50 Then
                ' A current hour of 0 counts as 24 so that 23 to 0 is a distance of 1. Example: 9 to
                ' 14 gives 5, so each tick takes 25 off HOra.
                Select Case Math.Abs(OraH - IIf(TOraH = 0, 24, TOraH))
                    Case Is > 10
                        HOra -= 50
                    Case Is > 4
                        HOra -= 25
                    Case Is > 1
                        HOra -= 10
                    Case Else
                        HOra -= 5
                End Select
            Else
                ' The flip has finished, so advance one hour, wrapping 23 to 0; another flip
                ' starts on a later tick if the hour still differs.
                OraChange = False
                HOra = 50
                OraH += 1
                If OraH = 24 Then OraH = 0
            End If
        End If

        If MinChange = False Then
            If Not OraM = TOraM Then
                MinChange = True
            End If
        Else
            If HMin > -50 Then
                ' Minute 0 counts as 60, so 59 to 0 is a distance of 1.
                Select Case Math.Abs(OraM - IIf(TOraM = 0, 60, TOraM))
                    Case Is > 10
                        HMin -= 50
                    Case Is > 4
                        HMin -= 25
                    Case Is > 1
                        HMin -= 10
                    Case Else
                        HMin -= 5
                End Select
            Else
                MinChange = False
                HMin = 50
                OraM += 1
                If OraM = 60 Then OraM = 0
            End If
        End If
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Composing off-screen and copying in one call, with the empty OnPaintBackground, avoids
        ' flicker.
        Using bmp As New Bitmap(Me.ClientRectangle.Width, Me.ClientRectangle.Height)
            Using g = Graphics.FromImage(bmp)
                ' The next number's top half lies behind, while the old bottom half stays until it
                ' is covered.
                If OraChange = True Then
                    If OraH + 1 = 24 Then
                        g.DrawImage(Me.NumbersUp(0), 10, 10)
                    Else
                        g.DrawImage(Me.NumbersUp(OraH + 1), 10, 10)
                    End If
                    g.DrawImage(Me.NumbersDown(OraH), 10, 61)
                    If HOra > 0 Then
                        ' The old top half is squashed and kept bottom-aligned at y 60, e.g. HOra
                        ' 20 draws it at y 40 with height 20.
                        g.DrawImage(Me.NumbersUp(OraH), 10, 10 + (50 - HOra), 100, HOra)
                    Else
                        If OraH + 1 = 24 Then
                            g.DrawImage(Me.NumbersDown(0), 10, 61, 100, Math.Abs(HOra))
                        Else
                            g.DrawImage(Me.NumbersDown(OraH + 1), 10, 61, 100, Math.Abs(HOra))
                        End If
                    End If
                Else
                    g.DrawImage(Me.NumbersUp(OraH), 10, 10)
                    g.DrawImage(Me.NumbersDown(OraH), 10, 61)
                End If
                If MinChange = True Then
                    ' Minute 59 wraps to tile 0, since index 60 is past the arrays.
                    If OraM + 1 = 60 Then
                        g.DrawImage(Me.NumbersUp(0), 120, 10)
                    Else
                        g.DrawImage(Me.NumbersUp(OraM + 1), 120, 10)
                    End If
                    g.DrawImage(Me.NumbersDown(OraM), 120, 61)

                    If HMin > 0 Then
                        g.DrawImage(Me.NumbersUp(OraM), 120, 10 + (50 - HMin), 100, HMin)
                    Else
                        If OraM + 1 = 60 Then
                            g.DrawImage(Me.NumbersDown(0), 120, 61, 100, Math.Abs(HMin))
                        Else
                            g.DrawImage(Me.NumbersDown(OraM + 1), 120, 61, 100, Math.Abs(HMin))
                        End If
                    End If
                Else
                    g.DrawImage(Me.NumbersUp(OraM), 120, 10)
                    g.DrawImage(Me.NumbersDown(OraM), 120, 61)
                End If
                Using MyFont As New Font("Arial", 10, FontStyle.Bold)
                    g.DrawString("Hour Blocks by DorriBex '08", MyFont, Brushes.Black, 30, 90)
                End Using
            End Using
            e.Graphics.DrawImage(bmp, 0, 0)
        End Using
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub

#End Region

    Private Sub DrawNumbers()
        Dim MyFont As New Font("Arial", 60, FontStyle.Bold)
        ' Back.png textures each tile's background and Text.png the digits, both read from the
        ' application folder.
        Dim BR As New TextureBrush(New Bitmap(IO.Path.Combine(My.Application.Info.DirectoryPath, "Back.png")))
        Dim TB As New TextureBrush(New Bitmap(IO.Path.Combine(My.Application.Info.DirectoryPath, "Text.png")))
        Dim SF As New StringFormat
        SF.Alignment = StringAlignment.Center
        For X As Byte = 0 To 59
            Using bmp As New Bitmap(100, 100)
                Using g = Graphics.FromImage(bmp)
                    g.FillRectangle(BR, 0, 0, 100, 100)
                    ' The rectangle is wider than the tile and centred, so the 60 point digits do
                    ' not wrap; "00" turns 7 into 07.
                    g.DrawString(Format(X, "00"), MyFont, TB, New Rectangle(-20, 5, 140, 95), SF)
                End Using
                ' The top and bottom 50 pixel rows become separate images that outlive the
                ' disposed tile.
                NumbersUp(X) = bmp.Clone(New Rectangle(0, 0, 100, 50), Imaging.PixelFormat.DontCare)
                NumbersDown(X) = bmp.Clone(New Rectangle(0, 50, 100, 50), Imaging.PixelFormat.DontCare)
            End Using
        Next
    End Sub

End Class
