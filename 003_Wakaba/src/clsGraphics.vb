Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' スプライトによる描画を扱うクラス
''' </summary>
''' <remarks>
''' <see cref="System.Drawing">System.Drawing</see> で作った画面を <see cref="System.Windows.Forms.Form">Windows フォーム</see> に表示します。<para />
''' インスタンス作成後は、 <see cref="Initialize">Initialize</see> メソッドを使用して、初期化してください。<para />
''' スプライトの状態は <see cref="SpriteInfo">SpriteInfo</see> に、画像はスプライト名ごとに保持します。
''' </remarks>
Friend Class clsGraphics
    Implements IDisposable

#Region "定数"
    ''' <summary>
    ''' スプライトが見つかりません
    ''' </summary>
    Private Const mstrERR_SPRITE_NOTFOUND As String = "スプライトが見つかりません"
    ''' <summary>
    ''' スプライトの大きさが上限を超えています
    ''' </summary>
    Private Const mstrERR_SPRITE_SIZE As String = "スプライトの大きさが上限を超えています"
    ''' <summary>
    ''' 画像ファイルが見つかりません
    ''' </summary>
    Private Const mstrERR_SPRITE_IMAGEFILE As String = "画像ファイルが見つかりません"
    ''' <summary>
    ''' 1 フレームの時間 (ミリ秒)
    ''' </summary>
    Private Const mdblFRAME_TIME As Double = 1000.0 / 60.0
    ''' <summary>
    ''' 続けて描画を飛ばすフレーム数の上限
    ''' </summary>
    Private Const mintMAX_SKIP As Integer = 5
    ''' <summary>
    ''' High (16 ビットカラー、RGB565) で残す ARGB のビット
    ''' </summary>
    Private Const mintHIGH_COLOR_MASK As Integer = &HFFF8FCF8
#End Region 'From 定数
#Region "変数"
    ''' <summary>
    ''' 描画先の <see href="http://msdn.microsoft.com/ja-jp/library/system.windows.forms.form.aspx">Form</see>
    ''' </summary>
    Private mobjForm As Form
    ''' <summary>
    ''' 画面の幅
    ''' </summary>
    Private mintWidth As Integer
    ''' <summary>
    ''' 画面の高さ
    ''' </summary>
    Private mintHeight As Integer
    ''' <summary>
    ''' 画面の色数
    ''' </summary>
    Private mobjScreenColor As Helper.ScreenColor
    ''' <summary>
    ''' スプライトの幅・高さの上限
    ''' </summary>
    Private mintMaxSize As Integer
    ''' <summary>
    ''' 画面に表示している内容
    ''' </summary>
    Private mobjScreen As Bitmap
    ''' <summary>
    ''' スプライトの状態 (スプライト名がキー)
    ''' </summary>
    Private mobjSpriteDic As New Dictionary(Of String, SpriteInfo)
    ''' <summary>
    ''' スプライトの画像 (スプライト名がキー、参照スプライトは持ちません)
    ''' </summary>
    Private mobjImageDic As New Dictionary(Of String, Bitmap)
    ''' <summary>
    ''' スプライトの反転表示 (スプライト名がキー、ないものは None)
    ''' </summary>
    Private mobjReverseDic As New Dictionary(Of String, Helper.Reverse)
    ''' <summary>
    ''' フレームの時間を計る時計
    ''' </summary>
    Private mobjClock As Stopwatch = Stopwatch.StartNew()
    ''' <summary>
    ''' 次のフレームの時刻 (ミリ秒)
    ''' </summary>
    Private mdblNextFrame As Double
    ''' <summary>
    ''' 続けて描画を飛ばしたフレーム数
    ''' </summary>
    Private mintSkipRun As Integer
    ''' <summary>
    ''' 数え始めた時刻 (ミリ秒)
    ''' </summary>
    Private mdblCountStart As Double
    ''' <summary>
    ''' 数えている最中の表示フレーム数・スキップフレーム数
    ''' </summary>
    Private mintShowFrame As Integer
    ''' <summary>
    ''' Counts frames skipped since mdblCountStart. ScreenRefresh copies it into mintFpsSkipCount
    ''' and resets it at each one-second rollover.
    ''' </summary>
    Private mintSkipFrame As Integer
    ''' <summary>
    ''' 直前の 1 秒の表示フレーム数・スキップフレーム数
    ''' </summary>
    Private mintFpsCount As Integer
    ''' <summary>
    ''' Holds the skip count of the last completed window. It changes only at a rollover inside
    ''' ScreenRefresh.
    ''' </summary>
    Private mintFpsSkipCount As Integer
#End Region 'From 変数
#Region "プロパティ"
    ''' <summary>
    ''' 直前の 1 秒に表示したフレーム数
    ''' </summary>
    Friend Property ScreenFpsCount() As Integer
        Get
            Return mintFpsCount
        End Get
        Set(ByVal value As Integer)
            ' A value written here holds only until the next rollover in ScreenRefresh overwrites
            ' it.
            mintFpsCount = value
        End Set
    End Property
    ''' <summary>
    ''' 直前の 1 秒に 60fps を保つため描画を飛ばしたフレーム数
    ''' </summary>
    Friend Property ScreenFpsSkipCount() As Integer
        Get
            Return mintFpsSkipCount
        End Get
        Set(ByVal value As Integer)
            mintFpsSkipCount = value
        End Set
    End Property
#End Region 'From プロパティ
#Region "初期化"
    ''' <summary>
    ''' 画面の大きさを指定して初期化します
    ''' </summary>
    ''' <exception cref="System.Exception">初期化において問題が発生した場合に発生します</exception>
    Friend Sub Initialize(ByRef objForm As Form, ByVal objScreenColor As Helper.ScreenColor, ByVal objSpriteSize As Helper.SpriteSize, ByVal intWidth As Integer, ByVal intHeight As Integer)
        Try
            ' SpriteSize maps to a limit by shifting 1024 left by the enum value, so Max2048 (1)
            ' gives 2048 and Max4096 (2) gives 4096. CheckSize tests each sprite against that
            ' limit.
            Me.mobjForm = objForm
            Me.mobjScreenColor = objScreenColor
            ' Max1024 = 0, Max2048 = 1, Max4096 = 2
            Me.mintMaxSize = 1024 << CInt(objSpriteSize)
            Me.mintWidth = intWidth
            Me.mintHeight = intHeight
            ' The off-screen buffer keeps this size for the life of the instance. Every frame is
            ' composed here and then stretched to the window. A zero or negative size makes the
            ' Bitmap constructor throw.
            Me.mobjScreen = New Bitmap(intWidth, intHeight, PixelFormat.Format32bppArgb)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 画面の大きさをウィンドウの描画領域に合わせて初期化します
    ''' </summary>
    ''' <remarks>ウィンドウは <see cref="clsWindow.Initialize">clsWindow</see> で既に大きさを設定されています</remarks>
    ''' <exception cref="System.Exception">初期化において問題が発生した場合に発生します</exception>
    Friend Sub Initialize(ByRef objForm As Form, ByVal objScreenColor As Helper.ScreenColor, ByVal objSpriteSize As Helper.SpriteSize, ByVal objScreenSize As Helper.ScreenSize)
        Try
            ' The buffer size is taken from the form's current ClientSize, so the window must
            ' already have its final size when this runs.
            Initialize(objForm, objScreenColor, objSpriteSize, objForm.ClientSize.Width, objForm.ClientSize.Height)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
