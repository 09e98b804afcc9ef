Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class GameTests
    ''' <summary>Real key presses through the X server; they reach the window under the pointer.</summary>
    Private Shared Sub Xdotool(ByVal strArguments As String)
        ' UseShellExecute is False, so xdotool is started directly. WaitForExit blocks until that
        ' run of the tool has finished, which keeps each key event in order with the next one.
        Using objProcess As Process = Process.Start(New ProcessStartInfo("xdotool", strArguments) With {.UseShellExecute = False})
            objProcess.WaitForExit()
        End Using
    End Sub

    Private Shared Sub Press(ByVal strKey As String)
        ' The key stays down for 300 ms between two separate xdotool runs, so the game sees a key
        ' that is held rather than one that is tapped and released at once.
        Xdotool("keydown " & strKey)
        Thread.Sleep(300)
        Xdotool("keyup " & strKey)
    End Sub

    ''' <summary>How many pixels of the screen are near the colour (16-bit colour keeps 5 or 6 bits a channel).</summary>
    Private Shared Function Count(ByVal objColor As Color) As Integer
        Dim objBounds As Rectangle = Windows.Forms.Screen.PrimaryScreen.Bounds
        ' One Integer per pixel matches the bitmap exactly. A 32 bpp row is width times 4 bytes
        ' with no padding, so a single Marshal.Copy below reads every row of the screen.
        Dim intPixels(objBounds.Width * objBounds.Height - 1) As Integer
        Using objScreen As New Bitmap(objBounds.Width, objBounds.Height, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(objScreen)
                g.CopyFromScreen(0, 0, 0, 0, objBounds.Size)
            End Using
            Dim objData As BitmapData = objScreen.LockBits(New Rectangle(Point.Empty, objBounds.Size), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(objData.Scan0, intPixels, 0, intPixels.Length)
            objScreen.UnlockBits(objData)
        End Using
        ' A tolerance below 9 per channel absorbs the up to 7 that dropping 3 low bits can remove.
        ' For example, a channel of 170 shown as 168 still matches 170.
        Return intPixels.Select(AddressOf Color.FromArgb).Count(Function(c) Math.Abs(CInt(c.R) - objColor.R) < 9 AndAlso Math.Abs(CInt(c.G) - objColor.G) < 9 AndAlso Math.Abs(CInt(c.B) - objColor.B) < 9)
    End Function

    Private Shared Sub WaitFor(ByVal strWhat As String, ByVal objCondition As Func(Of Boolean))
        Dim objClock As Stopwatch = Stopwatch.StartNew()
        ' The condition is polled every 200 ms. The assertion fails the test once 30 seconds pass
        ' without the condition holding.
        Do Until objCondition()
            Assert.True(objClock.Elapsed.TotalSeconds < 30, "timed out waiting for " & strWhat)
            Thread.Sleep(200)
        Loop
    End Sub

    Private Shared ReadOnly Board As Color = Color.Blue, Wall As Color = Color.FromArgb(200, 200, 170), GameOverText As Color = Color.Red, Racket As Color = Color.FromArgb(0, 100, 0)

    <Fact>
    Public Sub PlaysThroughTitleGameOverRetryAndQuit()
        ' The game runs under mono from the test's output folder. MONO_IOMAP=all lets its file
        ' paths resolve regardless of separator and letter case.
        Dim objStart As New ProcessStartInfo("mono", "Game.exe") With {.UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        objStart.EnvironmentVariables("MONO_IOMAP") = "all"
        Using objGame As Process = Process.Start(objStart)
            Try
                Dim objBounds As Rectangle = Windows.Forms.Screen.PrimaryScreen.Bounds
                ' The pointer is parked at the centre of the primary screen so that the keys sent
                ' afterwards reach the game window there.
                Xdotool("mousemove " & objBounds.Width \ 2 & " " & objBounds.Height \ 2)
                WaitFor("the title", Function() Count(Board) > 100000)
                Press("space")
                ' The field counts as shown once the wall colour covers many pixels and the board
                ' colour of the title has almost vanished.
                WaitFor("the field", Function() Count(Wall) > 100000 AndAlso Count(Board) < 2000)
                For intRound As Integer = 0 To 1
                    ' Left is held until the game-over text appears. After that the racket colour
                    ' must still be on screen and the process must still be running.
                    Xdotool("keydown Left")
                    WaitFor("game over", Function() Count(GameOverText) > 2000)
                    Xdotool("keyup Left")
                    Assert.True(Count(Racket) > 1000, "the racket left the field")
                    Assert.False(objGame.HasExited)
                    ' Only the first round retries with Y. The second round falls through to N,
                    ' which must end the process within 10 seconds.
                    If intRound = 0 Then
                        Press("y")
                        WaitFor("a new game", Function() Count(GameOverText) < 100 AndAlso Count(Wall) > 100000)
                    End If
                Next
                Press("n")
                Assert.True(objGame.WaitForExit(10000), "the game did not end on N")
            Finally
                ' Kills the game when an assertion fails partway through, so the process does not
                ' outlive the test.
                If Not objGame.HasExited Then objGame.Kill()
            End Try
        End Using
    End Sub
End Class
