Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds its own Helper in a Using block and checks the result by reading pixels back.
''' The assembly attribute above makes xUnit run the tests one after another, so no two Helpers are
''' driven at the same time.
''' </summary>
Public Class GraphicsTests
    Private Shared Function NewHelper() As Helper
        Dim w As New Helper
        ' The 640x480 size sets the pixel coordinates used by every screen check. Max1024 sets the
        ' sprite size limit that MissingOrOversizedSpriteRaises tests with 1025 and 1024.
        w.Initialize(640, 480, Helper.ScreenColor.Full, Helper.SpriteSize.Max1024)
        Return w
    End Function

    ''' <summary>What the window shows, read back through ScreenShot.</summary>
    Private Shared Function Shot(ByVal w As Helper) As Bitmap
        ' GetTempFileName creates an empty file for ScreenShot to overwrite.
        Dim strFile As String = Path.GetTempFileName()
        ' The refresh comes before the shot so that the capture follows the sprite calls made so
        ' far.
        w.ScreenRefresh(False)
        w.ScreenShot(strFile)
        ' Reading the bytes into memory closes the temp file at once, so the Bitmap does not keep
        ' it locked.
        Using objStream As New MemoryStream(File.ReadAllBytes(strFile))
            Return New Bitmap(objStream)
        End Using
    End Function

    Private Shared Sub Filled(ByVal w As Helper, ByVal strName As String, ByVal intWidth As Integer, ByVal intHeight As Integer, ByVal objColor As Color)
        w.SpriteCreate(strName, intWidth, intHeight)
        w.SpriteFillColor(strName, objColor)
    End Sub

    <Fact>
    Public Sub FileSpriteAndTextAreDrawnOnTheScreen()
        ' Builds a 32x32 BMP whose left half (x 0..15) is magenta and whose right half is red.
        Dim strFile As String = Path.GetTempFileName()
        Using objImage As New Bitmap(32, 32), g As Graphics = Graphics.FromImage(objImage), objStream As New FileStream(strFile, FileMode.Create)
            g.Clear(Color.Red)
            g.FillRectangle(Brushes.Magenta, 0, 0, 16, 32)
            objImage.Save(objStream, Imaging.ImageFormat.Bmp)
        End Using
        Using w As Helper = NewHelper()
            Filled(w, "board", 640, 480, Color.Blue)
            ' Row 210 is 50 px below the text's top at y 160, so it runs through the 60-pt glyphs.
            w.SpriteText("board", "壁打ちテニス", 60, 160, "ＭＳ ゴシック", 60, FontStyle.Bold, Brushes.White)
            ' With Magenta as the transparent colour, only the red right half of the ball image
            ' stays visible.
            w.SpriteCreate("ball", strFile, Helper.TransparentColor.Magenta)
            ' The board gets priority 3 and the ball 0, so the ball is drawn in front.
            w.SpritePosition("board", 3, 0, 0)
            w.SpritePosition("ball", 0, 100, 20)
            w.SpriteShow("board")
            w.SpriteShow("ball")
            Dim objScreen As Bitmap = Shot(w)
            ' At (100,20) the ball's visible red half covers screen x 116..131. Pixel x 105 is in
            ' the cleared left half, so the blue board shows there, and x 125 is red.
            Assert.Equal(Color.Blue.ToArgb(), objScreen.GetPixel(105, 30).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), objScreen.GetPixel(125, 30).ToArgb())
            Dim intWhite As Integer = 0
            ' The loop takes 271 samples (every 2 px from 60 to 600). The test only needs some of
            ' them, but not all, to be white, so it does not rely on exact glyph shapes.
            For x As Integer = 60 To 600 Step 2
                If objScreen.GetPixel(x, 210).ToArgb() = Color.White.ToArgb() Then intWhite += 1
            Next
            Assert.InRange(intWhite, 10, 260)
        End Using
    End Sub

    <Fact>
    Public Sub Sync60fpsHoldsThePace()
        Using w As Helper = NewHelper()
            Dim objClock As Stopwatch = Stopwatch.StartNew()
            For i As Integer = 1 To 70
                w.ScreenRefresh(True)
            Next
            ' At 60 fps, 70 synced frames take about 1167 ms, which is inside the 1100..3000
            ' window.
            Assert.InRange(objClock.ElapsedMilliseconds, 1100, 3000)
            ' The drawn and skipped frame counters together should come to about one second's
            ' worth of 60 frames.
            Assert.InRange(w.ScreenFpsCount + w.ScreenFpsSkipCount, 50, 62)
        End Using
    End Sub

    <Fact>
    Public Sub LowerPriorityIsDrawnInFront()
        Using w As Helper = NewHelper()
            Filled(w, "front", 50, 50, Color.Red)
            Filled(w, "back", 50, 50, Color.Blue)
            ' Front covers 0..49 and back covers 25..74. Pixel (30,30) is in the overlap and must
            ' be red because lower priority is in front. Pixel (60,60) is covered by back alone.
            w.SpritePosition("front", 0, 0, 0)
            w.SpritePosition("back", 3, 25, 25)
            w.SpriteShow("front")
            w.SpriteShow("back")
            Dim objScreen As Bitmap = Shot(w)
            Assert.Equal(Color.Red.ToArgb(), objScreen.GetPixel(30, 30).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), objScreen.GetPixel(60, 60).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub EachTransparentColorClearsItsPixels()
        ' Maps each transparent-colour kind to the one pixel it should clear. Kinds missing from
        ' this map, such as None, must clear no pixel.
        Dim objWhere As New Dictionary(Of Helper.TransparentColor, Point) From {
            {Helper.TransparentColor.PictureTopLeft, New Point(0, 0)}, {Helper.TransparentColor.PictureTopRight, New Point(3, 0)},
            {Helper.TransparentColor.PictureBottomLeft, New Point(0, 3)}, {Helper.TransparentColor.PictureBottomRight, New Point(3, 3)},
            {Helper.TransparentColor.Black, New Point(1, 0)}, {Helper.TransparentColor.Red, New Point(2, 0)},
            {Helper.TransparentColor.Green, New Point(0, 1)}, {Helper.TransparentColor.Blue, New Point(1, 1)},
            {Helper.TransparentColor.Magenta, New Point(2, 1)}, {Helper.TransparentColor.White, New Point(3, 1)},
            {Helper.TransparentColor.Gray, New Point(0, 2)}}
        ' Pixel i sits at (i Mod 4, i \ 4). The four corners get distinct dark reds (10, 20, 30,
        ' 40) so that each Picture* corner kind matches only its own corner. Each named colour
        ' appears once, and yellow is used as filler.
        Dim objColors() As Color = {Color.FromArgb(10, 0, 0), Color.Black, Color.Red, Color.FromArgb(20, 0, 0),
            Color.Green, Color.Blue, Color.Magenta, Color.White, Color.Gray, Color.Yellow, Color.Yellow, Color.Yellow,
            Color.FromArgb(30, 0, 0), Color.Yellow, Color.Yellow, Color.FromArgb(40, 0, 0)}
        Using objImage As New Bitmap(4, 4), w As Helper = NewHelper()
            For i As Integer = 0 To 15
                objImage.SetPixel(i Mod 4, i \ 4, objColors(i))
            Next
            For Each objKind As Helper.TransparentColor In [Enum].GetValues(GetType(Helper.TransparentColor))
                w.SpriteCreate(objKind.ToString(), objImage, objKind)
                Dim objSprite As Bitmap = w.SpriteLock(objKind.ToString())
                For i As Integer = 0 To 15
                    Dim blnClear As Boolean = objWhere.ContainsKey(objKind) AndAlso objWhere(objKind) = New Point(i Mod 4, i \ 4)
                    ' The pixel must have alpha 0 exactly when it is the expected one.
                    Assert.True(blnClear = (objSprite.GetPixel(i Mod 4, i \ 4).A = 0), objKind.ToString() & " pixel " & i)
                Next
                w.SpriteUnlock(objKind.ToString(), objSprite)
                ' The test expects SpriteUnlock to set the caller's bitmap variable to Nothing.
                Assert.Null(objSprite)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub RotationScaleReverseColorAndTransparentChangeTheLook()
        Using w As Helper = NewHelper()
            ' Makes a 20x10 red bar with a blue right end at local x 15..19, placed on screen at
            ' 100..119 by 100..109.
            Filled(w, "bar", 20, 10, Color.Red)
            w.SpriteFillColor("bar", 15, 0, 5, 10, Color.Blue)
            w.SpritePosition("bar", 0, 100, 100)
            w.SpriteShow("bar")
            ' This turns the bar 90° about its centre at screen (110,105). The blue end then lies
            ' at y 110..114 and the red end at y 95..99, and x 117 falls outside the upright bar's
            ' 10 px width, so it shows the black background.
            w.SpriteRotation("bar", 90, 10, 5)
            Dim objScreen As Bitmap = Shot(w)
            Assert.Equal(Color.Blue.ToArgb(), objScreen.GetPixel(110, 112).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), objScreen.GetPixel(110, 98).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), objScreen.GetPixel(117, 105).ToArgb())
            w.SpriteRotation("bar", 0, 0, 0)
            ' The checks only fit if the doubled 40x20 image still starts at (100,100). Blue then
            ' covers x 130..139, and x 125 maps back to local 12.5, which is red.
            w.SpriteScale("bar", 2)
            objScreen = Shot(w)
            Assert.Equal(Color.Blue.ToArgb(), objScreen.GetPixel(135, 115).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), objScreen.GetPixel(125, 115).ToArgb())
            w.SpriteScale("bar", 1)
            ' After a horizontal flip, the blue end sits at screen x 100..104.
            w.SpriteReverse("bar", Helper.Reverse.Horizon)
            objScreen = Shot(w)
            Assert.Equal(Color.Blue.ToArgb(), objScreen.GetPixel(102, 105).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), objScreen.GetPixel(117, 105).ToArgb())
            w.SpriteReverse("bar", Helper.Reverse.None)
            Assert.Equal(Color.Blue.ToArgb(), Shot(w).GetPixel(117, 105).ToArgb())
            ' The checks match a per-channel product. Red times yellow stays red, while blue times
            ' yellow keeps no channel and shows black.
            w.SpriteColor("bar", Color.Yellow)
            objScreen = Shot(w)
            Assert.Equal(Color.Red.ToArgb(), objScreen.GetPixel(102, 105).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), objScreen.GetPixel(117, 105).ToArgb())
            w.SpriteColor("bar", Color.White)
            ' White first clears the tint. Alpha 128 over the black background then gives a red of
            ' about 255×128/255 ≈ 128, within 120..136.
            w.SpriteTransparent("bar", 128)
            Dim objHalf As Color = Shot(w).GetPixel(102, 105)
            Assert.InRange(CInt(objHalf.R), 120, 136)
            Assert.Equal(0, objHalf.G + objHalf.B)
        End Using
    End Sub

    <Fact>
    Public Sub ScreenChangeSwitchesBetweenFullScreenAndWindow()
        Using w As Helper = NewHelper()
            Dim objForm As Form = w.WindowForm()
            ' Each mode change is followed by a refresh before the form's bounds and border are
            ' read.
            w.ScreenChange(Helper.ScreenMode.Full)
            w.ScreenRefresh(False)
            Assert.Equal(Screen.FromControl(objForm).Bounds, objForm.Bounds)
            Assert.Equal(FormBorderStyle.None, objForm.FormBorderStyle)
            Assert.False(objForm.ControlBox)
            w.ScreenChange(Helper.ScreenMode.Window)
            w.ScreenRefresh(False)
            Assert.Equal(New Size(640, 480), objForm.ClientSize)
            Assert.Equal(FormBorderStyle.FixedSingle, objForm.FormBorderStyle)
            Assert.True(objForm.ControlBox)
        End Using
    End Sub

    <Fact>
    Public Sub FillWithTransparentColorClearsTheBoard()
        Using w As Helper = NewHelper()
            Filled(w, "wall", 640, 480, Color.Red)
            Filled(w, "board", 640, 480, Color.Blue)
            w.SpritePosition("wall", 3, 0, 0)
            w.SpriteShow("wall")
            w.SpriteShow("board")
            ' A fill with alpha 0 has to replace the blue pixels rather than blend over them (a
            ' blend would leave them unchanged), so the red wall behind shows through.
            w.SpriteFillColor("board", Color.FromArgb(0, 0, 0, 0))
            Assert.Equal(Color.Red.ToArgb(), Shot(w).GetPixel(320, 240).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ReferenceSpriteShowsItsRectangle()
        Using w As Helper = NewHelper()
            Filled(w, "sheet", 20, 10, Color.Red)
            w.SpriteFillColor("sheet", 10, 0, 10, 10, Color.Blue)
            ' The "part" sprite takes the blue 10x10 right half of "sheet". On screen it covers
            ' 100..109, so x 115 is past its edge and shows black.
            w.SpriteCreate("part", "sheet", 10, 0, 10, 10)
            w.SpritePosition("part", 0, 100, 100)
            w.SpriteShow("part")
            Dim objScreen As Bitmap = Shot(w)
            Assert.Equal(Color.Blue.ToArgb(), objScreen.GetPixel(105, 105).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), objScreen.GetPixel(115, 105).ToArgb())
            Assert.True(w.SpriteInformation("part").IsReference)
        End Using
    End Sub

    <Fact>
    Public Sub FillAndCopyReplaceOnlyTheirRectangle()
        Using w As Helper = NewHelper()
            Filled(w, "dest", 20, 20, Color.Red)
            Filled(w, "src", 4, 4, Color.Lime)
            w.SpriteFillColor("dest", 0, 0, 5, 5, Color.Blue)
            ' The blue fill covers 0..4 and the lime copy covers 10..13. Pixel (7,7) lies between
            ' them and (18,18) lies beyond the copy, so both must stay red.
            w.SpriteCopy("dest", 10, 10, "src", 0, 0, 4, 4)
            Dim objImage As Bitmap = w.SpriteLock("dest")
            Assert.Equal(Color.Blue.ToArgb(), objImage.GetPixel(1, 1).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), objImage.GetPixel(11, 11).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), objImage.GetPixel(7, 7).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), objImage.GetPixel(18, 18).ToArgb())
            w.SpriteUnlock("dest", objImage)
        End Using
    End Sub

    <Fact>
    Public Sub HitAreaMayLieOutsideTheImage()
        Using w As Helper = NewHelper()
            w.SpriteCreate("wall", 64, 48)
            w.SpriteCreate("ball", 8, 8)
            ' The "bottom" area covers y 100..119, below the wall's 48 px image, so a ball at y
            ' 105 hits only through the area.
            w.SpriteHitAdd("wall", "bottom", 0, 100, 64, 20)
            w.SpriteHitAdd("ball", "ball", 0, 0, 8, 8)
            w.SpriteShow("wall")
            w.SpriteShow("ball")
            w.SpritePosition("ball", 0, 10, 105)
            Dim objHit As Helper.HitName = Assert.Single(w.SpriteHitList("ball"))
            Assert.Equal("wall", objHit.SpriteName)
            Assert.Equal("bottom", objHit.AreaName)
            ' At y 40 the ball lies on the wall's image but outside "bottom", so no hit is
            ' reported.
            w.SpritePosition("ball", 0, 10, 40)
            Assert.Empty(w.SpriteHitList("ball"))
        End Using
    End Sub

    <Fact>
    Public Sub HitsCountOnlyOtherShownSprites()
        Using w As Helper = NewHelper()
            w.SpriteCreate("ball", 8, 8)
            w.SpriteCreate("racket", 80, 16)
            w.SpriteHitAdd("ball", "ball", 0, 0, 8, 8)
            w.SpriteHitAdd("ball", "core", 2, 2, 4, 4)
            w.SpriteHitAdd("racket", "racket", 0, 0, 80, 16)
            w.SpriteShow("ball")
            ' The ball's own "ball" and "core" areas overlap each other, yet no hit is listed
            ' while it is the only sprite shown.
            Assert.Empty(w.SpriteHitList("ball"))
            w.SpriteShow("racket")
            Assert.Equal("racket", Assert.Single(w.SpriteHitList("ball")).AreaName)
            w.SpriteHitRemove("racket", "racket")
            Assert.Empty(w.SpriteHitList("ball"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingOrOversizedSpriteRaises()
        Using w As Helper = NewHelper()
            Assert.Contains("スプライトが見つかりません", Assert.ThrowsAny(Of Exception)(Sub() w.SpriteShow("none")).Message)
            Assert.Contains("上限", Assert.ThrowsAny(Of Exception)(Sub() w.SpriteCreate("big", 1025, 8)).Message)
            Assert.Contains("画像ファイルが見つかりません", Assert.ThrowsAny(Of Exception)(Sub() w.SpriteCreate("file", "none.bmp", Helper.TransparentColor.None)).Message)
            w.SpriteCreate("small", 1024, 8)
        End Using
    End Sub
End Class