#End Region 'From 初期化
#Region "画面"
    ''' <summary>
    ''' フルスクリーンとウィンドウを切り替えます
    ''' </summary>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Friend Sub ScreenChange(ByVal objScreenMode As Helper.ScreenMode)
        Try
            ' In full mode the window is borderless and covers the monitor it is on. Otherwise the
            ' border comes back and the client area returns to the buffer size. DrawScreen
            ' stretches the buffer to whatever the client area is.
            If objScreenMode = Helper.ScreenMode.Full Then
                'ウィンドウで画面全体を覆う
                Me.mobjForm.FormBorderStyle = FormBorderStyle.None
                Me.mobjForm.Bounds = Screen.FromControl(Me.mobjForm).Bounds
            Else
                Me.mobjForm.FormBorderStyle = FormBorderStyle.FixedSingle
                Me.mobjForm.ClientSize = New Size(mintWidth, mintHeight)
            End If
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 表示中のスプライトを描画してウィンドウに表示し、ウィンドウのメッセージを処理します
    ''' </summary>
    ''' <param name="blnSync60fps">True の場合、60fps を保つよう待ち、遅れたフレームは描画を飛ばします</param>
    ''' <exception cref="System.Exception">描画において問題が発生した場合に発生します</exception>
    Friend Sub ScreenRefresh(ByVal blnSync60fps As Boolean)
        Try
            ' Example at 60 fps, with one frame about 16.67 ms: if next is 100 and now is 90, the
            ' frame is drawn, the wait runs to 100, and next becomes 116.67. If now is 120, the
            ' frame is skipped, there is no wait, and next becomes 116.67.
            Dim dblNow As Double = mobjClock.Elapsed.TotalMilliseconds
            '大きく遅れた場合は今からやり直す
            If blnSync60fps AndAlso dblNow - mdblNextFrame > mdblFRAME_TIME * mintMAX_SKIP Then
                mdblNextFrame = dblNow
            End If
            ' Skipping stops after 5 frames in a row, so at least one frame in every 6 is drawn
            ' even when every call is late. Without sync, every call draws and next is never
            ' advanced.
            If blnSync60fps AndAlso dblNow > mdblNextFrame AndAlso mintSkipRun < mintMAX_SKIP Then
                mintSkipFrame += 1
                mintSkipRun += 1
            Else
                DrawScreen()
                mintShowFrame += 1
                mintSkipRun = 0
            End If
            'キー入力や閉じる動作をゲームループに届ける
            Application.DoEvents()
            If blnSync60fps Then
                ' Sleeps in 1 ms steps until the scheduled time. Next then advances by exactly one
                ' frame from the schedule rather than from now, so small delays do not accumulate.
                Do While mobjClock.Elapsed.TotalMilliseconds < mdblNextFrame
                    Thread.Sleep(1)
                Loop
                mdblNextFrame += mdblFRAME_TIME
            End If
            '1 秒ごとに数え直す
            dblNow = mobjClock.Elapsed.TotalMilliseconds
            ' The window closes on the first call at or after 1000 ms from its start, so it can
            ' run slightly longer than one second. The counts of that window become the values the
            ' properties return.
            If dblNow - mdblCountStart >= 1000 Then
                mintFpsCount = mintShowFrame
                mintFpsSkipCount = mintSkipFrame
                mintShowFrame = 0
                mintSkipFrame = 0
                mdblCountStart = dblNow
            End If
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 画面をファイルに保存します
    ''' </summary>
    ''' <param name="strFileName">ファイル名 (拡張子で形式を決めます。bmp、jpg 以外は png)</param>
    ''' <exception cref="System.Exception">ファイルの保存において問題が発生した場合に発生します</exception>
    Friend Sub ScreenShot(ByVal strFileName As String)
        Try
            Dim objFormat As ImageFormat = ImageFormat.Png
            ' GetExtension returns an empty string for a name without an extension. That case, and
            ' any extension other than bmp, jpg or jpeg, saves as PNG.
            Select Case Path.GetExtension(strFileName).ToLower()
                Case ".bmp"
                    objFormat = ImageFormat.Bmp
                Case ".jpg", ".jpeg"
                    objFormat = ImageFormat.Jpeg
            End Select
            ' FileMode.Create overwrites an existing file. The saved image is the last frame
            ' drawn, after any 16-bit reduction; skipped frames never reach the buffer.
            Using objStream As New FileStream(strFileName, FileMode.Create)
                Me.mobjScreen.Save(objStream, objFormat)
            End Using
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 表示中のスプライトを Priority の大きい順に重ね、ウィンドウに表示します
    ''' </summary>
    Private Sub DrawScreen()
        Using objGraphics As Graphics = Graphics.FromImage(Me.mobjScreen)
            ' The buffer is cleared to black each frame, so areas no visible sprite covers show
            ' black.
            objGraphics.Clear(Color.Black)
            '小さい Priority ほど手前になる
            For Each objInfo As SpriteInfo In mobjSpriteDic.Values.Where(Function(s) s.IsShow).OrderByDescending(Function(s) s.Priority)
                DrawSprite(objGraphics, objInfo)
            Next
        End Using
        ' The colour reduction is applied to the whole composed frame, after all sprites are
        ' drawn, not to each sprite.
        If mobjScreenColor = Helper.ScreenColor.High Then
            ToHighColor(Me.mobjScreen)
        End If
        Using objGraphics As Graphics = Me.mobjForm.CreateGraphics()
            ' The buffer is stretched to the client area. For example, a 640x480 buffer in a
            ' 1280x960 client area is drawn at twice the size.
            objGraphics.DrawImage(Me.mobjScreen, New Rectangle(Point.Empty, Me.mobjForm.ClientSize))
        End Using
    End Sub
    ''' <summary>
    ''' スプライトを回転・拡大・反転・色・透明度を付けて描画します
    ''' </summary>
    Private Sub DrawSprite(ByVal objGraphics As Graphics, ByVal objInfo As SpriteInfo)
        Dim objImage As Bitmap = Nothing
        Dim objSource As Rectangle
        If objInfo.IsReference Then
            '参照先が破棄されていれば描画しない
            If Not mobjImageDic.TryGetValue(objInfo.RefName, objImage) Then Return
            objSource = New Rectangle(objInfo.RefX, objInfo.RefY, objInfo.RefWidth, objInfo.RefHeight)
        Else
            ' A sprite that is not a reference always has an image entry, because AddSprite
            ' registers both dictionaries together.
            objImage = mobjImageDic(objInfo.Name)
            objSource = New Rectangle(0, 0, objImage.Width, objImage.Height)
        End If
        '後から追加した変換が先に点にかかる
        Using objMatrix As New Matrix
            ' Worked example with X=100, Y=50, centre (8,8), angle 0 and scale 2. The centre point
            ' (8,8) becomes (0,0), stays (0,0) when scaled, and lands on (108,58). The corner
            ' (0,0) becomes (-8,-8), then (-16,-16), then (92,42). Scaling and rotation therefore
            ' pivot on the centre.
            objMatrix.Translate(objInfo.X + objInfo.RotationCenterX, objInfo.Y + objInfo.RotationCenterY)
            objMatrix.Rotate(objInfo.Angle)
            objMatrix.Scale(objInfo.Scale, objInfo.Scale)
            objMatrix.Translate(-objInfo.RotationCenterX, -objInfo.RotationCenterY)
            Dim objReverse As Helper.Reverse = Helper.Reverse.None
            ' Reverse is looked up by the sprite's own name, so a reference sprite uses its own
            ' setting, not that of the sprite it points at. A missing entry leaves None.
            mobjReverseDic.TryGetValue(objInfo.Name, objReverse)
            Select Case objReverse
                Case Helper.Reverse.Horizon
                    ' Because the later Scale applies first, x becomes width - x. With width 32,
                    ' x=0 maps to 32 and x=32 maps to 0, which mirrors the sprite in place.
                    ' Vertical works the same way on y.
                    objMatrix.Translate(objSource.Width, 0)
                    objMatrix.Scale(-1, 1)
                Case Helper.Reverse.Vertical
                    objMatrix.Translate(0, objSource.Height)
                    objMatrix.Scale(1, -1)
            End Select
            objGraphics.Transform = objMatrix
        End Using
        Dim objColor As Color = objInfo.LapColor
        Using objAttributes As New ImageAttributes
            ' White means no tint, and no matrix is set. Comparing ToArgb values treats a named
            ' White and FromArgb(255,255,255,255) as the same colour.
            If objColor.ToArgb() <> Color.White.ToArgb() Then
                '色を掛け合わせ、透明度を付ける
                objAttributes.SetColorMatrix(New ColorMatrix(New Single()() { _
                    New Single() {objColor.R / 255.0F, 0, 0, 0, 0}, _
                    New Single() {0, objColor.G / 255.0F, 0, 0, 0}, _
                    New Single() {0, 0, objColor.B / 255.0F, 0, 0}, _
                    New Single() {0, 0, 0, objColor.A / 255.0F, 0}, _
                    New Single() {0, 0, 0, 0, 1}}))
            End If
            ' The destination is the source size at the local origin. Position, scale, rotation
            ' and flip all come from the transform. For a reference sprite, objSource selects its
            ' part of the shared image.
            objGraphics.DrawImage(objImage, New Rectangle(0, 0, objSource.Width, objSource.Height), _
                objSource.X, objSource.Y, objSource.Width, objSource.Height, GraphicsUnit.Pixel, objAttributes)
        End Using
        ' The transform is reset so the next sprite starts from the identity matrix.
        objGraphics.ResetTransform()
    End Sub
    ''' <summary>
    ''' 画像を 16 ビットカラー (RGB565) で表せる色に落とします
    ''' </summary>
    Private Shared Sub ToHighColor(ByVal objImage As Bitmap)
        Dim objData As BitmapData = objImage.LockBits(New Rectangle(0, 0, objImage.Width, objImage.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Try
            ' As in the test helper, a 32 bpp row has no padding, so one Integer per pixel covers
            ' the locked data exactly.
            Dim intPixels(objImage.Width * objImage.Height - 1) As Integer
            Marshal.Copy(objData.Scan0, intPixels, 0, intPixels.Length)
            For intIndex As Integer = 0 To intPixels.Length - 1
                ' Pixels are 0xAARRGGBB. The mask keeps alpha whole and the top 5 bits of red and
                ' blue and the top 6 of green. For example, R=0xAB G=0xCD B=0xEF becomes R=0xA8
                ' G=0xCC B=0xE8.
                intPixels(intIndex) = intPixels(intIndex) And mintHIGH_COLOR_MASK
            Next
            Marshal.Copy(intPixels, 0, objData.Scan0, intPixels.Length)
        Finally
            ' The bits are unlocked in Finally so a failed copy does not leave the bitmap locked.
            objImage.UnlockBits(objData)
        End Try
    End Sub
#End Region 'From 画面
#Region "スプライトの作成・破棄"
    ''' <summary>
    ''' 透明なスプライトを作成します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトの大きさが上限を超えています</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteCreate(ByVal strSpriteName As String, ByVal intWidth As Integer, ByVal intHeight As Integer)
        Try
            ' The size is checked before the bitmap is allocated, so an oversized request creates
            ' nothing.
            CheckSize(intWidth, intHeight)
            AddSprite(strSpriteName, New Bitmap(intWidth, intHeight, PixelFormat.Format32bppArgb))
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 画像ファイルからスプライトを作成します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>画像ファイルが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteCreate(ByVal strSpriteName As String, ByVal strFileName As String, ByVal objTransparentColor As Helper.TransparentColor)
        Try
            If Not File.Exists(strFileName) Then
                Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_SPRITE_IMAGEFILE & vbCrLf & strFileName)
            End If
            'パスの区切りを MONO_IOMAP に任せるため、ストリームで読み込む
            Using objStream As New FileStream(strFileName, FileMode.Open, FileAccess.Read), objFile As Image = Image.FromStream(objStream)
                ' The decoded image is only valid while its stream is open. CreateFromImage copies
                ' it into a new bitmap inside this Using, so both can be disposed afterwards.
                CreateFromImage(strSpriteName, objFile, objTransparentColor)
            End Using
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Bitmap からスプライトを作成します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトの大きさが上限を超えています</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteCreate(ByVal strSpriteName As String, ByVal objBitmap As Bitmap, ByVal objTransparentColor As Helper.TransparentColor)
        Try
            ' The caller's bitmap is copied, not stored, so the caller keeps ownership of it and
            ' may dispose it.
            CreateFromImage(strSpriteName, objBitmap, objTransparentColor)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 別のスプライトの画像の一部を参照するスプライトを作成します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteCreate(ByVal strSpriteName As String, ByVal strRefSpriteName As String, ByVal intX As Integer, ByVal intY As Integer, ByVal intWidth As Integer, ByVal intHeight As Integer)
        Try
            ' GetImage only finds sprites that own an image. A reference to another reference
            ' sprite therefore fails with not found. The rectangle is not compared with the bounds
            ' of the referenced image.
            GetImage(strRefSpriteName)
            CheckSize(intWidth, intHeight)
            Dim objInfo As New SpriteInfo
            objInfo.Name = strSpriteName
            objInfo.Width = intWidth
            objInfo.Height = intHeight
            objInfo.IsReference = True
            objInfo.RefName = strRefSpriteName
            objInfo.RefX = intX
            objInfo.RefY = intY
            objInfo.RefWidth = intWidth
            objInfo.RefHeight = intHeight
            ' A reference sprite is registered only in mobjSpriteDic. Image-editing calls on it
            ' fail in GetImage.
            mobjSpriteDic.Add(strSpriteName, objInfo)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトを破棄します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteDestroy(ByVal strSpriteName As String)
        Try
            ' An unknown name throws here, before any dictionary changes.
            GetSprite(strSpriteName).Dispose()
            ' Reference sprites have no image of their own, so only image-backed sprites dispose a
            ' bitmap here. Sprites that point at this one remain registered and are skipped when
            ' drawn.
            If mobjImageDic.ContainsKey(strSpriteName) Then
                mobjImageDic(strSpriteName).Dispose()
                mobjImageDic.Remove(strSpriteName)
            End If
            mobjSpriteDic.Remove(strSpriteName)
            ' Removing an absent key just returns False, so sprites without a reverse setting pass
            ' through.
            mobjReverseDic.Remove(strSpriteName)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' すべてのスプライトを破棄します
    ''' </summary>
    Friend Sub SpriteDestroy()
        Try
            ' The names are copied to a list because SpriteDestroy removes entries while this loop
            ' runs.
            For Each strSpriteName As String In mobjSpriteDic.Keys.ToList()
                SpriteDestroy(strSpriteName)
            Next
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 画像を 32 ビットでコピーし、透過色を透明にしてスプライトにします
    ''' </summary>
    Private Sub CreateFromImage(ByVal strSpriteName As String, ByVal objSource As Image, ByVal objTransparentColor As Helper.TransparentColor)
        CheckSize(objSource.Width, objSource.Height)
        ' Drawing into a new 32 bpp ARGB bitmap gives every source format an alpha channel for
        ' MakeTransparent and the fill methods. An explicit destination rectangle keeps the copy
        ' at pixel size regardless of the source resolution.
        Dim objImage As New Bitmap(objSource.Width, objSource.Height, PixelFormat.Format32bppArgb)
        Using objGraphics As Graphics = Graphics.FromImage(objImage)
            objGraphics.DrawImage(objSource, New Rectangle(0, 0, objSource.Width, objSource.Height))
        End Using
        Dim intRight As Integer = objImage.Width - 1
        Dim intBottom As Integer = objImage.Height - 1
        Dim objColor As Color
        Select Case objTransparentColor
            Case Helper.TransparentColor.None
                '透過色なし
            Case Helper.TransparentColor.PictureTopLeft
                ' The corner colours are read from the copy, after conversion, so they compare
                ' exactly with the pixels MakeTransparent checks.
                objColor = objImage.GetPixel(0, 0)
            Case Helper.TransparentColor.PictureTopRight
                objColor = objImage.GetPixel(intRight, 0)
            Case Helper.TransparentColor.PictureBottomLeft
                objColor = objImage.GetPixel(0, intBottom)
            Case Helper.TransparentColor.PictureBottomRight
                objColor = objImage.GetPixel(intRight, intBottom)
            Case Else
                'Black、Red、Green、Blue、Magenta、White、Gray は同じ名前の色
                objColor = Color.FromName(objTransparentColor.ToString())
        End Select
        If objTransparentColor <> Helper.TransparentColor.None Then
            ' MakeTransparent turns every pixel equal to the chosen colour fully transparent, not
            ' only the corner it was taken from.
            objImage.MakeTransparent(objColor)
        End If
        AddSprite(strSpriteName, objImage)
    End Sub
    ''' <summary>
    ''' 画像を持つスプライトを登録します
    ''' </summary>
    Private Sub AddSprite(ByVal strSpriteName As String, ByVal objImage As Bitmap)
        Dim objInfo As New SpriteInfo
        objInfo.Name = strSpriteName
        objInfo.Width = objImage.Width
        objInfo.Height = objImage.Height
        ' The state is added before the image. A name that is already in use, including by a
        ' reference sprite, makes this Add throw before the image is stored.
        mobjSpriteDic.Add(strSpriteName, objInfo)
        mobjImageDic.Add(strSpriteName, objImage)
    End Sub
    ''' <summary>
    ''' スプライトの大きさが上限以内か調べます
    ''' </summary>
    Private Sub CheckSize(ByVal intWidth As Integer, ByVal intHeight As Integer)
        ' Only the upper bound is tested. For example, with a 1024 limit, 1024x1024 passes and
        ' 1025x10 fails.
        If intWidth > mintMaxSize OrElse intHeight > mintMaxSize Then
            Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_SPRITE_SIZE & vbCrLf & intWidth & "x" & intHeight)
        End If
    End Sub
    ''' <summary>
    ''' スプライトの状態を返します
    ''' </summary>
    Private Function GetSprite(ByVal strSpriteName As String) As SpriteInfo
        If Not mobjSpriteDic.ContainsKey(strSpriteName) Then
            Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_SPRITE_NOTFOUND & vbCrLf & strSpriteName)
        End If
        ' Finds both image-backed and reference sprites.
        Return mobjSpriteDic(strSpriteName)
    End Function
    ''' <summary>
    ''' スプライトの画像を返します
    ''' </summary>
    Private Function GetImage(ByVal strSpriteName As String) As Bitmap
        If Not mobjImageDic.ContainsKey(strSpriteName) Then
            Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_SPRITE_NOTFOUND & vbCrLf & strSpriteName)
        End If
        ' Finds only image-backed sprites, which is why the image-editing methods reject reference
        ' sprites.
        Return mobjImageDic(strSpriteName)
    End Function
