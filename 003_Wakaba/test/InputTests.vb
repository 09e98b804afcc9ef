Imports Devices

''' <summary>
''' The keyboard and mouse tests send real X events, so they need a window that is shown and under
''' the pointer. The joystick tests take their state from GameController.Attach instead and never
''' call Initialize.
''' </summary>
Public Class InputTests
    ''' <summary>Real input through the X server; it reaches the window under the pointer.</summary>
    Private Shared Sub Xdotool(ByVal strArguments As String)
        Using objProcess As Process = Process.Start(New ProcessStartInfo("xdotool", strArguments) With {.UseShellExecute = False})
            ' Waiting for exit makes sure the event has been sent before the next frames read it.
            objProcess.WaitForExit()
        End Using
    End Sub

    Private Shared Function NewHelper() As Helper
        Dim w As New Helper
        w.Initialize()
        ' The frames let the window appear before its screen position is taken.
        Refresh(w)
        Dim objCenter As Point = w.WindowForm().PointToScreen(New Point(320, 240))
        ' The pointer is put at the client centre (320,240) so that the later key and button
        ' events reach this window.
        Xdotool("mousemove " & objCenter.X & " " & objCenter.Y)
        Return w
    End Function

    Private Shared Sub Refresh(ByVal w As Helper)
        ' Ten synced frames give Helper time to pick up the input sent just before.
        For i As Integer = 1 To 10
            w.ScreenRefresh(True)
        Next
    End Sub

    <Fact>
    Public Sub EachGameKeyCountsOnlyWhileHeld()
        Dim objKeys As New Dictionary(Of String, Helper.KeyCodes) From {
            {"space", Helper.KeyCodes.CodeSpace}, {"Escape", Helper.KeyCodes.CodeEscape}, {"Left", Helper.KeyCodes.CodeLeft},
            {"Right", Helper.KeyCodes.CodeRight}, {"y", Helper.KeyCodes.CodeY}, {"n", Helper.KeyCodes.CodeN}}
        Using w As Helper = NewHelper()
            For Each objKey As KeyValuePair(Of String, Helper.KeyCodes) In objKeys
                Xdotool("keydown " & objKey.Key)
                Refresh(w)
                ' The key-list form of KeyPush must hold exactly this one key. Each key is
                ' released before the next one is pressed, so keys never pile up.
                Assert.True(w.KeyPush(objKey.Value), objKey.Key)
                Assert.Equal(New Object() {objKey.Value}, w.KeyPush().ToArray())
                Xdotool("keyup " & objKey.Key)
                Refresh(w)
                Assert.False(w.KeyPush(objKey.Value), objKey.Key)
                Assert.Empty(w.KeyPush())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MouseFollowsThePointerAndButtons()
        Using w As Helper = NewHelper()
            ' Setting MouseX and MouseY moves the pointer, and the values are read back after the
            ' frames.
            w.MouseX = 100
            w.MouseY = 50
            Refresh(w)
            Assert.Equal(100, w.MouseX)
            Assert.Equal(50, w.MouseY)
            Xdotool("mousedown 1")
            Refresh(w)
            Assert.True(w.MouseClickLeft)
            Assert.False(w.MouseClickRight)
            Xdotool("mouseup 1")
            ' In X, button 4 is one wheel notch up, and 120 is one standard wheel delta.
            Xdotool("click 4")
            Refresh(w)
            Assert.False(w.MouseClickLeft)
            Assert.Equal(120, w.MouseWheel)
            w.MouseWheel = 0
            Assert.Equal(0, w.MouseWheel)
        End Using
    End Sub

    <Fact>
    Public Sub JoystickReadsTheAttachedController()
        Dim objController As GameController = GameController.Attach(0)
        objController.StickX = 100
        objController.StickY = -50
        ' Button 2 is set to 128, and button 1 stays at 0, which means released. The array form of
        ' JoyPushButton returns the raw 128.
        objController.Buttons(2) = 128
        Using w As New Helper
            Assert.Equal(100, w.JoyAxisX(0))
            Assert.Equal(-50, w.JoyAxisY(0))
            Assert.True(w.JoyPushButton(0, 2))
            Assert.False(w.JoyPushButton(0, 1))
            Assert.Equal(128, w.JoyPushButton(0)(2))
        End Using
    End Sub

    <Fact>
    Public Sub PadAngleTurnsIntoDirection()
        Dim objController As GameController = GameController.Attach(1)
        Using w As New Helper
            ' A new controller's PadAngle is -1, which must read as Center.
            Assert.Equal(Helper.Direction.Center, CType(w.JoyPadDirection(1), Helper.Direction))
            Dim objDirections() As Helper.Direction = {Helper.Direction.Up, Helper.Direction.RightUp, Helper.Direction.Right,
                Helper.Direction.RightDown, Helper.Direction.Down, Helper.Direction.LeftDown, Helper.Direction.Left, Helper.Direction.LeftUp}
            For i As Integer = 0 To 15
                ' Each direction k is tested 20° either side of k×45. For example, i=0 gives 340
                ' and i=1 gives 20 (both Up), while i=14 gives 295 and i=15 gives 335 (both
                ' LeftUp).
                objController.PadAngle = ((i \ 2) * 45 + If(i Mod 2 = 0, 340, 20)) Mod 360
                Assert.Equal(objDirections(i \ 2), CType(w.JoyPadDirection(1), Helper.Direction))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub JoyIDWithoutControllerRaises()
        Using w As New Helper
            ' Only IDs 0 and 1 are attached, so ID 9 must raise.
            Assert.Contains("ジョイスティックが見つかりません", Assert.ThrowsAny(Of Exception)(Function() w.JoyAxisX(9)).Message)
        End Using
    End Sub
End Class