#End Region 'From スプライトの作成・破棄
#Region "スプライトの表示"
    ''' <summary>
    ''' スプライトの優先順位と位置を設定します
    ''' </summary>
    ''' <param name="intPriority">小さいほど手前に描画されます</param>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpritePosition(ByVal strSpriteName As String, ByVal intPriority As Integer, ByVal intX As Integer, ByVal intY As Integer)
        Try
            Dim objInfo As SpriteInfo = GetSprite(strSpriteName)
            ' X and Y are the sprite's top-left on the screen buffer. They are used both as the
            ' draw translation and as the origin of the hit areas.
            objInfo.Priority = intPriority
            objInfo.X = intX
            objInfo.Y = intY
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトを表示します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteShow(ByVal strSpriteName As String)
        Try
            GetSprite(strSpriteName).IsShow = True
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトを非表示にします
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteHide(ByVal strSpriteName As String)
        Try
            GetSprite(strSpriteName).IsShow = False
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの回転角度 (度) を設定します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteRotation(ByVal strSpriteName As String, ByVal sngAngle As Single)
        Try
            GetSprite(strSpriteName).Angle = sngAngle
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの回転角度 (度) と回転の中心 (スプライト内の座標) を設定します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteRotation(ByVal strSpriteName As String, ByVal shtAngle As Short, ByVal intCenterX As Integer, ByVal intCenterY As Integer)
        Try
            Dim objInfo As SpriteInfo = GetSprite(strSpriteName)
            ' The Short angle widens to Single. This overload also moves the pivot, which the
            ' Single overload leaves as it was.
            objInfo.Angle = shtAngle
            objInfo.RotationCenterX = intCenterX
            objInfo.RotationCenterY = intCenterY
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの拡大率を設定します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteScale(ByVal strSpriteName As String, ByVal sngScale As Single)
        Try
            GetSprite(strSpriteName).Scale = sngScale
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトに掛け合わせる色を設定します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteColor(ByVal strSpriteName As String, ByVal objColor As Color)
        Try
            GetSprite(strSpriteName).LapColor = objColor
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトを反転して表示します。None で元に戻ります
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteReverse(ByVal strSpriteName As String, ByVal objReverse As Helper.Reverse)
        Try
            GetSprite(strSpriteName)
            ' The indexer adds or overwrites, so setting None keeps an entry that DrawSprite
            ' treats as no flip.
            mobjReverseDic(strSpriteName) = objReverse
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの不透明度 (0 ～ 255) を設定します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteTransparent(ByVal strSpriteName As String, ByVal bytTransparent As Byte)
        Try
            ' Stored on the sprite state and reported by SpriteInformation.
            GetSprite(strSpriteName).Transparent = bytTransparent
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの状態を返します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Function SpriteInformation(ByVal strSpriteName As String) As Helper.SpriteInfo
        Try
            Dim objInfo As SpriteInfo = GetSprite(strSpriteName)
            ' Fields are copied into a new object, so changing the result does not alter the
            ' sprite. Tint colour, rotation centre and reverse are not included.
            Dim objResult As New Helper.SpriteInfo
            objResult.Name = objInfo.Name
            objResult.IsShow = objInfo.IsShow
            objResult.Priority = objInfo.Priority
            objResult.Width = objInfo.Width
            objResult.Height = objInfo.Height
            objResult.X = objInfo.X
            objResult.Y = objInfo.Y
            objResult.Scale = objInfo.Scale
            objResult.Angle = objInfo.Angle
            objResult.Transparent = objInfo.Transparent
            objResult.IsReference = objInfo.IsReference
            Return objResult
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
#End Region 'From スプライトの表示
#Region "スプライトの画像"
    ''' <summary>
    ''' スプライトの画像全体を塗りつぶします。色は透明度ごと置き換わります
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteFillColor(ByVal strSpriteName As String, ByVal objColor As Color)
        Try
            Dim objImage As Bitmap = GetImage(strSpriteName)
            ' The whole image is filled, so the whole sprite becomes one colour.
            FillImage(objImage, New Rectangle(0, 0, objImage.Width, objImage.Height), objColor)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの画像全体を透明にします
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteFillColor(ByVal strSpriteName As String)
        Try
            ' Color.Transparent combined with the replacing fill clears every pixel to fully
            ' transparent.
            SpriteFillColor(strSpriteName, Color.Transparent)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの画像の矩形を塗りつぶします。色は透明度ごと置き換わります
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteFillColor(ByVal strSpriteName As String, ByVal intX As Integer, ByVal intY As Integer, ByVal intWidth As Integer, ByVal intHeight As Integer, ByVal objColor As Color)
        Try
            ' The rectangle is in image coordinates. The part outside the image is simply clipped
            ' away.
            FillImage(GetImage(strSpriteName), New Rectangle(intX, intY, intWidth, intHeight), objColor)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの画像の矩形を透明にします
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteFillColor(ByVal strSpriteName As String, ByVal intX As Integer, ByVal intY As Integer, ByVal intWidth As Integer, ByVal intHeight As Integer)
        Try
            SpriteFillColor(strSpriteName, intX, intY, intWidth, intHeight, Color.Transparent)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 画像の矩形を色で置き換えます
    ''' </summary>
    Private Shared Sub FillImage(ByVal objImage As Bitmap, ByVal objRect As Rectangle, ByVal objColor As Color)
        Using objGraphics As Graphics = Graphics.FromImage(objImage)
            ' Clear inside a clip replaces pixels together with their alpha instead of blending.
            ' Filling with a half-transparent colour therefore leaves half-transparent pixels.
            objGraphics.SetClip(objRect)
            objGraphics.Clear(objColor)
        End Using
    End Sub
    ''' <summary>
    ''' スプライトの画像に文字列を描画します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteText(ByVal strSpriteName As String, ByVal strMessage As String, ByVal intX As Integer, ByVal intY As Integer, ByVal strFontName As String, ByVal sngFontSize As Single, ByVal objFontStyle As FontStyle, ByVal objFontColor As Brush)
        Try
            ' The font is created and disposed on each call. The brush belongs to the caller and
            ' is not disposed.
            Using objGraphics As Graphics = Graphics.FromImage(GetImage(strSpriteName)), objFont As New Font(strFontName, sngFontSize, objFontStyle)
                ' Text is blended onto the existing pixels, unlike the fill methods, which replace
                ' them.
                objGraphics.DrawString(strMessage, objFont, objFontColor, intX, intY)
            End Using
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの画像の矩形を別のスプライトの画像にコピーします
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteCopy(ByVal strDestSpriteName As String, ByVal shtDestX As Short, ByVal shtDestY As Short, ByVal strSrcSpriteName As String, ByVal intSrcX As Integer, ByVal intSrcY As Integer, ByVal intWidth As Integer, ByVal intHeight As Integer)
        Try
            Dim objDest As Bitmap = GetImage(strDestSpriteName)
            '同じスプライト内のコピーでも崩れないよう、先に切り出す
            Using objPart As Bitmap = GetImage(strSrcSpriteName).Clone(New Rectangle(intSrcX, intSrcY, intWidth, intHeight), PixelFormat.Format32bppArgb), _
                objGraphics As Graphics = Graphics.FromImage(objDest)
                ' Short coordinates widen to Integer for the destination rectangle. Width and
                ' height are the same as the source part, so no scaling happens.
                Dim objDestRect As New Rectangle(shtDestX, shtDestY, intWidth, intHeight)
                '矩形の外を消さないよう切り抜いてから置き換える
                objGraphics.SetClip(objDestRect)
                ' SourceCopy overwrites destination pixels with the source alpha, so transparent
                ' source pixels make the destination transparent there.
                objGraphics.CompositingMode = CompositingMode.SourceCopy
                objGraphics.DrawImage(objPart, objDestRect)
            End Using
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの画像を編集用に渡します
    ''' </summary>
    ''' <remarks>編集後は <see cref="SpriteUnlock">SpriteUnlock</see> で戻してください</remarks>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Function SpriteLock(ByVal strSpriteName As String) As Bitmap
        Try
            ' The live bitmap is returned, not a copy. Edits appear in the next drawn frame even
            ' before SpriteUnlock.
            Return GetImage(strSpriteName)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' 編集した画像をスプライトに戻し、呼び出し元の変数を Nothing にします
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteUnlock(ByVal strSpriteName As String, ByRef objBitmap As Bitmap)
        Try
            Dim objInfo As SpriteInfo = GetSprite(strSpriteName)
            Dim objOld As Bitmap = GetImage(strSpriteName)
            ' Returning the same bitmap changes nothing. A different bitmap replaces the old one,
            ' which is disposed, and the sprite's size is updated. Reference sprites that point
            ' here then read from the new image with their old rectangles.
            If Not objOld Is objBitmap Then
                objOld.Dispose()
                mobjImageDic(strSpriteName) = objBitmap
                objInfo.Width = objBitmap.Width
                objInfo.Height = objBitmap.Height
            End If
            ' Clearing the caller's ByRef variable stops further edits through it after unlock.
            objBitmap = Nothing
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
#End Region 'From スプライトの画像
#Region "当たり判定"
    ''' <summary>
    ''' スプライトに当たり判定の矩形を追加します
    ''' </summary>
    ''' <remarks>座標はスプライトの位置からの相対で、画像の外でも構いません</remarks>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteHitAdd(ByVal strSpriteName As String, ByVal strAreaName As String, ByVal intX As Integer, ByVal intY As Integer, ByVal intWidth As Integer, ByVal intHeight As Integer)
        Try
            Dim objArea As New SpriteInfo.HitAreaStruct
            objArea.strAreaName = strAreaName
            objArea.intX = intX
            objArea.intY = intY
            objArea.intWidth = intWidth
            objArea.intHeight = intHeight
            ' Area names must be unique per sprite; adding a duplicate makes the dictionary throw
            ' ArgumentException.
            GetSprite(strSpriteName).HitAreaDic.Add(strAreaName, objArea)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの当たり判定をすべて削除します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteHitRemove(ByVal strSpriteName As String)
        Try
            GetSprite(strSpriteName).HitAreaDic.Clear()
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの当たり判定を 1 つ削除します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SpriteHitRemove(ByVal strSpriteName As String, ByVal strAreaName As String)
        Try
            ' Removing an unknown area name does nothing.
            GetSprite(strSpriteName).HitAreaDic.Remove(strAreaName)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' スプライトの当たり判定に重なる、表示中のほかのスプライトの当たり判定をすべて返します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>スプライトが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Function SpriteHitGet(ByVal strSpriteName As String) As List(Of Helper.HitName)
        Try
            Dim objInfo As SpriteInfo = GetSprite(strSpriteName)
            ' The queried sprite's own rectangles are built once. The queried sprite does not have
            ' to be shown, but only other sprites that are shown are tested against it.
            Dim objRectList As List(Of Rectangle) = objInfo.HitAreaDic.Values.Select(Function(a) AreaRect(objInfo, a)).ToList()
            Dim objHitList As New List(Of Helper.HitName)
            For Each objOther As SpriteInfo In mobjSpriteDic.Values
                If objOther.IsShow AndAlso Not objOther Is objInfo Then
                    For Each objOtherArea As SpriteInfo.HitAreaStruct In objOther.HitAreaDic.Values
                        Dim objOtherRect As Rectangle = AreaRect(objOther, objOtherArea)
                        ' One entry is added for each area of another sprite that overlaps any own
                        ' area. IntersectsWith does not count rectangles that only touch:
                        ' (0,0,10,10) and (10,0,5,5) do not hit.
                        If objRectList.Any(Function(r) r.IntersectsWith(objOtherRect)) Then
                            Dim objHit As New Helper.HitName
                            objHit.SpriteName = objOther.Name
                            objHit.AreaName = objOtherArea.strAreaName
                            objHitList.Add(objHit)
                        End If
                    Next
                End If
            Next
            Return objHitList
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' 当たり判定の画面上の矩形
    ''' </summary>
    Private Shared Function AreaRect(ByVal objInfo As SpriteInfo, ByVal objArea As SpriteInfo.HitAreaStruct) As Rectangle
        ' Only position is applied, not scale, rotation or reverse. For example, a sprite at
        ' (100,40) with area (4,2,8,8) yields (104,42,8,8).
        Return New Rectangle(objInfo.X + objArea.intX, objInfo.Y + objArea.intY, objArea.intWidth, objArea.intHeight)
    End Function
#End Region 'From 当たり判定
#Region "clean up"
    ''' <summary>
    '''  <see cref="Wakaba.clsGraphics"/> で確保した画像の開放用メソッド
    ''' </summary>
    ''' <exception cref="System.Exception"></exception>
    Private Sub Cleanup()
        Try
            ' Sprites are destroyed first, then the screen buffer, which is set to Nothing so a
            ' second Cleanup skips it.
            SpriteDestroy()
            If Not Me.mobjScreen Is Nothing Then
                Me.mobjScreen.Dispose()
                Me.mobjScreen = Nothing
            End If
        Catch exp As Exception
            Debug.WriteLine(exp.Message & vbCrLf & exp.StackTrace)
            Throw
        End Try
    End Sub
#End Region 'From clean up
#Region "デストラクタ"
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Cleanup runs only on the first Dispose(True). The flag is set even when disposing is
        ' False, so a later Dispose(True) does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Cleanup()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' SuppressFinalize tells the runtime that no finalization is needed once the images have
        ' been released here.
        GC.SuppressFinalize(Me)
    End Sub
#End Region 'From デストラクタ
End Class
